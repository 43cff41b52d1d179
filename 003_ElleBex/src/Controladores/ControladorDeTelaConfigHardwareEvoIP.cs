/*
 * Saves the settings entered in a FrmConfigGravador for a tracked recorder. The recorder is
 * reached through one of three buffers: Evo, IP, or InBox plus Evo. The form is validated first:
 * per-line Vox settings, then network and port, then the first channel number, then the access
 * password. Only the first failing check shows a warning and selects the tab that holds the field.
 * When all checks pass, one RastreioIP is filled from the line panels and the form fields, then
 * sent. For non-Evo recorders, each line is also registered as a recording channel. Finally the
 * recorder is removed from the tracked grid and the form is closed. Any exception is logged and
 * shown, and the form stays open.
 */
using System;
using System.Collections.Generic;
using ElleBex.UserControls;
using Lansaro_Componentes;
using Lansaro_Componentes.ObjetosDeNegocio;


namespace ElleBex.Controladores
{
    class ControladorDeTelaConfigHardwareEvoIP
    {
        /// <summary>
        /// Every method reads the form through this field, so the controller must be built with the
        /// form-taking constructor.
        /// </summary>
        Formularios.FrmConfigGravador _Tela = null;

        public ControladorDeTelaConfigHardwareEvoIP()
        { }
        public ControladorDeTelaConfigHardwareEvoIP(Formularios.FrmConfigGravador Tela)
        {
            _Tela = Tela;
        }

        public void SalveConfiguracaoDoGravador()
        {
            try
            {
                // Both branches run the same checks and steps. The recorder's kind decides the
                // buffer only later, in enviaConfiguracoesParaGravador.
                if (_Tela.Gravador.ehEvo)
                    salveConfiguracoesEvo();
                else
                    salveConfiguracoesIP();
            }
            catch (Exception ex)
            {
                // The whole exception text is shown in the warning, and the form is not closed.
                Lansaro_Componentes.Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex);

                UtilMsgBox.ExibaMsgAdvertencia(ex.ToString());
            }
        }

        private void salveConfiguracoesEvo()
        {
            // The && chain short-circuits, so only the first failing check shows a message. The
            // first channel number must pass before sending, because carregueDemaisConfiguracoes
            // reads NumeroPrimeiroCanal.Value.
            if (configuracaoDeCanalOk() &&
                configuracaoDeRedeServidorOk() &&
                configuracaoNumeroDaPrimeiraLinhaOk() &&
                configuracaoDaSenhaDeAcessoOk())
            {
                enviaConfiguracoesParaGravador();

                UtilMsgBox.ExibaMsgSucesso("Configurações enviadas com sucesso.");

                removaGravadorConfiguradoDaGrid();

                _Tela.Close();
            }
        }

        private void removaGravadorConfiguradoDaGrid()
        {
            // A negative index means no row is selected, and the grid is left unchanged.
            Int32 rowIndex = _Tela.UserControlEvoIP.ObtenhaIndiceGravadorSelecionado();

            if (rowIndex >= 0)
            {
                List<RastreioIP> lstGravadores = _Tela.UserControlEvoIP.GravadoresRastreados;

                // Removes the row by position, so the list and grid order must still match the
                // selection index.
                lstGravadores.RemoveAt(rowIndex);

                _Tela.UserControlEvoIP.GravadoresRastreados = lstGravadores;

                // The same list instance is bound again. Clearing DataContext first forces WPF to
                // rebind, because setting it to an unchanged reference would not refresh the grid.
                _Tela.UserControlEvoIP.grdGravadores.DataContext = null;

                _Tela.UserControlEvoIP.grdGravadores.DataContext = lstGravadores;

            }
        }

        private void salveConfiguracoesIP()
        {

            if (configuracaoDeCanalOk() &&
                configuracaoDeRedeServidorOk() &&
                configuracaoNumeroDaPrimeiraLinhaOk() &&
                configuracaoDaSenhaDeAcessoOk())
            {
                enviaConfiguracoesParaGravador();

                UtilMsgBox.ExibaMsgSucesso("Configurações enviadas com sucesso.");

                removaGravadorConfiguradoDaGrid();

                _Tela.Close();
            }
        }
        
