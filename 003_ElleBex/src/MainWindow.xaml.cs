 /*
  * Code-behind for the main configuration window. It exposes the form's fields as typed
  * properties, which a lazily created ControladorDeTelaPrincipal reads and writes. It also shows
  * and toggles the state of the recording Windows service. The constructor first asks
  * UtilAPP.ProcessoEmExecucao about the window title and closes early if that returns true.
  * Otherwise it registers the window with UtilAbreTela, lets the controller start the screen, and
  * then shows the service status. Clicking the status image stops or starts the service through
  * UtilProcesso and refreshes the label and icon.
  */
 using System;
 using System.Collections.Generic;
 using System.IO;
 using System.Windows;
 using System.Windows.Controls;
 using System.Windows.Documents;
 using System.Windows.Input;
 using ElleBex.Utilidades;
 using Lansaro_Componentes.ObjetosDeNegocio;
 using ElleBex.Controladores;
 
 
 
 namespace ElleBex
 {
     /// <summary>
     /// Interaction logic for MainWindow.xaml
     /// </summary>
     public partial class MainWindow : Window
     {
         /// <summary>
         /// Created on first use by ObtenhaControlador, which the constructor's InicieTelaPrincipal
         /// call triggers.
         /// </summary>
         ControladorDeTelaPrincipal _Controlador = null;
         /// <summary>
         /// UtilProduto.CrieProduto adds each installed product here as it builds that product's
         /// tile. The setter replaces the whole list.
         /// </summary>
         List<ProdutoLansaro> _ProdutoInstalado = new List<ProdutoLansaro>();


         /// <summary>
         /// Plain storage for the configuration screen in use; nothing in this class reads it.
         /// </summary>
         private UIElement _TelaEmConfiguracao = null;
         public UIElement TelaEmConfiguracao
         {
            get { return _TelaEmConfiguracao; }
            set { _TelaEmConfiguracao = value; }
         }
         
         

         public MainWindow()
         {
             InitializeComponent();
             // When this returns true for the title, the window closes and returns at once, so
             // UtilAbreTela, the controller and the status display are never set up.
             if (Lansaro_Componentes.UtilAPP.ProcessoEmExecucao(Title))
             {
                 this.Close();
                 return;
             }

             UtilAbreTela.Inicie(this);
             InicieTelaPrincipal(); 
             MostreStatusDoServico();
         }

        /// <summary>
        /// Label, tooltip and icon come from a single service-state query, and the tooltip names
        /// the action a click will take. A running service shows "Parar..." with ligado.png; any
        /// other result shows "Iniciar..." with desligado.png.
        /// </summary>
        private void MostreStatusDoServico()
         {
             string Msg = "";
             string Img = "";
             string Status = "";

             if (UtilProcesso.ServicoEstaEmExecucao())
             {
                 Msg = "Parar serviço de gravação";
                 Status = "Iniciado";
                 Img = Path.Combine(Lansaro_Componentes.Utilidades.UtilDiretorio.ObtenhaDiretorioDeImagensDaApp(), "ligado.png");
             }
             else
             {
                 Msg = "Iniciar serviço de gravação";
                 Status = "Parado";
                 Img = Path.Combine(Lansaro_Componentes.Utilidades.UtilDiretorio.ObtenhaDiretorioDeImagensDaApp(), "desligado.png");
             }

             lblStatus.Content = Status;
             imgStatusSrv.ToolTip = Msg;
             UtilImagem.MostreImagem(imgStatusSrv, Img);
         }

         private void InicieTelaPrincipal()
         {
             ObtenhaControlador().InicieTelaPrincipal(); 
         }

         #region Propriedades

         public List<ProdutoLansaro> ProdutosInstalados
         {
             get { return _ProdutoInstalado; }
             set { _ProdutoInstalado = value; }
         }

         /// <summary>
         /// These radio properties read IsChecked.Value, which throws InvalidOperationException if
         /// the button is ever in the indeterminate (null) state. The setters only check or uncheck
         /// the button.
         /// </summary>
         public bool ehAccess
         {
             get { return rdAccess.IsChecked.Value; }
             set { rdAccess.IsChecked = value; }
         }

         public bool ehSqlServer
         {
             get { return rdSqlServer.IsChecked.Value; }
             set { rdSqlServer.IsChecked = value; }
         }

         public bool ehMySql
         {
             get { return rdMySql.IsChecked.Value; }
             set { rdMySql.IsChecked = value; }
         }

         public String CaminhoGravacoes
         {
             get { return txtCaminho.Text; }
             set { txtCaminho.Text = value; }
         }

         public bool ehWav
         {
             get { return rdWav.IsChecked.Value; }
             set { rdWav.IsChecked = value; }
         }

         public bool ehMp3
         {
             get { return rdMp3.IsChecked.Value; }
             set { rdMp3.IsChecked = value; }
         }

         /// <summary>
         /// Returns null for blank or non-integer text, otherwise the parsed number: "  " gives
         /// null, "abc" gives null and "30" gives 30. The setter needs a non-null value, because
         /// value.Value throws InvalidOperationException on null.
         /// </summary>
         public int? TempoMaximo
         {
             get { if (UtilValidaCampo.CampoEstaVazio(TxtTempoMax.Text))
                  return null;
             else if (!UtilValidaCampo.CampoEhNumerico(TxtTempoMax.Text))
                    return null;
             // int.Parse cannot fail here, because CampoEhNumerico has already succeeded with
             // int.TryParse on the same text under the same default rules.
             return int.Parse(TxtTempoMax.Text); }
             set { TxtTempoMax.Text = value.Value.ToString(); }
         }

         /// <summary>
         /// Same rules as TempoMaximo, applied to txtTempoMin.
         /// </summary>
         public int? TempoMinimo
         {
             get
             {
                 if (UtilValidaCampo.CampoEstaVazio(txtTempoMin.Text))
                     return null;
                 else if (!UtilValidaCampo.CampoEhNumerico(txtTempoMin.Text))
                     return null;
                 return int.Parse(txtTempoMin.Text);
             }
             set { txtTempoMin.Text = value.Value.ToString(); }
         } 
         #endregion

         #region Eventos

         /// <summary>
         /// Saving is left entirely to the controller, which reads the properties above.
         /// </summary>
         private void SalveConfiguracao(object sender, RoutedEventArgs e)
         {
             ObtenhaControlador().SalveConfiguracao();
         } 

         #endregion

         /// <summary>
         /// The controller is created with this window, so it works against the properties above.
         /// Every caller gets the one shared instance.
         /// </summary>
         private ControladorDeTelaPrincipal ObtenhaControlador()
         {
             if (_Controlador == null)
             {
                 _Controlador = new ControladorDeTelaPrincipal(this);
             }
             return _Controlador;
         }


         

         private void btoSair_Click(object sender, RoutedEventArgs e)
         {
             Close();
         }

         private void PareOuInicieServicoDeGravacao()
         {
             try
             {
                 // The wait cursor covers blocking service calls that can each wait up to 2.5 s.
                 // The finally block puts Cursor back to null so the default cursor returns even
                 // if a call throws.
                 Cursor = Cursors.Wait;
                 if (UtilProcesso.ServicoEstaEmExecucao())
                 { //parar serviço
                     // Processes are killed and the display refreshed only when the stop is
                     // confirmed. If the stop fails, UtilProcesso has already shown a warning and
                     // the old status stays on screen.
                     if (UtilProcesso.PareServicoDeGravacao())
                     {
                         UtilProcesso.FinalizeTodosProcessosLansaro();
                         MostreStatusDoServico();
                     }
                 }
                 else
                 { //iniciar serviço
                     if (UtilProcesso.InicieServicoDeGravacao())
                         MostreStatusDoServico();
                 }

             }
             finally
             {
                 Cursor = null;
             }

         }

         private void btoDir_Click_1(object sender, RoutedEventArgs e)
         {
             // The dialog result is ignored. The path changes only when SelectedPath is non-empty,
             // so cancelling without choosing a folder leaves CaminhoGravacoes unchanged.
             System.Windows.Forms.FolderBrowserDialog dlg = new System.Windows.Forms.FolderBrowserDialog();
             dlg.ShowDialog();
             if (!String.IsNullOrEmpty(dlg.SelectedPath))
                 CaminhoGravacoes = dlg.SelectedPath;
         }

         private void imgStatusSrv_MouseLeave(object sender, MouseEventArgs e)
         {
             this.Cursor = null;
         }

         /// <summary>
         /// The hand cursor marks the status image as clickable, and MouseLeave resets it to null.
         /// </summary>
         private void imgStatusSrv_MouseEnter(object sender, MouseEventArgs e)
         {
             this.Cursor = Cursors.Hand;
         }

         private void imgStatusSrv_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
         {
             PareOuInicieServicoDeGravacao();
         }

         private void btoProtocolo_Click(object sender, RoutedEventArgs e)
         {
             UtilAbreTela.AbreTelaProtocolo();
         }



        }
 }
