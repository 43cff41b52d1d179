/*
 * A WPF control for the ConfigMonolinha screen that exposes its notification, debug and voltage
 * check boxes as bool properties and hands user actions to a ControladorDeTelaConfigMonolinha,
 * which is created lazily and given this control. The constructor creates the controller and
 * starts the screen, and Unloaded stops its debug timer. The local handlers only switch controls
 * on and off: a digital line turns off voltage configuration, and the enable box controls the
 * silence and sensitivity fields. After the controller refreshes the UNO, the status and line
 * labels decide which inputs can be used.
 */
namespace ElleBex.UserControls {
    
    
    /// <summary>
    /// ConfigMonolinha
    /// </summary>
    public partial class ConfigMonolinha : System.Windows.Controls.UserControl {
        
        /// <summary>
        /// Set on first use by ObtenhaControlador, and every handler goes through that method, so
        /// no caller sees it null.
        /// </summary>
        private ElleBex.Controladores.ControladorDeTelaConfigMonolinha _Controlador = null;

        public ConfigMonolinha ()
        {
            InitializeComponent();

            // Runs after InitializeComponent, so the named controls already exist when the
            // controller receives this control.
            ObtenhaControlador().InicieTela();
            // Each opening of the screen builds a new one; the old one's debug timer ends with it.
            Unloaded += delegate { ObtenhaControlador().FinalizeTimerDebug(); };
        }

        /// <summary>
        /// Each of these properties reads or writes one check box, so their values live only in the
        /// controls.
        /// </summary>
        public bool NotificaPercaConexao
        {
            get
            {
                return chkNotificaPercaConexao.IsChecked.Value;
            }
            set
            {
                chkNotificaPercaConexao.IsChecked = value;
            }
        }

        public bool NotificaPoucoEspacoEmDisco
        {
            get
            {
                return chkNotificaPoucoEspacoDisco.IsChecked.Value;
            }
            set
            {
                chkNotificaPoucoEspacoDisco.IsChecked = value;
            }
        }

        public bool NotificaLinhaDesconectada
        {
            get
            {
                return chkNotificaLinhaDesconectada.IsChecked.Value;
            }
            set
            {
                chkNotificaLinhaDesconectada.IsChecked = value;
            }
        }

        public bool NotificaArquivoAudioDeletado
        {
            get
            {
                return chkNotificaArquivoDeletado.IsChecked.Value;
            }
            set
            {
                chkNotificaArquivoDeletado.IsChecked = value;
            }
        }

        public bool AtivaDebug
        {
            get
            {
                return chkAtivaDebug.IsChecked.Value;
            }
            set
            {
                chkAtivaDebug.IsChecked = value;
            }
        }

        /// <summary>
        /// Backs chkConfiguraTensao, which the digital-line handlers turn off and on.
        /// </summary>
        public bool ConfiguracaoTensao
        {
            get
            {
                return chkConfiguraTensao.IsChecked.Value;
            }
            set
            {
                chkConfiguraTensao.IsChecked = value;
            }
        }
        #region "Eventos GUI"
        private void AltereCursorHand(object sender, System.Windows.Input.MouseEventArgs e)
        {
            this.Cursor = System.Windows.Input.Cursors.Hand;
        }

        private void AltereCursorDefault(object sender, System.Windows.Input.MouseEventArgs e)
        {
            // A null local cursor makes the control fall back to the cursor it inherits.
            this.Cursor = null;
        }

        private void AtualizeGravadoresConectados(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            ObtenhaControlador().AtualizeGravadoresConectados();
        }

        #endregion

        /// <summary>
        /// The public way to save the screen; the bool is passed back unchanged from the
        /// controller.
        /// </summary>
        public bool SalveConfigMonolinha()
        {
            return ObtenhaControlador().SalveConfiguracaoMonolinha();
        }

        private ElleBex.Controladores.ControladorDeTelaConfigMonolinha ObtenhaControlador()
        { 
            // The controller is built once per control instance with this control as its argument,
            // and later calls reuse it.
            if (_Controlador == null)
            { 
                _Controlador = new Controladores.ControladorDeTelaConfigMonolinha(this);
            }
            return _Controlador;
        }



        private void lblAdd_MouseEnter_1(object sender, System.Windows.Input.MouseEventArgs e)
        {
            this.Cursor = System.Windows.Input.Cursors.Hand;
        }