        private void enviaConfiguracoesParaGravador()
        {
            // Per-line fields are filled first, then the recorder-wide fields. The two steps write
            // separate properties.
            RastreioIP oGravConfigurado = new RastreioIP();

            oGravConfigurado = carregueConfiguracaoDeCadaLinha(oGravConfigurado);


            oGravConfigurado =  carregueDemaisConfiguracoes(oGravConfigurado);


            // For the InBox product, the new network settings go to the InBox. The Evo buffer then
            // carries the InBox's current network values instead.
            if (_Tela.ProdutoLansaro == Enumeradores.ProdutosLansaro.InBox)
            {
                Lansaro_Componentes.ObjetosDeNegocio.AjustesInbox oAjustes = new Lansaro_Componentes.ObjetosDeNegocio.AjustesInbox();

                ConfigRedeInbox oConfigInternalRede = new ConfigRedeInbox();

                oConfigInternalRede.IP = oGravConfigurado.IpDoHardware;

                oConfigInternalRede.Mascara = oGravConfigurado.MascSubRede;

                oConfigInternalRede.Gateway = oGravConfigurado.GatewayPadrao;

                oConfigInternalRede.Dns = oGravConfigurado.Dns;

                // The settings record the local time of sending.
                oAjustes.Data = DateTime.Now;

                oAjustes.Rede = oConfigInternalRede;

                enviaParaInbox(oAjustes);


                RastreioIP oGravLocal = oGravConfigurado;

                // The Evo buffer gets the address, mask, gateway, DNS, port and DHCP-failed flag
                // from _Tela.EvoInbox. These overwrite the values just copied from the form.
                oGravLocal.IpDoHardware = _Tela.EvoInbox.IPAtualDoGravador;

                oGravLocal.MascSubRede = _Tela.EvoInbox.MascSubRede;

                oGravLocal.GatewayPadrao = _Tela.EvoInbox.GatewayPadrao;

                oGravLocal.Dns = _Tela.EvoInbox.Dns;

                oGravLocal.DhcpFalhou = _Tela.EvoInbox.DhcpFalhou;

                // DHCP is always sent as off in this buffer, whatever the form's automatic-address
                // choice.
                oGravLocal.DhcpHabilitado = false;

                oGravLocal.Porta = _Tela.EvoInbox.Porta;


                enviaParaEvo(oGravLocal);

            }
            else
            {
                // Outside InBox, the tracked recorder's ehEvo flag picks the Evo buffer or the IP
                // buffer.
                if (_Tela.Gravador.ehEvo)
                {
                    enviaParaEvo(oGravConfigurado);
                }
                else
                {
                    enviaParaIP(oGravConfigurado);
                }
            }

            // Channel registration runs after any of the three send paths.
            desabiliteLinhasConfigCanal(oGravConfigurado);

        }

        private void enviaParaIP(RastreioIP GravadorConfigurado)
        {
            UtilRastreioIPEvo.EnvieBufferConfigIP(GravadorConfigurado);
        }

        private void enviaParaEvo(RastreioIP GravadorConfigurado)
        {
            UtilRastreioIPEvo.EnvieBufferConfigEvo(GravadorConfigurado);
        }

        private void enviaParaInbox(AjustesInbox GravadorConfigurado)
        {
            UtilRastreioIPEvo.EnvieBufferConfigInbox(GravadorConfigurado);
        }

