/*
 * A WPF user control that exposes its check boxes, text boxes and the grid's selected row as
 * properties, and hands every user action to one lazily built controller. The constructor builds
 * that controller and asks it to start the screen. Mouse enter and leave handlers switch the
 * cursor to a hand and back. Label clicks and a grid double click call the matching controller
 * operation.
 */
using System.Collections.Generic;
using System.Windows.Input;
using System.Windows.Controls;
using Lansaro_Componentes;
using ElleBex.Controladores;
using Lansaro_Componentes.Enumeradores;

namespace ElleBex.UserControls
{
    public partial class ConfigEvoIP : UserControl
    {
        /// <summary>
        /// Stays null until the first ObtenhaControlador call, which creates it and keeps it for
        /// every later call.
        /// </summary>
        private ControladorDeTelaDeConfigEvoIP _Controlador = null;
        public ConfigEvoIP()
        {
            // Has to run before the controller is built, so the named controls from the XAML exist
            // when the controller receives this control and starts the screen.
            InitializeComponent();
            ObtenhaControlador().InicieTela();
        }

        private void AltereCursorHand(object sender, MouseEventArgs e)
        {
            this.Cursor = Cursors.Hand;
        }

        private void AltereCursorDefault(object sender, MouseEventArgs e)
        {
            // Setting Cursor to null removes the override, so WPF falls back to the cursor
            // inherited from the parent element.
            this.Cursor = null;
        }

        private void AtualizeGravadoresConectados(object sender, MouseButtonEventArgs e)
        {
            ObtenhaControlador().AtualizeGravadoresConectados();
        }

        private void ExecuteRastreio(object sender, MouseButtonEventArgs e)
        {
            ObtenhaControlador().RastreieGravadores();
        }

        public bool SalveConfiguracaoEvoIP()
        {
            return ObtenhaControlador().SalveConfiguracaoEvoIP();
        }

        public bool NotificaPercaConexao
        {
            // IsChecked is a bool?, so this cast throws if the box is ever in its null
            // (indeterminate) state.
            get { return (bool)chkNotificaPercaConexao.IsChecked; }
            set { chkNotificaPercaConexao.IsChecked = value; }
        }

        public bool NotificaPoucoEspacoEmDisco
        {
            get { return (bool)chkNotificaPoucoEspacoDisco.IsChecked; }
            set { chkNotificaPoucoEspacoDisco.IsChecked = value; }
        }

        public bool NotificaLinhaDesconectada
        {
            get { return (bool)chkNotificaLinhaDesconectada.IsChecked; }
            set { chkNotificaLinhaDesconectada.IsChecked = value; }
        }

        public bool NotificaArquivoAudioDeletado
        {
            get { return (bool)chkNotificaArquivoDeletado.IsChecked; }
            set { chkNotificaArquivoDeletado.IsChecked = value; }
        }

        public string QtdeDesconsiderarChamadaEfetuada
        {
            // Returns the raw text with no parsing or validation, so callers must convert it
            // themselves.
            get { return txtQtdDesconsiderar.Text; }
            set { txtQtdDesconsiderar.Text = value; }
        }

        public string PortaUDP
        {
            get { return txtUDP.Text; }
            set { txtUDP.Text = value; }
        }

        public RastreioIP GravadorSelecionado
        {
            get
            {
                // SelectedIndex is -1 when no row is selected, which gives null. An index of 2
                // returns the third item in GravadoresRastreados, so this assumes the grid rows
                // follow that list's order.
                int iIndice = ObtenhaIndiceGravadorSelecionado();
                if (iIndice >= 0)
                    return GravadoresRastreados[iIndice];
                else
                    return null;
            }
        }

        /// <summary>
        /// Starts as an empty list. The setter replaces the reference rather than copying the
        /// items.
        /// </summary>
        private List<RastreioIP> _GravadoresRastreados = new List<RastreioIP>();
        public List<RastreioIP> GravadoresRastreados
        {
            get { return _GravadoresRastreados; }
            set { _GravadoresRastreados = value; }
        }

        private void lblInfoGrv_MouseEnter(object sender, MouseEventArgs e)
        {
            this.Cursor = Cursors.Hand;
        }

        private void lblInfoGrv_MouseLeave(object sender, MouseEventArgs e)
        {
            this.Cursor = null;
        }

        private void lblInfoGrv_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            ObtenhaControlador().MostreInformacoesDoGravador();
        }

        public int ObtenhaIndiceGravadorSelecionado()
        {
            return grdGravadores.SelectedIndex;
        }

        private ControladorDeTelaDeConfigEvoIP ObtenhaControlador()
        {
            if (_Controlador == null)
            {
                // The control passes itself in, so the controller works through the properties
                // above.
                _Controlador = new ControladorDeTelaDeConfigEvoIP(this);
            }
            return _Controlador;
        }

        private void lblConfigurar_MouseEnter(object sender, MouseEventArgs e)
        {
            this.Cursor = Cursors.Hand;
        }

        private void lblConfigurar_MouseLeave(object sender, MouseEventArgs e)
        {
            this.Cursor = null;
        }

        private void lblConfigurar_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            ObtenhaControlador().AbraTelaConfigGravador();
        }

        private void grdGravadores_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // A double click does the same as clicking the configure label.
            ObtenhaControlador().AbraTelaConfigGravador();
        }

        /// <summary>
        /// Stays Evolucao_PCTX until ProdutoLansaro is set.
        /// </summary>
        ProdutosLansaro _ProdutoLansaro = ProdutosLansaro.Evolucao_PCTX;

        public ProdutosLansaro ProdutoLansaro
        {
            get { return _ProdutoLansaro; }
            set { _ProdutoLansaro = value; }
        }
    }
}
