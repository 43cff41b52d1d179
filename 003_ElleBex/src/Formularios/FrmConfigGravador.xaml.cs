/*
 * Shows and edits a recorder's network and channel settings, read from RastreioIP objects, in a
 * WPF window. Both constructors go through InicieTela. It builds the general info panel, adds one
 * ConfigCanal per line and enables the VOX silence field only when a digital line exists. It then
 * fills the network fields. For an inBox, the device object Gravador drives the info panel and the
 * channels, while the network fields come from ServidorInbox. Text boxes and radio buttons are
 * exposed as properties. Saving is handed to a ControladorDeTelaConfigHardwareEvoIP that is built
 * on first use with this window.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using Lansaro_Componentes;
using Lansaro_Componentes.Enumeradores;
using Lansaro_Componentes.Utilidades;
using ElleBex.UserControls;
using ElleBex.Controladores;
using System;

namespace ElleBex.Formularios
{
    /// <summary>
    /// Interaction logic for FrmConfigGravador.xaml
    /// </summary>

    public partial class FrmConfigGravador : Window
    {
        #region Atributos
        /// <summary>
        /// Device whose lines, model flags and info panel are shown. For an inBox it is the same
        /// object as _EvoInbox.
        /// </summary>
        private RastreioIP _Gravador = null;
        private RastreioIP _EvoInbox = null;
        /// <summary>
        /// Set only by the inBox constructor. MostreConfiguracoesDeRedeDoGravadorInbox reads its
        /// DHCP, address, server and password state.
        /// </summary>
        private RastreioIP _ServidorInbox = null;
        private ConfigEvoIP _UserControlEvoIP = null;
        /// <summary>
        /// Public field behind ProdutoLansaro. Its Gravador default holds only until InicieTela
        /// copies the value from the ConfigEvoIP control.
        /// </summary>
        public ProdutosLansaro _ProdutoLansaro = ProdutosLansaro.Gravador;
        /// <summary>
        /// Null until the first save click, then reused for every later save from this window.
        /// </summary>
        private ControladorDeTelaConfigHardwareEvoIP _Controlador = null;
        #endregion Atributos

        #region Construtor
        /// <summary>
        /// Standard recorder: the network fields are read from Gravador itself.
        /// </summary>
        public FrmConfigGravador(RastreioIP Gravador, ConfigEvoIP UserControlConfigEvo)
        {
            this.Gravador = Gravador;

            InicieTela(UserControlConfigEvo, false);
        }

        /// <summary>
        /// inBox: EvoInbox supplies the channels and the info panel, and ServidorInbox supplies the
        /// network fields. _EvoInbox is assigned directly, which matches what the plain EvoInbox
        /// setter would do.
        /// </summary>
        public FrmConfigGravador(RastreioIP EvoInbox, RastreioIP ServidorInbox, ElleBex.UserControls.ConfigEvoIP UserControlConfigEvo)
        {
            Gravador = EvoInbox;
            _EvoInbox = EvoInbox;
            this.ServidorInbox = ServidorInbox;

            InicieTela(UserControlConfigEvo, true);
        }
        #endregion Construtor

        /// <summary>
        /// Order matters. InitializeComponent must create the controls first. ProdutoLansaro must
        /// be set before the info panel checks it. The channel controls must exist before
        /// VerifiqueLinhaDigital scans them for a digital line.
        /// </summary>
        private void InicieTela(ConfigEvoIP UserControlConfigEvo, Boolean ehInbox)
        {
            InitializeComponent();

            UserControlEvoIP = UserControlConfigEvo;
            ProdutoLansaro = UserControlConfigEvo.ProdutoLansaro;

            ColeUserControlInfoGravadorStackPanel();
            MostreInformacoesDeConfigGravador();
            VerifiqueLinhaDigital();

            // ehInbox picks only the source of the network fields. Both paths apply the same
            // control-state rules first.
            if (ehInbox)
                MostreConfiguracoesDeRedeDoGravadorInbox();
            else
                MostreConfiguracoesDeRedeDoGravador();
        }

        private void ColeUserControlInfoGravadorStackPanel()
        {
            // The info control is built from Gravador even for an inBox. Only its image and label
            // are changed afterwards.
            UsrInfoGeral UserControlInfoGeral = new UserControls.UsrInfoGeral(Gravador);

            if (ProdutoLansaro == ProdutosLansaro.Inbox)
            {
                // The combined path must be absolute, because new Uri(string) throws
                // UriFormatException on a relative path.
                string ImagemInfoGravador = UtilDiretorio.ObtenhaDiretorioDeImagensDaApp();
                ImagemInfoGravador = System.IO.Path.Combine(ImagemInfoGravador, "inbox.png");
                UserControlInfoGeral.imgProduto.Source = new BitmapImage(new Uri(ImagemInfoGravador));
                UserControlInfoGeral.lblConfig.Content = "Lansaro Gravador inBox";
            }

            // Clearing first keeps a single info control in the panel if this method runs again.
            stackInfoGrv.Children.Clear();
            stackInfoGrv.Children.Add(UserControlInfoGeral);
        }

        #region Métodos
        private void MostreConfiguracoesDeRedeDoGravadorInbox()
        {
            // The visibility rules read Gravador (the EvoInbox), not ServidorInbox.
            ApliqueVisibilidade();

            ObtenhaEnderecoIPAuto = _ServidorInbox.DhcpHabilitado;
            IPManual = !ObtenhaEnderecoIPAuto;

            //Quando Dhcp está configurado, limpar os campos de IP Gravador, Máscara de Subrede, Gateway e Servidor DNS.
            if (!_ServidorInbox.DhcpHabilitado)
            {
                // Static IP: the inBox server's own address, mask, gateway and DNS go into the
                // manual fields.
                IPGravador = _ServidorInbox.IpDoHardware;
                MascaraDeSubRede = _ServidorInbox.MascSubRede;
                Gateway = _ServidorInbox.GatewayPadrao;
                ServidorDns = _ServidorInbox.Dns;
            }
            else
            {
                // DHCP: the manual fields are emptied and disabled.
                LimpaConfigManual();
            }

            // The server address and port are shown whatever the DHCP mode is.
            IPServidor = _ServidorInbox.IpDeDestino;
            PortaServidor = _ServidorInbox.Porta;
            // The device's password is not put in the box. A valid password is shown as fixed
            // non-empty text, and an invalid one as an empty box.
            SenhaGravadorIP = _ServidorInbox.SenhaEhInvalida ? string.Empty : "<senha-do-gravador>";
        }

        private void MostreConfiguracoesDeRedeDoGravador()
        {
            ApliqueVisibilidade();

            ObtenhaEnderecoIPAuto = Gravador.DhcpHabilitado;
            IPManual = !ObtenhaEnderecoIPAuto;

            //Quando Dhcp está configurado, limpar os campos de IP, Mascar Subrede, Gateway e Servidor DNS.
            if (!Gravador.DhcpHabilitado)
            {
                // In static mode the device object's port is overwritten with 2000 before it is
                // shown, so PortaServidor displays 2000 and the new value stays on Gravador. With
                // DHCP the stored port is shown unchanged.
                Gravador.Porta = "2000";
                IPGravador = Gravador.IpDoHardware;
                MascaraDeSubRede = Gravador.MascSubRede;
                Gateway = Gravador.GatewayPadrao;
                ServidorDns = Gravador.Dns;
            }
            else
            {
                LimpaConfigManual();
            }

            IPServidor = Gravador.IpDeDestino;
            PortaServidor = Gravador.Porta;
            // Same password display rule as the inBox path.
            SenhaGravadorIP = Gravador.SenhaEhInvalida ? string.Empty : "<senha-do-gravador>";
        }

        /// <summary>
        /// Control states depend on the device. Automatic IP is selectable only on Evo units, and
        /// the password only on non-Evo units. For an inBox, checked on Gravador.ProdutoLansaro
        /// rather than this window's property, the clock is shown and the IP mode, server address
        /// and port are locked. That branch runs after the Evo rule and so overrides it.
        /// </summary>
        private void ApliqueVisibilidade()
        {
            rdObterIPAuto.IsEnabled = Gravador.ehEvo;
            // Hidden rather than Collapsed, so the password row keeps its layout space on Evo
            // units.
            lblSenha.Visibility = !Gravador.ehEvo ? Visibility.Visible : Visibility.Hidden;
            txtSenha.Visibility = lblSenha.Visibility;
            if (Gravador.ProdutoLansaro != ProdutosLansaro.Inbox)
            {
                 gbDataHora.Visibility = Visibility.Hidden;
            }
            else
            {
                lbData.Content = Gravador.DataAtualHardware.ToString("dd/MM/yyy");
                lbHora.Content = Gravador.DataAtualHardware.ToString("HH:mm:ss");
                rdObterIPAuto.IsEnabled = false;
                rdUserSeguinteIP.IsEnabled = false;
                btoLocal.Visibility = Visibility.Hidden;
                txtEndServidor.IsEnabled = false;
                txtPorta.IsEnabled = false;
                bto_AtualizarDataHora.Visibility = Visibility.Visible;
            }
        }

        private void MostreInformacoesDeConfigGravador()
        {
            // Fills the first-channel box from the device before any channel control is built.
            NumeroPrimeiroCanal = Gravador.NumeroDaPrimeiraLinha;

            if (Gravador.QuantidadeDeLinhas >= 1)
                TrateInfoLinha01();
            if (Gravador.QuantidadeDeLinhas >= 2)
                TrateInfoLinha02();
            if (Gravador.QuantidadeDeLinhas >= 3)
                TrateInfoLinha03();
            if (Gravador.QuantidadeDeLinhas >= 4)
                TrateInfoLinha04();
            if (Gravador.QuantidadeDeLinhas >= 5)
                TrateInfoLinha05();
            if (Gravador.QuantidadeDeLinhas >= 6)
                TrateInfoLinha06();
            if (Gravador.QuantidadeDeLinhas >= 7)
                TrateInfoLinha07();
            if (Gravador.QuantidadeDeLinhas >= 8)
                TrateInfoLinha08();
        }

        private void VerifiqueLinhaDigital()
        {
            // Scans the channel controls added just before. With only analog lines, the silence
            // field stays disabled and keeps its XAML text.
            if (PossuiLinhaDigital())
            {
                TempoSilencioVox = Gravador.TempoDeSilencio;
                txtTempoSilencioVox.IsEnabled = true;
            }

            else
                txtTempoSilencioVox.IsEnabled = false;
        }

        private void TrateInfoLinha01()
        {
            ConfigCanal ConfigCanal = ObtenhaUserControlConfigCanal(1, Gravador.Linha01EhAnalogica, Gravador.SensibilidadeLinha01.ToString(), Gravador.Linha01EstaHabilitada, Gravador.ehEvo);
            stackPanelCanal.Children.Add(ConfigCanal);
        }

        private void TrateInfoLinha02()
        {
            ConfigCanal ConfigCanal = ObtenhaUserControlConfigCanal(2, Gravador.Linha02EhAnalogica, Gravador.SensibilidadeLinha02.ToString(), Gravador.Linha02EstaHabilitada, Gravador.ehEvo);
            stackPanelCanal.Children.Add(ConfigCanal);
        }

        private void TrateInfoLinha03()
        {
            ConfigCanal ConfigCanal = ObtenhaUserControlConfigCanal(3, Gravador.Linha03EhAnalogica, Gravador.SensibilidadeLinha03.ToString(), Gravador.Linha03EstaHabilitada, Gravador.ehEvo);
            stackPanelCanal.Children.Add(ConfigCanal);
        }

        private void TrateInfoLinha04()
        {
            ConfigCanal ConfigCanal = ObtenhaUserControlConfigCanal(4, Gravador.Linha04EhAnalogica, Gravador.SensibilidadeLinha04.ToString(), Gravador.Linha04EstaHabilitada, Gravador.ehEvo);
            stackPanelCanal.Children.Add(ConfigCanal);
        }

        private void TrateInfoLinha05()
        {
            ConfigCanal ConfigCanal = ObtenhaUserControlConfigCanal(5, Gravador.Linha05ehAnalogica, Gravador.SensibilidadeLinha05.ToString(), Gravador.Linha05EstaHabilitada, Gravador.ehEvo);
            stackPanelCanal.Children.Add(ConfigCanal);
        }

        private void TrateInfoLinha06()
        {
            ConfigCanal ConfigCanal = ObtenhaUserControlConfigCanal(6, Gravador.Linha06ehAnalogica, Gravador.SensibilidadeLinha06.ToString(), Gravador.Linha06EstaHabilitada, Gravador.ehEvo);
            stackPanelCanal.Children.Add(ConfigCanal);
        }

        private void TrateInfoLinha07()
        {
            ConfigCanal ConfigCanal = ObtenhaUserControlConfigCanal(7, Gravador.Linha07ehAnalogica, Gravador.SensibilidadeLinha07.ToString(), Gravador.Linha07EstaHabilitada, Gravador.ehEvo);
            stackPanelCanal.Children.Add(ConfigCanal);
        }

        private void TrateInfoLinha08()
        {
            ConfigCanal ConfigCanal = ObtenhaUserControlConfigCanal(8, Gravador.Linha08ehAnalogica, Gravador.SensibilidadeLinha08.ToString(), Gravador.Linha08EstaHabilitada, Gravador.ehEvo);
            stackPanelCanal.Children.Add(ConfigCanal);
        }

        private ConfigCanal ObtenhaUserControlConfigCanal(int CanalReal, Boolean ehAnalogica, string Sensibilidade, Boolean EstaHabilitada, Boolean ehGravadorEvo)
        {
            // The label and the user image use the shifted number, derived from the device's first
            // line. ConfigCanal.Canal keeps the real number, 1 to 8.
            int NumeroCanalDeslocado = UtilCanal.ObtenhaNumeroCanalDeslocado(CanalReal, Gravador.NumeroDaPrimeiraLinha);
            ConfigCanal ConfigCanal = new ConfigCanal(this);
            // Two-digit label: for example, a shifted number 3 gives "Canal 03".
            ConfigCanal.lblCanal.Content = "Canal " + NumeroCanalDeslocado.ToString("00");
            var CaminhoDaImagem = ElleBex.Utilidades.UtilUsuarioCanal.ObtenhaImagemUsuario(NumeroCanalDeslocado);

            ConfigCanal.Canal = CanalReal;
            ConfigCanal.ehAnalogica = ehAnalogica;
            ConfigCanal.ehDigital = !ehAnalogica;
            // Sensitivity is editable, and filled in, only for digital lines. Analog lines keep
            // the control's default.
            ConfigCanal.txtSensibilidade.IsEnabled = ConfigCanal.ehDigital;
            if (!ConfigCanal.ehAnalogica)
                ConfigCanal.SensibilidadeVox = UtilValidaCampo.CampoEhNumerico(Sensibilidade) ? Convert.ToInt32(Sensibilidade) : 0;

            // Evo units report the enabled state per line. Other units take it from UtilCanal,
            // using the shifted channel number.
            ConfigCanal.LinhaEstaHabilitada = ehGravadorEvo ? EstaHabilitada : (UtilCanal.CanalEstaAtivo(NumeroCanalDeslocado));

            ElleBex.Utilidades.UtilImagem.MostreImagem(ConfigCanal.UserImage, CaminhoDaImagem);

            return ConfigCanal;
        }
        #endregion Métodos

        #region Propriedades
        /// <summary>
        /// Returns null when the box is empty or not numeric. The setter needs a value, because
        /// value.Value throws InvalidOperationException on null.
        /// </summary>
        public int? NumeroPrimeiroCanal
        {
            get
            {
                if (!UtilValidaCampo.CampoEhNumerico(txtNumPrimeiroCanal.Text))
                    return null;

                return Convert.ToInt32(txtNumPrimeiroCanal.Text);
            }

            set
            {
                txtNumPrimeiroCanal.Text = value.Value.ToString();
            }
        }

        /// <summary>
        /// Same rules as NumeroPrimeiroCanal.
        /// </summary>
        public int? TempoSilencioVox
        {
            get
            {
                if (!UtilValidaCampo.CampoEhNumerico(txtTempoSilencioVox.Text))
                    return null;

                return Convert.ToInt32(txtTempoSilencioVox.Text);
            }

            set
            {
                txtTempoSilencioVox.Text = value.Value.ToString();
            }
        }

        public string IPGravador
        {
            get
            {
                return txtIPGrv.Text;
            }

            set
            {
                txtIPGrv.Text = value;
            }
        }

        public string MascaraDeSubRede
        {
            get
            {
                return txtMascaraSub.Text;
            }

            set
            {
                txtMascaraSub.Text = value;
            }
        }

        public string Gateway
        {
            get
            {
                return txtGateway.Text;
            }

            set
            {
                txtGateway.Text = value;
            }
        }

        public string ServidorDns
        {
            get
            {
                return txtSrvDns.Text;
            }

            set
            {
                txtSrvDns.Text = value;
            }
        }

        /// <summary>
        /// IsChecked.Value throws InvalidOperationException if the radio button is ever
        /// indeterminate (null). The same holds for IPManual.
        /// </summary>
        public Boolean ObtenhaEnderecoIPAuto
        {
            get
            {
                return rdObterIPAuto.IsChecked.Value;
            }

            set
            {
                rdObterIPAuto.IsChecked = value;
            }
        }

        public Boolean IPManual
        {
            get
            {
                return rdUserSeguinteIP.IsChecked.Value;
            }

            set
            {
                rdUserSeguinteIP.IsChecked = value;
            }
        }

        public string IPServidor
        {
            get
            {
                return txtEndServidor.Text;
            }

            set
            {
                txtEndServidor.Text = value;
            }
        }

        public string PortaServidor
        {
            get
            {
                return txtPorta.Text;
            }

            set
            {
                txtPorta.Text = value;
            }
        }

        /// <summary>
        /// Returns what the user typed, or the fixed text placed by the show methods if the box was
        /// left untouched.
        /// </summary>
        public string SenhaGravadorIP
        {
            get
            {
                return txtSenha.Password;
            }

            set
            {
                txtSenha.Password = value;
            }
        }

        /// <summary>
        /// Plain accessor. Every display method dereferences it, so both constructors set it before
        /// InicieTela runs.
        /// </summary>
        public RastreioIP Gravador
        {
            get
            {
                return _Gravador;
            }

            set
            {
                _Gravador = value;
            }
        }

        public RastreioIP EvoInbox
        {
            get
            {
                return _EvoInbox;
            }

            set
            {
                _EvoInbox = value;
            }
        }

        public RastreioIP ServidorInbox
        {
            get
            {
                return _ServidorInbox;
            }

            set
            {
                _ServidorInbox = value;
            }
        }

        public ConfigEvoIP UserControlEvoIP
        {
            get
            {
                return _UserControlEvoIP;
            }

            set
            {
                _UserControlEvoIP = value;
            }
        }

        /// <summary>
        /// Informar ProdutosLansaro.Inbox quando a interface for do inBox.
        /// </summary>
        public ProdutosLansaro ProdutoLansaro
        {
            get
            {
                return _ProdutoLansaro;
            }

            set
            {
                _ProdutoLansaro = value;
            }
        }
        #endregion Propriedades

        #region Eventos
        /// <summary>
        /// The foreach casts every child to ConfigCanal, so any other control type in
        /// stackPanelCanal throws InvalidCastException. The method returns at the first digital
        /// line.
        /// </summary>
        private Boolean PossuiLinhaDigital()
        {
            foreach (ConfigCanal UserCanal in stackPanelCanal.Children)
            {
                if (UserCanal.ehDigital)
                    return true;
            }

            return false;
        }

        private void btoLocal_Click(object sender, RoutedEventArgs e)
        {
            // Replaces the server address with this machine's IP taken from UtilIP. For an inBox
            // this button is hidden.
            IPServidor = UtilIP.ObtenhaIPLocal();
        }

        private void btoSalvar_Click(object sender, RoutedEventArgs e)
        {
            ObtenhaControlador().SalveConfiguracaoDoGravador();
        }

        private ControladorDeTelaConfigHardwareEvoIP ObtenhaControlador()
        {
            // Created once per window, with this window passed in, and reused on later clicks.
            if (_Controlador == null)
                _Controlador = new ElleBex.Controladores.ControladorDeTelaConfigHardwareEvoIP(this);

            return _Controlador;
        }

        private void rdObterIPAuto_Checked(object sender, RoutedEventArgs e)
        {
            LimpaConfigManual();
        }

        private void LimpaConfigManual()
        {
            // Does nothing while txtIPGrv is still null, for example before InitializeComponent
            // has created the text boxes.
            if (txtIPGrv != null)
            {
                txtIPGrv.Clear();
                txtMascaraSub.Clear();
                txtGateway.Clear();
                txtSrvDns.Clear();

                txtIPGrv.Focus();
                txtIPGrv.IsEnabled = false;
                txtMascaraSub.IsEnabled = false;
                txtGateway.IsEnabled = false;
                txtSrvDns.IsEnabled = false;
            }

        }

        private void rdUserSeguinteIP_Checked(object sender, RoutedEventArgs e)
        {
            HabilitaConfigManual();
        }

        /// <summary>
        /// Only re-enables the fields. Any text in them is kept as it is.
        /// </summary>
        private void HabilitaConfigManual()
        {
            txtIPGrv.IsEnabled = true;
            txtMascaraSub.IsEnabled = true;
            txtGateway.IsEnabled = true;
            txtSrvDns.IsEnabled = true;
        }

        private void btoSair_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
        #endregion Eventos

        #region Trecho modal
        /// <summary>
        /// Escape closes the window, in the same way as the exit button.
        /// </summary>
        private void Window_KeyDown_1(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
                this.Close();
        }
        #endregion Trecho modal
    }
}