        /// <summary>
        /// For non-Evo recorders, registers each line from 1 to QuantidadeDeLinhas with its enabled
        /// flag under its shifted channel number (UtilCanal.ObtenhaNumeroCanalDeslocado), the number
        /// the configuration window and the recording service read.
        /// </summary>
        private void desabiliteLinhasConfigCanal(RastreioIP GravadorConfigurado)
        {
            if (!GravadorConfigurado.ehEvo)
            {
                // Lines above 8 have no case in the switch and are not registered.
                for (int i = 1; i <= _Tela.Gravador.QuantidadeDeLinhas; i++)
                {
                    int CanalDeslocado = UtilCanal.ObtenhaNumeroCanalDeslocado(i, GravadorConfigurado.NumeroDaPrimeiraLinha);
                    switch (i)
                    {
                        case 1: UtilCanal.CadastreCanalDeGravacao(CanalDeslocado, GravadorConfigurado.Linha01EstaHabilitada);
                            break;

                        case 2:
                            UtilCanal.CadastreCanalDeGravacao(CanalDeslocado, GravadorConfigurado.Linha02EstaHabilitada);
                            break;

                        case 3:
                            UtilCanal.CadastreCanalDeGravacao(CanalDeslocado, GravadorConfigurado.Linha03EstaHabilitada);
                            break;

                        case 4:
                            UtilCanal.CadastreCanalDeGravacao(CanalDeslocado, GravadorConfigurado.Linha04EstaHabilitada);
                            break;

                        case 5:
                            UtilCanal.CadastreCanalDeGravacao(CanalDeslocado, GravadorConfigurado.Linha05EstaHabilitada);
                            break;

                        case 6:
                            UtilCanal.CadastreCanalDeGravacao(CanalDeslocado, GravadorConfigurado.Linha06EstaHabilitada);
                            break;

                        case 7:
                            UtilCanal.CadastreCanalDeGravacao(CanalDeslocado, GravadorConfigurado.Linha07EstaHabilitada);
                            break;

                        case 8:
                            UtilCanal.CadastreCanalDeGravacao(CanalDeslocado, GravadorConfigurado.Linha08EstaHabilitada);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Copies recorder-wide values from the form and the tracked recorder into
        /// GravadorConfigurado and returns the same object.
        /// </summary>
        private RastreioIP carregueDemaisConfiguracoes(RastreioIP GravadorConfigurado)
        {
            GravadorConfigurado.Serial                      = _Tela.Gravador.Serial;
            // The new password comes from the form. The current access password and current
            // address come from the tracked recorder.
            GravadorConfigurado.NovaSenha                   = _Tela.SenhaGravadorIP;
            GravadorConfigurado.IPAtualDoGravador           = _Tela.Gravador.IpDoHardware;
            GravadorConfigurado.QuantidadeDeLinhas          = _Tela.Gravador.QuantidadeDeLinhas;

            GravadorConfigurado.SenhaDeAcessoHardware       = _Tela.Gravador.SenhaDeAcessoHardware;
           
            // With automatic addressing on, the recorder's address fields below are still copied,
            // but configuracaoDeRedeServidorOk has not validated them.
            GravadorConfigurado.DhcpHabilitado              = _Tela.ObtenhaEnderecoIPAuto;
            GravadorConfigurado.IpDoHardware                = _Tela.IPGravador;
            GravadorConfigurado.MascSubRede                 = _Tela.MascaraDeSubRede;
            GravadorConfigurado.GatewayPadrao               = _Tela.Gateway;
            GravadorConfigurado.Dns                         = _Tela.ServidorDns;

            // The remote server address and the port are copied as entered. The port stays a
            // string here.
            GravadorConfigurado.IpDeDestino                 = _Tela.IPServidor;
            GravadorConfigurado.Porta                       = _Tela.PortaServidor;
            


            // .Value throws when there is no number, so this relies on
            // configuracaoNumeroDaPrimeiraLinhaOk having passed.
            GravadorConfigurado.NumeroDaPrimeiraLinha       = _Tela.NumeroPrimeiroCanal.Value;
            // The silence time is validated only when some line is non-analog. With all lines
            // analog it may be empty, and it is then sent as 0.
            GravadorConfigurado.TempoDeSilencio             = _Tela.TempoSilencioVox.HasValue ? _Tela.TempoSilencioVox.Value : 0;

            return GravadorConfigurado;
        }

        private RastreioIP carregueConfiguracaoDeCadaLinha(RastreioIP GravadorConfigurado)
        {
            for (int i = 1; i <= _Tela.Gravador.QuantidadeDeLinhas; i++)
            {
                switch(i)
                {
                    case 1: carregueConfiguracaoCanal01(GravadorConfigurado);
                        break;

                    case 2: carregueConfiguracaoCanal02(GravadorConfigurado);
                        break;

                    case 3: carregueConfiguracaoCanal03(GravadorConfigurado);
                        break;

                    case 4: carregueConfiguracaoCanal04(GravadorConfigurado);
                        break;

                    case 5: carregueConfiguracaoCanal05(GravadorConfigurado);
                        break;

                    case 6: carregueConfiguracaoCanal06(GravadorConfigurado);
                        break;

                    case 7: carregueConfiguracaoCanal07(GravadorConfigurado);
                        break;

                    case 8: carregueConfiguracaoCanal08(GravadorConfigurado);
                        break;
                }
            }

            return GravadorConfigurado;
        }

        private void carregueConfiguracaoCanal01(RastreioIP GravadorConfigurado)
        {
            ConfigHardwareCanal oConfigCanal = obtenhaConfiguracaoDoCanal(1);

            if (oConfigCanal != null)
            {
                GravadorConfigurado.Linha01EhAnalogica = oConfigCanal.LinhaEhAnalogica;
                // An empty sensitivity becomes 0. Analog lines skip the sensitivity check, so they
                // can reach here empty.
                GravadorConfigurado.SensibilidadeLinha01 = oConfigCanal.SensibilidadeVox.HasValue ? oConfigCanal.SensibilidadeVox.Value : 0;
                GravadorConfigurado.Linha01EstaHabilitada = oConfigCanal.LinhaHabilitada;
            }
        }

        private void carregueConfiguracaoCanal02(RastreioIP GravadorConfigurado)
        {
            ConfigHardwareCanal oConfigCanal = obtenhaConfiguracaoDoCanal(2);

            if (oConfigCanal != null)
            {
                GravadorConfigurado.Linha02EhAnalogica = oConfigCanal.LinhaEhAnalogica;
                GravadorConfigurado.SensibilidadeLinha02 = oConfigCanal.SensibilidadeVox.HasValue ? oConfigCanal.SensibilidadeVox.Value : 0;
                GravadorConfigurado.Linha02EstaHabilitada = oConfigCanal.LinhaHabilitada;
            }
        }

        private void carregueConfiguracaoCanal03(RastreioIP GravadorConfigurado)
        {
            ConfigHardwareCanal oConfigCanal = obtenhaConfiguracaoDoCanal(3);

            if (oConfigCanal != null)
            {
                GravadorConfigurado.Linha03EhAnalogica = oConfigCanal.LinhaEhAnalogica;
                GravadorConfigurado.SensibilidadeLinha03 = oConfigCanal.SensibilidadeVox.HasValue ? oConfigCanal.SensibilidadeVox.Value : 0;
                GravadorConfigurado.Linha03EstaHabilitada = oConfigCanal.LinhaHabilitada;
            }
        }

        private void carregueConfiguracaoCanal04(RastreioIP GravadorConfigurado)
        {
            ConfigHardwareCanal oConfigCanal = obtenhaConfiguracaoDoCanal(4);

            if (oConfigCanal != null)
            {
                GravadorConfigurado.Linha04EhAnalogica = oConfigCanal.LinhaEhAnalogica;
                GravadorConfigurado.SensibilidadeLinha04 = oConfigCanal.SensibilidadeVox.HasValue ? oConfigCanal.SensibilidadeVox.Value : 0;
                GravadorConfigurado.Linha04EstaHabilitada = oConfigCanal.LinhaHabilitada;
            }
        }

        private void carregueConfiguracaoCanal05(RastreioIP GravadorConfigurado)
        {
            ConfigHardwareCanal oConfigCanal = obtenhaConfiguracaoDoCanal(5);

            if (oConfigCanal != null)
            {
                GravadorConfigurado.Linha05ehAnalogica = oConfigCanal.LinhaEhAnalogica;
                GravadorConfigurado.SensibilidadeLinha05 = oConfigCanal.SensibilidadeVox.HasValue ? oConfigCanal.SensibilidadeVox.Value : 0;
                GravadorConfigurado.Linha05EstaHabilitada = oConfigCanal.LinhaHabilitada;
            }
        }

        private void carregueConfiguracaoCanal06(RastreioIP GravadorConfigurado)
        {
            ConfigHardwareCanal oConfigCanal = obtenhaConfiguracaoDoCanal(6);

            if (oConfigCanal != null)
            {
                GravadorConfigurado.Linha06ehAnalogica = oConfigCanal.LinhaEhAnalogica;
                GravadorConfigurado.SensibilidadeLinha06 = oConfigCanal.SensibilidadeVox.HasValue ? oConfigCanal.SensibilidadeVox.Value : 0;
                GravadorConfigurado.Linha06EstaHabilitada = oConfigCanal.LinhaHabilitada;
            }
        }

        private void carregueConfiguracaoCanal07(RastreioIP GravadorConfigurado)
        {
            ConfigHardwareCanal oConfigCanal = obtenhaConfiguracaoDoCanal(7);

            if (oConfigCanal != null)
            {
                GravadorConfigurado.Linha07ehAnalogica = oConfigCanal.LinhaEhAnalogica;
                GravadorConfigurado.SensibilidadeLinha07 = oConfigCanal.SensibilidadeVox.HasValue ? oConfigCanal.SensibilidadeVox.Value : 0;
                GravadorConfigurado.Linha07EstaHabilitada = oConfigCanal.LinhaHabilitada;
            }
        }

        private void carregueConfiguracaoCanal08(RastreioIP GravadorConfigurado)
        {
            ConfigHardwareCanal oConfigCanal = obtenhaConfiguracaoDoCanal(8);

            if (oConfigCanal != null)
            {
                GravadorConfigurado.Linha08ehAnalogica = oConfigCanal.LinhaEhAnalogica;
                GravadorConfigurado.SensibilidadeLinha08 = oConfigCanal.SensibilidadeVox.HasValue ? oConfigCanal.SensibilidadeVox.Value : 0;
                GravadorConfigurado.Linha08EstaHabilitada = oConfigCanal.LinhaHabilitada;
            }
        }
        
        /// <summary>
        /// Evo recorders never need a password. A non-Evo recorder needs one only when its stored
        /// password is flagged invalid.
        /// </summary>
        private Boolean configuracaoDaSenhaDeAcessoOk()
        {
            // Example: a non-Evo recorder with SenhaEhInvalida true and an empty SenhaGravadorIP
            // fails, and the second tab is selected.
            if (!_Tela.Gravador.ehEvo && _Tela.Gravador.SenhaEhInvalida)
            {
                if (UtilValidaCampo.CampoEstaVazio(_Tela.SenhaGravadorIP))
                {
                    UtilMsgBox.ExibaMsgAdvertencia("A senha para envio das informações deve ser informada.");

                    _Tela.TabConfigHardware.SelectedIndex = 1;

                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Requires a value in the first channel number field. The number itself is not
        /// range-checked here.
        /// </summary>
        private Boolean configuracaoNumeroDaPrimeiraLinhaOk()
        {
            if (!_Tela.NumeroPrimeiroCanal.HasValue)
            {
                UtilMsgBox.ExibaMsgAdvertencia("O número do primeiro canal não foi informado ou é inválido.");

                _Tela.TabConfigHardware.SelectedIndex = 0;

                return false;
            }

            return true;
        }

        private Boolean configuracaoDeRedeServidorOk()
        {
            // With automatic addressing on, the recorder's own four addresses skip validation; the
            // remote server and the port are checked either way.
            if (!_Tela.ObtenhaEnderecoIPAuto)
            {
                // Each field passes exactly one true flag, which selects the label used in the
                // warning.
                if (!validaIP(_Tela.IPGravador,        true, false, false, false, false)) return false;
                if (!validaIP(_Tela.MascaraDeSubRede,  false, true, false, false, false)) return false;
                if (!validaIP(_Tela.Gateway,           false, false, true,  false, false)) return false;
                if (!validaIP(_Tela.ServidorDns,       false, false, false, true, false)) return false;
            }
            if (!validaIP(_Tela.IPServidor,        false, false, false, false, true)) return false;

            // The valid port range is 1 to 65535. For example, 70000 fails the first check, and 0
            // passes it but fails the second check with its own message.
            if (!UtilValidaCampo.CampoEhNumerico(_Tela.PortaServidor) || Convert.ToInt32(_Tela.PortaServidor) > 65535)
            {
                UtilMsgBox.ExibaMsgAdvertencia("A porta não foi informada ou é inválida.");

                _Tela.TabConfigHardware.SelectedIndex = 1;

                return false;
            }
            else if (Convert.ToInt32(_Tela.PortaServidor) <= 0)
            {
                UtilMsgBox.ExibaMsgAdvertencia("A porta deve ser informada.");

                _Tela.TabConfigHardware.SelectedIndex = 1;

                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns false with a labelled warning on the second tab when UtilIP rejects the address.
        /// If several flags were true, the last matching one would set the label.
        /// </summary>
        private Boolean validaIP(String IP, Boolean ehIPGrv, Boolean ehMaskRede, Boolean ehGateway, Boolean ehDns, Boolean ehEndServidor)
        {
            String Mensagem = "{0}: O endereço não foi informado ou é inválido.";
            String Descricao = "";

            if (!Lansaro_Componentes.Utilidades.UtilIP.IPehValido(IP))
            {
                if (ehIPGrv)        Descricao = "Endereço IP";
                if (ehMaskRede)     Descricao = "Máscara de sub rede";
                if (ehGateway)      Descricao = "Gateway";
                if (ehDns)          Descricao = "Dns";
                if (ehEndServidor)  Descricao = "Servidor Remoto";

                UtilMsgBox.ExibaMsgAdvertencia(String.Format(Mensagem, Descricao));

                _Tela.TabConfigHardware.SelectedIndex = 1;

                return false;
            }

            return true;
        }

        private Boolean configuracaoDeCanalOk()
        {
            for (int i = 1; i <= _Tela.Gravador.QuantidadeDeLinhas; i++)
            {
                switch (i)
                {
                    case 1:
                        if (!configuracaoCanalOk(i)) return false;
                        break;

                    case 2:
                        if (!configuracaoCanalOk(i)) return false;
                        break;

                    case 3:
                        if (!configuracaoCanalOk(i)) return false;
                        break;

                    case 4:
                        if (!configuracaoCanalOk(i)) return false;
                        break;

                    case 5:
                        if (!configuracaoCanalOk(i)) return false;
                        break;

                    case 6:
                        if (!configuracaoCanalOk(i)) return false;
                        break;

                    case 7:
                        if (!configuracaoCanalOk(i)) return false;
                        break;

                    case 8:
                        if (!configuracaoCanalOk(i)) return false;
                        break;
                }
            }

            return true;
        }

        /// <summary>
        /// A line with no panel passes, and so does an analog line. A non-analog line needs a Vox
        /// sensitivity and the shared silence time.
        /// </summary>
        private Boolean configuracaoCanalOk(Int32 Canal)
        {
            ConfigHardwareCanal oConfigCanal = obtenhaConfiguracaoDoCanal(Canal);

            if(oConfigCanal != null)
            {
                if (!oConfigCanal.LinhaEhAnalogica)
                {
                    if (!oConfigCanal.SensibilidadeVox.HasValue)
                    {
                        // The channel is shown with two digits, for example 3 becomes "Canal 03".
                        UtilMsgBox.ExibaMsgAdvertencia(String.Format("Canal {0}: A sensiblidade Vox não foi informada ou é inválida",Canal.ToString("00")));

                        _Tela.TabConfigHardware.SelectedIndex = 0;

                        return false;
                    }

                    // The silence time is a single form field, so it is checked again for each
                    // non-analog line with the same result.
                    return configuracaoTempoSilencioOk();
                }
                else
                    return true;
            }
            else
                return true;
        }

        /// <summary>
        /// Checks only that the field has a value, not its size. On failure the first tab is
        /// selected.
        /// </summary>
        private Boolean configuracaoTempoSilencioOk()
        {
            if (!_Tela.TempoSilencioVox.HasValue)
            {
                UtilMsgBox.ExibaMsgAdvertencia("O tempo de silêncio Vox não foi informado ou é inválido.");

                _Tela.TabConfigHardware.SelectedIndex = 0;

                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns a new ConfigHardwareCanal snapshot of the first panel with a matching channel,
        /// or null when none matches. Later edits to the panel do not change a snapshot already
        /// taken.
        /// </summary>
        private ConfigHardwareCanal obtenhaConfiguracaoDoCanal(Int32 Canal)
        {
            // The explicit element type makes foreach cast every child, so stackPanelCanal must
            // contain only ConfigCanal controls.
            foreach (ConfigCanal item in _Tela.stackPanelCanal.Children)
            {
                if (item.Canal == Canal)
                    return new ConfigHardwareCanal(item.Canal,
                                                   item.ehAnalogica,
                                                   item.SensibilidadeVox,
                                                   item.LinhaEstaHabilitada);
            }

            return null;
        }
    }
}
