/*
 * A WPF control for E1 settings: it exposes notification checkboxes, an R2/ISDN choice, a board
 * count and an activation key as properties over its controls. A single controller, created on
 * first use, starts the screen and performs the save. Saving returns the controller's Boolean
 * result.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Lansaro_Componentes;
using ElleBex.Controladores;
using System.Windows.Threading;

namespace ElleBex.UserControls
{
    /// <summary>
    /// Lógica interna para ConfigE1.xaml
    /// </summary>
    public partial class ConfigE1 : UserControl
    {

        private ControladorDeTelaConfigE1 _Controlador = null;
        private ConfiguracaoE1 _UltimaConfiguracao = null;

        public ConfigE1()
        {
            InitializeComponent();

            
            // This runs after InitializeComponent, so the named controls already exist when the
            // controller receives this control and starts the screen.
            ObtenhaControlador().InicieTela();

        }



        public Boolean NotificaPoucoEspacoEmDisco
        {
            get { return chkNotificaPoucoEspacoDisco.IsChecked.Value; }
            set { chkNotificaPoucoEspacoDisco.IsChecked = value; }
        }

        public Boolean NotificaArquivoExcluido
        {
            get { return chkNotificaArquivoDeletado.IsChecked.Value; }
            set { chkNotificaArquivoDeletado.IsChecked = value; }
        }

        public Boolean NotificaPercaDeSinalE1
        {
            get { return chkNotificaAlarme.IsChecked.Value; }
            set { chkNotificaAlarme.IsChecked = value; }
        }

        public Boolean ehR2
        {
            get { return rdR2.IsChecked.Value; }
            set { rdR2.IsChecked = value; }
        }

        public Boolean ehISDN
        {
            get { return rdISDN.IsChecked.Value; }
            set { rdISDN.IsChecked = value; }
        }

        public int? QtdePlacas
        {
            get 
            {
                // Text that is not numeric gives null rather than a number, so callers can tell
                // bad input apart: "12" gives 12, "abc" gives null.
                if (!UtilValidaCampo.CampoEhNumerico(txtQtdePlaca.Text))
                    return null;
                else
                    return Convert.ToInt32(txtQtdePlaca.Text);
            }
            // Assigning null writes an empty string, because ToString on an empty nullable int
            // returns "".
            set { txtQtdePlaca.Text = value.ToString(); }
        }


        public String ChaveAtivacao
        {
            get { return txtAtivacao.Text; }
            set 
            { 
                txtAtivacao.Text = value;
                // The key box stays editable only while it is empty. A non-empty key locks it, and
                // null or "" unlocks it.
                txtAtivacao.IsEnabled = String.IsNullOrEmpty(value);
            }
        }
        #region configuracao

        public ConfiguracaoE1 UltimaConfiguracao
        {
            get { return _UltimaConfiguracao; }
            set { _UltimaConfiguracao = value; }
        }
        public Boolean SalveConfigE1()
        {
            return ObtenhaControlador().SalveConfigE1();
        }

        #endregion

        /// <summary>
        /// Both the constructor and SalveConfigE1 go through this method, so they reuse the same
        /// controller instance.
        /// </summary>
        private ControladorDeTelaConfigE1 ObtenhaControlador()
        {
            if (_Controlador == null)
            {
                _Controlador = new ControladorDeTelaConfigE1(this);
            }
            return _Controlador;
        }






    }
}
