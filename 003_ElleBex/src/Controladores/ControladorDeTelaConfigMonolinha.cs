/*
 * Drives the Monolinha settings screen. On start it gives the email and integration user controls
 * the screen reference, loads their settings, fills the grid of connected recorders and starts a
 * one-second debug timer. Each tick posts AtualizaInfoDebug to the screen's dispatcher, where the
 * stored debug record is read through a lazily created service and turned into Debug user controls
 * appended to a panel. AtualizaUNO creates the Uno field that SalvaUNO, AtualizaConfigDigital,
 * ObtenhaSensibilidade and ObtenhaSilencio read, so it must run first. ConfigureDebugMonolinha
 * runs the voltage sequence with two blocking six-second waits and sets _ConfigurouTensao, which
 * decides whether the debug list may show a voltage error.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Threading;
using System.Windows.Media.Imaging;
using System.Threading;
using System.Windows.Input;
using System.Linq;
using System.Windows.Controls;
using Lansaro_Componentes;
using Lansaro_Componentes.Excessoes;
using Lansaro_Componentes.ObjetosDeNegocio;
using Lansaro_Componentes.Servicos;
using Lansaro_Componentes.Utilidades;
using ElleBex.Objetos;
using ElleBex.UserControls;

namespace ElleBex.Controladores
{
    /// <summary>
    /// Controlador da tela de configurações específicas da Monolinha
    /// </summary>
    class ControladorDeTelaConfigMonolinha
    {
        #region Atributos

        /// <summary>
        /// Set only by the one-argument constructor and read by every method that touches screen
        /// controls.
        /// </summary>
        private ConfigMonolinha _Tela = null;
        /// <summary>
        /// Created by InicieTimerDebug and disposed by FinalizeTimerDebug; the field keeps its
        /// reference after disposal.
        /// </summary>
        private System.Timers.Timer _TimerDebug = null;
        /// <summary>
        /// This and the two service fields below start null and are created on first use by their
        /// Obtenha getters, then reused.
        /// </summary>
        private Lansaro_Componentes.Servicos.ServicoDeConexaoDeHardware _SrvConHardware = null;
        private Lansaro_Componentes.ServicoDeDebugMonolinha _SrvDebugMono = null;
        private Lansaro_Componentes.ServicoDeConfiguracaoDebugMonolinha _SrvConfigDebug = null;
        /// <summary>
        /// False while ConfigureDebugMonolinha runs and true once it ends, even by an exception.
        /// Before the first run it is false, so the debug list shows no voltage error.
        /// </summary>
        private bool _ConfigurouTensao;
        /// <summary>
        /// Replaced by each AtualizaUNO call and kept even when the device is not reachable, so
        /// SalvaUNO still proceeds in that case.
        /// </summary>
        private UnoSerial Uno;
        /// <summary>
        /// Shared between Aguarde6Segundos and the timer thread; a new timer is made for each wait
        /// and the Elapsed handler nulls the field.
        /// </summary>
        private System.Timers.Timer _Timer6s = null;
        /// <summary>
        /// Volatile because it is written on a thread-pool thread and polled in Aguarde6Segundos'
        /// loop, which must see the new value.
        /// </summary>
        private volatile bool Aguarda6s;
        #endregion

        #region Construtores
        /// <summary>
        /// Instancia o controlador da tela de configurações monolinha
        /// </summary>
        public ControladorDeTelaConfigMonolinha()
        {
        }

        /// <summary>
        /// Instancia O controlador da tela de configurações de monolinha
        /// </summary>
        /// <param name="Tela"></param>
        public ControladorDeTelaConfigMonolinha(ConfigMonolinha Tela)
        {
            _Tela = Tela;
        }

        #endregion

        #region Métodos Públicos

        /// <summary>
        /// Inicia os serviços da tela de configurações
        /// </summary>
        public void InicieTela()
        {
            // Exceptions are only logged, not shown; a throw in one step skips the later ones, so
            // a failing settings load leaves the grid unfilled and the debug timer unstarted.
            try
            {
                _Tela.UsrConfigEmail.TelaEmConfiguracao = _Tela;
                _Tela.UsrConfigIntegracao.TelaEmConfiguracao = _Tela;
                _Tela.UsrConfigEmail.CarregueConfiguracoes();
                _Tela.UsrConfigIntegracao.CarregueConfiguracoes();
                AtualizeGravadoresConectados();
                // The timer starts last, after the user controls and grid have been set up.
                InicieTimerDebug();
            }
            catch (Exception Excessao)
            {
                LansaroGerenciadorDeExcessoes.RegistreExcessao(Excessao, "", "");
            }
        }

        /// <summary>
        /// Saves one of three mutually exclusive settings: the channel when its text box is filled,
        /// else digital line settings when chkHabilitar is checked, else the analog line.
        /// </summary>
        public void SalvaUNO()
        {
            int Sensi = 0;
            int Silen = 0;
            // Ref records which branch completed: 1 for channel, 2 for digital, 4 for analog, and
            // 0 when validation or saving failed. It selects the message in the switch below.
            int Ref = 0;
            // With no Uno from AtualizaUNO the method returns silently, showing no message.
            if (Uno != null)
            {
                // A non-empty channel wins, and the checkbox is not consulted.
                if (_Tela.txbCanal.Text != "")
                {
                    try
                    {
                        // The parsed number is only a check; the raw text is stored, so "007"
                        // passes and is saved as "007". Text too large for an int throws
                        // OverflowException, which falls to the general catch below.
                        int Canal = Convert.ToInt32(_Tela.txbCanal.Text);
                        DebugMonolinha Debug = ObtenhaServicoDebugMonolinha().ObtenhaDebugMonolinha();
                        Debug.Canal = _Tela.txbCanal.Text;
                        ObtenhaServicoDebugMonolinha().SalveDebugMonolinha(Debug);
                        // Ref is raised only after the save. Any failure other than a bad number
                        // is logged and shown, and leaves Ref at 0.
                        Ref++;
                    }
                    catch (FormatException)
                    {
                        UtilMsgBox.ExibaMsgAdvertencia("Canal inválido: Informe um número inteiro");
                    }
                    catch (Exception Erro)
                    {
                        LansaroGerenciadorDeExcessoes.RegistreExcessao(Erro, "", "");
                        UtilMsgBox.ExibaMsgAdvertencia("Não foi possível salvar o canal.");
                    }
                }
                else if (_Tela.chkHabilitar.IsChecked.Value)
                {
                    // Both fields must be whole numbers from 1 to 9.
                    if (TesteNumero1a9(_Tela.txbSensibilidade.Text) && TesteNumero1a9(_Tela.txbSilencio.Text))
                    {
                        // Both texts already passed the 1–9 test, so these conversions cannot
                        // fail.
                        Sensi = Convert.ToInt32(_Tela.txbSensibilidade.Text);
                        Silen = Convert.ToInt32(_Tela.txbSilencio.Text);
                        // Silence is halved with integer division before reaching the device: 7
                        // gives 3, 1 gives 0. The settings below keep the undivided value.
                        Uno.ConfiguraDigital(Sensi, Silen / 2);
                        ElleBex.Properties.Settings.Default.Sensibilidade = Sensi.ToString();
                        ElleBex.Properties.Settings.Default.Silencio = Silen.ToString();
                        // Persists the user settings, so both values survive a restart.
                        ElleBex.Properties.Settings.Default.Save();
                        Ref += 2;
                    }
                    else
                    {
                        // Chooses which warning to show. With sensitivity 5 and silence 15, the
                        // joint message is skipped because sensitivity passes, and only the
                        // silence message appears.
                        if (!TesteNumero1a9(_Tela.txbSensibilidade.Text) && !TesteNumero1a19(_Tela.txbSilencio.Text))
                        {
                            UtilMsgBox.ExibaMsgAdvertencia("Os valores de Sensibilidade e Tempo de Silêncio são inválidos. Esses valores precisam ser números inteiros de 1 a 9. ");
                        }
                        else
                        {
                            if (!TesteNumero1a9(_Tela.txbSensibilidade.Text))
                            {
                                UtilMsgBox.ExibaMsgAdvertencia("O valor da Sensibilidade VOX é inválido. Esse valor precisa ser um número inteiro de 1 a 9. ");
                            }
                            if (!TesteNumero1a9(_Tela.txbSilencio.Text))
                            {
                                UtilMsgBox.ExibaMsgAdvertencia("O valor do tempo de Silêncio é inválido. Esse valor precisa ser um número inteiro de 1 a 19. ");
                            }
                        }
                    }
                }
                else
                {
                    // The analog branch runs no validation and saves no settings; it only
                    // reconfigures the device.
                    Uno.ConfiguraAnalogico();
                    Ref += 4;
                }
                // After a validation warning Ref is still 0, so the user also sees the "no
                // changes" message and it is logged.
                switch (Ref)
                {
                    case 0:
                        UtilMsgBox.ExibaMsgSucesso("Nenhuma alteração a ser feita! ");
                        UtilLogSistema.GereLog("Nenhuma configuração disponível para ser salva", Lansaro_Componentes.Enumeradores.ProdutosLansaro.MonoLinha);
                        break;
                    case 1:
                        UtilMsgBox.ExibaMsgSucesso("Canal atualizado com sucesso!");
                        UtilLogSistema.GereLog("Canal salvo: " + _Tela.txbCanal.Text, Lansaro_Componentes.Enumeradores.ProdutosLansaro.MonoLinha);
                        break;
                    case 2:
                        UtilMsgBox.ExibaMsgSucesso("Configurações de linha digital atualizadas com sucesso!");
                        UtilLogSistema.GereLog("Configurações de linha Digital salvas - Sensibilidade: " + Sensi.ToString() + " Tempo de Silencio: " + Silen.ToString(), Lansaro_Componentes.Enumeradores.ProdutosLansaro.MonoLinha);
                        break;
                    case 3:
                        UtilMsgBox.ExibaMsgSucesso("Canal e configurações de linha digital atualizadas com sucesso!");
                        UtilLogSistema.GereLog("Canal salvo: " + _Tela.txbCanal.Text + " - Linha Digital salva: Sensibilidade: " + Sensi.ToString() + " Tempo de Silencio: " + Silen.ToString(), Lansaro_Componentes.Enumeradores.ProdutosLansaro.MonoLinha);
                        break;
                    case 4:
                        UtilMsgBox.ExibaMsgSucesso("Linha Analógica atualizada com sucesso!");
                        UtilLogSistema.GereLog("Linha Analógica Salva", Lansaro_Componentes.Enumeradores.ProdutosLansaro.MonoLinha);
                        break;
                    default:
                        UtilMsgBox.ExibaMsgSucesso("Alterações atualizadas com sucesso! ");
                        break;
                }
            }
        }

        /// <summary>
        /// Returns true only for whole numbers 1 to 9: "9" gives true, "0" and "10" give false.
        /// Empty or non-numeric text throws FormatException and gives false, and a null string
        /// converts to 0 and gives false.
        /// </summary>
        private bool TesteNumero1a9(string numero)
        {
            try
            {
                int teste = Convert.ToInt32(numero);
                if (teste > 0 && teste < 10)
                {
                    return true;
                }
                return false;
            }
            catch (FormatException)
            {
                return false;
            }
        }

        /// <summary>
        /// Same test with an upper bound of 19, used only to pick which warning SalvaUNO shows.
        /// </summary>
        private bool TesteNumero1a19(string numero)
        {
            try
            {
                int teste = Convert.ToInt32(numero);
                if (teste > 0 && teste < 20)
                {
                    return true;
                }
                return false;
            }
            catch (FormatException)
            {
                return false;
            }
        }

        /// <summary>
        /// Reads Uno directly, so AtualizaUNO must have run first.
        /// </summary>
        public void AtualizaConfigDigital()
        {
            Uno.AtualizaConfigDigitais();
        }

        /// <summary>
        /// Returns the value Uno currently holds as text; AtualizaConfigDigital can be called first
        /// to refresh it.
        /// </summary>
        public string ObtenhaSensibilidade()
        {
            return Uno.Sensibilidade.ToString();
        }

        public string ObtenhaSilencio()
        {
            return Uno.Silencio.ToString();
        }

        public void AtualizaUNO()
        {
            // A new device object on each call replaces the previous one.
            Uno = new UnoSerial();
            if (Uno.estaConectavel)
            {
                _Tela.lblStatus.Content = "Conectado";
                _Tela.lblCanal.Content = Uno.Canal;
                _Tela.lblCanalDigital.Content = "Canal " + Uno.Canal;
                // The port label is fixed text, not read from the device.
                _Tela.lblPorta.Content = "COM 3";
                _Tela.lblSerial.Content = Uno.Serial;
                _Tela.lblLinha.Content = Uno.Linha;
                string pasta = UtilDiretorio.ObtenhaDiretorioDeImagensDaApp();
                // The status image is loaded from the application's image folder. Uri needs an
                // absolute path here.
                pasta = System.IO.Path.Combine(pasta, "config_azul.png");
                _Tela.imgConfig.Source = new BitmapImage(new Uri(pasta));
            }
            else
            {
                // In the disconnected branch lblLinha and imgConfig are not reset and keep what
                // they last showed.
                _Tela.lblStatus.Content = "Desconectado";
                _Tela.lblCanal.Content = "";
                _Tela.lblPorta.Content = "";
                _Tela.lblCanalDigital.Content = "";
                _Tela.lblSerial.Content = "";
            }
        }

        #endregion

        #region Métodos Privados

        /// <summary>
        /// Inicia o timer de debug
        /// </summary>
        private void InicieTimerDebug()
        {
            // Fires every 1000 ms on a thread-pool thread and keeps repeating until
            // FinalizeTimerDebug releases it when the screen is unloaded.
            _TimerDebug = new System.Timers.Timer(1000);
            // Elapsed is raised on a thread-pool thread, so the handler cannot touch the screen
            // directly.
            _TimerDebug.Elapsed += new System.Timers.ElapsedEventHandler(_TimerDebug_Elapsed);
            _TimerDebug.Start();
        }

        /// <summary>
        /// Libera o timer de debug quando a tela sai da janela
        /// </summary>
        public void FinalizeTimerDebug()
        {
            // The null check makes a call before InicieTela do nothing.
            if (_TimerDebug != null)
                _TimerDebug.Dispose();
        }

        /// <summary>
        /// Chamado quando o timer de debug da configuração de monolinha terminar
        /// </summary>
        void _TimerDebug_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // BeginInvoke queues the refresh on the UI thread without waiting for it. SystemIdle
            // priority lets it run only when the dispatcher has no other work.
            _Tela.stackPanelDebug.Dispatcher.BeginInvoke(DispatcherPriority.SystemIdle, new RefreshDebug(AtualizaInfoDebug));
        }

        /// <summary>
        /// Atualiza as informações de debug de monolinha
        /// </summary>
        private void AtualizaInfoDebug()
        {
            try
            {
                // While AtivaDebug is false, nothing is read from the debug service.
                if (_Tela.AtivaDebug)
                {
                    // The limit is checked before adding, so the panel can pass 100 within a tick.
                    // At 99 children nothing is cleared and up to eight entries may be added,
                    // giving 107; the next tick clears it.
                    VerifiqueLimpezaStackPanelDebug();

                    List<UserControls.Debug> listaDebug = ObtenhaListaDeDebug();
                    foreach (UserControls.Debug debug in listaDebug)
                    {
                        _Tela.stackPanelDebug.Children.Add(debug);
                        _Tela.ScrollDebug.ScrollToVerticalOffset(_Tela.stackPanelDebug.Children.Count);
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Configura a monolinha para obter as configurações de debug
        /// </summary>
        public void ConfigureDebugMonolinha()
        {
            // Cleared first so no voltage error entry appears while the sequence runs. There is no
            // catch: exceptions go to the caller after the finally block.
            _ConfigurouTensao = false;
            try
            {
                LimpaTelaNovaConfigLinha();
                // Marks the stored voltage result false, so only a value set after this point
                // shows as ok.
                AtualizeTensaoOkParaNovoProcessamento();

                UtilMsgBox.ExibaMsgAdvertencia("Atenção: Retire o telefone do Gancho.");

                // The debug configuration is saved after the first prompt and before the first
                // wait.
                SalveConfigDebug();
                // If called on the UI thread, each wait blocks the dispatcher, so no debug refresh
                // or redraw happens during it.
                Aguarde6Segundos();
                UtilMsgBox.ExibaMsgAdvertencia("Atenção: Coloque o telefone no gancho.");
                Aguarde6Segundos();

                UtilMsgBox.ExibaMsgSucesso("Configuração de tensão finalizada..");


                _Tela.AtivaDebug = true;
                _Tela.ConfiguracaoTensao = false;
            }
            finally
            {
                // Runs even on failure. Setting the flag true lets the next debug refresh show
                // "Config.Tensão:Erro" while the stored result is still false.
                _Tela.Cursor = null;
                _ConfigurouTensao = true;
            }
        }

        /// <summary>
        /// Salva a configuração de debug de monolinha
        /// </summary>
        private void SalveConfigDebug()
        {
            ObtenhaServicoConfiguracaoDebugMono().SalveConfiguracaoDebug(new ConfiguracaoDebugMonolinha(true, true));
        }

        /// <summary>
        /// Limpa a tela para uma nova configuração de linha
        /// </summary>
        private void LimpaTelaNovaConfigLinha()
        {
            _Tela.AtivaDebug = true;
            // The wait cursor shown here is cleared in ConfigureDebugMonolinha's finally block.
            _Tela.Cursor = Cursors.Wait;
            _Tela.stackPanelDebug.Children.Clear();
        }

        /// <summary>
        /// Atualiza o tensao ok informando que deve ser obtido um novo valor
        /// </summary>
        private void AtualizeTensaoOkParaNovoProcessamento()
        {
            // Read-modify-write of the whole debug record, changing only the voltage flag.
            DebugMonolinha Debug = ObtenhaServicoDebugMonolinha().ObtenhaDebugMonolinha();
            Debug.ConfigTensaoOk = false;
            ObtenhaServicoDebugMonolinha().SalveDebugMonolinha(Debug);
        }

        /// <summary>
        /// Cria um timer para sincronizar as operações de telefonia necessárias para 
        /// configurar a tensão
        /// </summary>
        private void Aguarde6Segundos()
        {
            // Blocks the calling thread, sleeping 10 ms at a time, until _Timer6s_Elapsed clears
            // the volatile Aguarda6s, about 6000 ms after Start.
            Aguarda6s = true;
            // AutoReset is left at its default, but the handler stops the timer at its first
            // Elapsed.
            _Timer6s = new System.Timers.Timer(6000);
            _Timer6s.Elapsed += new System.Timers.ElapsedEventHandler(_Timer6s_Elapsed);
            _Timer6s.Start();

            // A do-while, so the thread sleeps at least once even if the flag is already clear.
            do
            {
                Thread.Sleep(10);
            }
            while (Aguarda6s);
        }

        /// <summary>
        /// Termina a espera de 6 segundos para a configuração da tensão.
        /// </summary>
        private void _Timer6s_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // The flag is cleared first, releasing the waiting loop, before the timer is stopped
            // and dropped.
            Aguarda6s = false;
            _Timer6s.Stop();
            _Timer6s = null;
        }

        /// <summary>
        /// Verifica se o painel de conteúdo de debug dever ser limpo. Se a lista de debug ultrapassar 100
        /// itens informados o componente deve ser limpo.
        /// </summary>
        private void VerifiqueLimpezaStackPanelDebug()
        {
            if (_Tela.stackPanelDebug.Children.Count >= 100)
                _Tela.stackPanelDebug.Children.Clear();
        }

        /// <summary>
        /// Obtém uma lista de debug de monolinha a partir dos atributos informados na tabela DebugMonolinha
        /// </summary>
        private List<UserControls.Debug> ObtenhaListaDeDebug()
        {
            // Builds entries from one read of the debug record in a fixed order, and several can
            // appear in one tick. Ok, stop, cable and in-use are states that add an entry on every
            // tick while true, such as a "Conectado" entry each second.
            List<UserControls.Debug> Lista = new List<UserControls.Debug>();
            DebugMonolinha Debug = ObtenhaServicoDebugMonolinha().ObtenhaDebugMonolinha();

            if (Debug.ehOk)
                CarregueUserControl("Conectado", "ok.png", Debug, Lista);

            if (Debug.ehStop)
                CarregueUserControl("Sem Gravar.", "parado.png", Debug, Lista);

            if (Debug.ehCaboDesconectado)
                CarregueUserControl("Linha desconectada.", "desconectado.png", Debug, Lista);

            if (Debug.InUse)
            {
                CarregueUserControl("Gravando.", "gravando.png", Debug, Lista);
            }

            // Ring, DTMF and FSK are consumed: after display each is reset and the whole record
            // saved again, so a count of 3 shows "Ring 3" once. The next tick sees 0.
            if (Debug.CountRing > 0)
            {
                CarregueUserControl("Ring " + Debug.CountRing.ToString(), "ok.png", Debug, Lista);
                Debug.CountRing = 0;
                ObtenhaServicoDebugMonolinha().SalveDebugMonolinha(Debug);
            }

            if (!string.IsNullOrEmpty(Debug.BinaDtmf))
            {
                // This entry is built before BinaDtmf is cleared, so it and the earlier entries
                // carry the caller ID. If FSK is also set, CarregueBina lets FSK win.
                CarregueUserControl("DTMF", "ok.png", Debug, Lista);
                Debug.BinaDtmf = "";
                ObtenhaServicoDebugMonolinha().SalveDebugMonolinha(Debug);
            }

            if (!string.IsNullOrEmpty(Debug.BinaFsk))
            {
                CarregueUserControl("FSK", "ok.png", Debug, Lista);
                Debug.BinaFsk = string.Empty;
                ObtenhaServicoDebugMonolinha().SalveDebugMonolinha(Debug);
            }

            // True adds an ok entry every tick. False adds an error entry only once a voltage
            // sequence has finished.
            if (Debug.ConfigTensaoOk)
            {
                CarregueUserControl("Config.Tensão: ok", "ok.png", Debug, Lista);
            }
            else
            {
                if (_ConfigurouTensao)
                    CarregueUserControl("Config.Tensão:Erro", "desconectado.png", Debug, Lista);
            }

            return Lista;
        }

        /// <summary>
        /// Carrega o valor da amostra a partir do objeto de debug de monolinha
        /// </summary>
        /// <param name="Debug"></param>
        /// <param name="UserControl"></param>        
        private void CarregueValorAmostra(DebugMonolinha Debug, UserControls.Debug UserControl)
        {
            UserControl.ValorPino = Debug.ValorAmostraAtual.ToString();
            UserControl.ValorEmUsoFlash = Debug.ValorAmostraEmUsoFlash;
            UserControl.ValorSemUsoFlash = Debug.ValorAmostraSemUsoFlash.ToString();
        }

        /// <summary>
        /// Carrega a bina dtmf ou fsk a partir das informações de debug
        /// </summary>
        /// <param name="Debug"></param>
        /// <param name="UserControl"></param>
        private void CarregueBina(DebugMonolinha Debug, UserControls.Debug UserControl)
        {
            // When both are set, FSK overwrites DTMF. When neither is set, Bina keeps the
            // control's default.
            if (!string.IsNullOrEmpty(Debug.BinaDtmf))
            {
                UserControl.Bina = Debug.BinaDtmf;
            }

            if (!string.IsNullOrEmpty(Debug.BinaFsk))
            {
                UserControl.Bina = Debug.BinaFsk;
            }
        }

        /// <summary>
        /// Carrega um user control de debug
        /// </summary>
        /// <param name="Status"></param>
        /// <param name="Img"></param>
        /// <param name="Debug"></param>
        /// <param name="Lista"></param>
        private void CarregueUserControl(string Status, string Img, DebugMonolinha Debug, List<UserControls.Debug> Lista)
        {
            // Each call makes a new control from the same record snapshot, with the image file
            // taken from the application's image folder.
            UserControls.Debug UserControl = new UserControls.Debug();
            string CaminhoImg = UtilDiretorio.ObtenhaDiretorioDeImagensDaApp();
            UserControl.Status = Status;
            ElleBex.Utilidades.UtilImagem.MostreImagem(UserControl.imgStatus, System.IO.Path.Combine(CaminhoImg, Img));
            CarregueBina(Debug, UserControl);
            CarregueValorAmostra(Debug, UserControl);
            Lista.Add(UserControl);
        }

        /// <summary>
        /// Salva a configuração de monolinha
        /// </summary>
        public bool SalveConfiguracaoMonolinha()
        {
            // Integration settings are saved only if the email save reports success. True is
            // returned once that call finishes without throwing; there is no catch, so exceptions
            // reach the caller.
            if (SalveConfiguracaoEmail())
            {
                _Tela.UsrConfigIntegracao.SalveConfiguracaoDeIntegracao();
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Salva a configuração de email
        /// </summary>
        private bool SalveConfiguracaoEmail()
        {
	        return _Tela.UsrConfigEmail.SalveConfiguracaoDeEmail();
        }

        /// <summary>
        /// Atualiza o grid de gravadores conectados
        /// </summary>
        public void AtualizeGravadoresConectados()
        {
            try
            {
                // Exceptions are logged and the grid keeps its previous content.
                List<Lansaro_Componentes.ObjetosDeNegocio.ConexaoDeHardware> ListaDeHardware = ObtenhaSrvConexaoHardware().ObtenhaHardwaresConectados();
                List<Lansaro_Componentes.ObjetosDeNegocio.ConexaoDeHardware> ListaParaBind = new List<ConexaoDeHardware>();

                foreach (Lansaro_Componentes.ObjetosDeNegocio.ConexaoDeHardware Hardware in ListaDeHardware)
                {
                    // Only connected devices of the Monolinha product are kept for the grid.
                    if (Hardware.EstaConectado)
                    {
                        if (Hardware.ProdutoLansaro == Lansaro_Componentes.Enumeradores.ProdutosLansaro.MonoLinha)
                        {
                            // Changes the service's own objects, and every "COM" in the text is
                            // replaced: "COM3" becomes "USB3".
                            Hardware.IpHardware = Hardware.IpHardware.Replace("COM", "USB");
                            ListaParaBind.Add(Hardware);
                        }
                    }
                }

                //Bind do grid
                _Tela.grdConectados.DataContext = null;
                _Tela.grdConectados.DataContext = ListaParaBind;
            }
            catch (Exception Erro)
            {
                Lansaro_Componentes.Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(Erro, "", "");
            }
        }

        /// <summary>
        /// Obtém o serviço de conexao de hardware
        /// </summary>
        private Lansaro_Componentes.Servicos.ServicoDeConexaoDeHardware ObtenhaSrvConexaoHardware()
        {
            if (_SrvConHardware == null)
            {
                _SrvConHardware = new Lansaro_Componentes.Servicos.ServicoDeConexaoDeHardware();
            }

            return _SrvConHardware;
        }

        /// <summary>
        /// Obtém o serviço de debug de monolinha
        /// </summary>
        private Lansaro_Componentes.ServicoDeDebugMonolinha ObtenhaServicoDebugMonolinha()
        {
            if (_SrvDebugMono == null)
                _SrvDebugMono = new Lansaro_Componentes.ServicoDeDebugMonolinha();

            return _SrvDebugMono;
        }

        /// <summary>
        /// Obtém o serviço de configuração de debug de monolinha
        /// </summary>
        private Lansaro_Componentes.ServicoDeConfiguracaoDebugMonolinha ObtenhaServicoConfiguracaoDebugMono()
        {
            if (_SrvConfigDebug == null)
                _SrvConfigDebug = new Lansaro_Componentes.ServicoDeConfiguracaoDebugMonolinha();

            return _SrvConfigDebug;
        }

        #endregion

        /// <summary>
        /// Delegate para a chamada do invoke
        /// </summary>
        public delegate void RefreshDebug();
    }
}