        private void lblAdd_MouseLeave_1(object sender, System.Windows.Input.MouseEventArgs e)
        {
            this.Cursor = null;
        }


        private void lblLimpar_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // Removes every entry from the debug panel; entries added later show up as usual.
            stackPanelDebug.Children.Clear();
        }

        /// <summary>
        /// A digital line turns off voltage configuration, and unchecking turns it back on; the
        /// box's checked value is left unchanged either way.
        /// </summary>
        private void chkLinhaDigital_Checked(object sender, System.Windows.RoutedEventArgs e)
        {
            chkConfiguraTensao.IsEnabled = false;
        }

        private void chkLinhaDigital_Unchecked(object sender, System.Windows.RoutedEventArgs e)
        {
            chkConfiguraTensao.IsEnabled = true;
        }

        private void lbComunicacao_MouseUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // The directory and the executable name are joined without adding a separator, so the
            // directory string must already end with one; Process.Start starts the program and
            // does not wait for it.
            string executavel_terminal_serial = Lansaro_Componentes.Utilidades.UtilDiretorio.ObtenhaDiretorioDaAplicacao() + Contantes.Constantes.NOME_EXE_TALTALIA;
            System.Diagnostics.Process.Start(executavel_terminal_serial);
        }

        private void chkAtivaDebug_Checked(object sender, System.Windows.RoutedEventArgs e)
        {
            // Called only so that the controller exists; the setter then writes the same check box
            // that raised the event.
            ObtenhaControlador();
            AtivaDebug = true;
        }

        private void chkAtivaDebug_Unchecked(object sender, System.Windows.RoutedEventArgs e)
        {
            ObtenhaControlador();
            AtivaDebug = false;
        }

        private void chkConfiguraTensao_Checked(object sender, System.Windows.RoutedEventArgs e)
        {
            // Both states call the same controller method.
            ObtenhaControlador().ConfigureDebugMonolinha();
        }

        private void chkConfiguraTensao_Unchecked(object sender, System.Windows.RoutedEventArgs e)
        {
            ObtenhaControlador().ConfigureDebugMonolinha();
        }

        private void lbComunicacao_MouseDoubleClick(object sender, System.Windows.Input.MouseEventArgs e)
        {

        }

        private void lblAtualizarUNO_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // Shows the busy cursor while the controller refreshes, then sets it to Arrow after
            // the labels are checked.
            this.Cursor = System.Windows.Input.Cursors.AppStarting;
            ObtenhaControlador().AtualizaUNO();

            // The label text is read after AtualizaUNO returns, and only the exact text
            // "Conectado" turns the channel, save and enable controls on.
            if (lblStatus.Content.Equals("Conectado"))
            {
                txbCanal.IsEnabled      = true;
                lblSalvar.IsEnabled     = true;
                chkHabilitar.IsEnabled  = true;
                
                // An analog line clears the enable box; a digital line sets it and fills
                // sensitivity and silence from the saved application settings.
                if (lblLinha.Content.Equals("Analógica")) chkHabilitar.IsChecked = false;
                if (lblLinha.Content.Equals("Digital")){
                    chkHabilitar.IsChecked      = true;
                    txbSensibilidade.Text       = ElleBex.Properties.Settings.Default.Sensibilidade;
                    txbSilencio.Text            = ElleBex.Properties.Settings.Default.Silencio;
                }
               
            }
            else
            {
                // When not connected, saving, the channel and the enable box are turned off and
                // the line label is cleared.
                lblSalvar.IsEnabled     = false;
                lblLinha.Content        = "";
                txbCanal.IsEnabled      = false;
                chkHabilitar.IsEnabled  = false;
            }
            this.Cursor = System.Windows.Input.Cursors.Arrow;
        }

        private void chkHabilitar_Checked(object sender, System.Windows.RoutedEventArgs e)
        {
            // With the enable box checked, the silence and sensitivity fields can be edited.
            txbSilencio.IsEnabled       = true;
            txbSensibilidade.IsEnabled  = true;
        }

        private void chkHabilitar_Unchecked(object sender, System.Windows.RoutedEventArgs e)
        {
            // The text is cleared before the fields are turned off, so disabled fields never show
            // old values.
            txbSensibilidade.Text = "";
            txbSilencio.Text = "";
            txbSilencio.IsEnabled = false;
            txbSensibilidade.IsEnabled = false;
        }

        private void lblSalvar_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // Hands the UNO save to the controller.
            ObtenhaControlador().SalvaUNO();
        }
    }
}
