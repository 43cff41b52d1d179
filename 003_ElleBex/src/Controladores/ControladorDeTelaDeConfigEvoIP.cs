using System;
using System.Collections.Generic;
using Lansaro_Componentes;
using Lansaro_Componentes.ObjetosDeNegocio;
using System.ServiceProcess;
using ElleBex.UserControls;
using Lansaro_Componentes.Servicos;
using System.Windows.Controls;
using System.Windows.Input;
using Lansaro_Componentes.Excessoes;
using ElleBex.Utilidades;
using ElleBex.Contantes;


namespace ElleBex.Controladores
{
    /// <summary>
    /// Classe controladora da tela de configuração do produto EvoIP
    /// </summary>
    class ControladorDeTelaDeConfigEvoIP
    {


        /// <summary>
        /// Referência para a tela
        /// </summary>
        private ConfigEvoIP _Tela = null;

        /// <summary>
        /// Armazena informação do OperaInbox Lansaro (Servidor)
        /// </summary>
        private RastreioIP _ServidorInbox = null;

        /// <summary>
        /// Armazena informação do OperaInbox Lansaro (Evo)
        /// </summary>
        private RastreioIP _EvoInbox = null;

        /// <summary>
        /// Serviço de obtenção das configurações de EvoIP
        /// </summary>
        private ServicoDeConfiguracaoMultiLinhas _ServicoConfigEvoIP = null;

        /// <summary>
        /// Serviço de rastreio de equipamentos conectados na rede
        /// </summary>
        private ServicoDeConexaoDeHardware _SrvConHardware = null;
        
        /// <summary>
        /// Serviço de rastreio e configuração de equipamentos (evos)
        /// </summary>
        private ServicoDeRastreioLansaroEvo _SrvRastreioEvo = null;

        /// <summary>
        /// Serviço de rastreio e configuração de equipamentos (Placas IP)
        /// </summary>
        private ServicoDeRastreioLansaroIP _SrvRastreioIP = null;

        /// <summary>
        /// Construtor da classe
        /// </summary>
        public ControladorDeTelaDeConfigEvoIP()
        {
        }

        /// <summary>
        /// Construtor da classe
        /// </summary>
        public ControladorDeTelaDeConfigEvoIP(ConfigEvoIP Tela)
        {
            _Tela = Tela;

        }


        /// <summary>
        /// Prepares the screen when it opens. Any exception is logged and swallowed, so a failure
        /// in one step silently skips every step after it.
        /// </summary>
        public void InicieTela()
        {
            try
            {
                //Começar a tela de integracao
                _Tela.UsrConfigEmail.TelaEmConfiguracao = _Tela;
                // Both user controls get the owning screen before either one loads, so each
                // control knows which screen it configures.
                _Tela.UsrConfigIntegracao.TelaEmConfiguracao = _Tela;

                //Começar a tela de integração
                _Tela.UsrConfigEmail.CarregueConfiguracoes();
                _Tela.UsrConfigIntegracao.CarregueConfiguracoes();

                //Carregar as configurações de EvoIP
                CarregueConfigEvoIp();

                //Listar os gravadores da rede
                AtualizeGravadoresConectados();
            }
            catch (Exception ex)
            {
                LansaroGerenciadorDeExcessoes.RegistreExcessao(ex,"","");
            }
        }


        /// <summary>
        /// Carrega as configurações do EvoIP
        /// </summary>
        public void CarregueConfigEvoIp()
        {
            // This call is not inside a try. A failure here propagates to InicieTela, whose catch
            // then also skips listing the connected recorders.
            Lansaro_Componentes.ObjetosDeNegocio.ConfiguracaoMultilinhas Config = ObtenhaServicoConfigEvoIp().ObtenhaConfiguracoesMultilinhas();

            // With no stored configuration, both text fields keep whatever text they already hold.
            if (Config!=null)
            {
                _Tela.QtdeDesconsiderarChamadaEfetuada = Config.QtdeDesconsiderarChamadaEFetuada.ToString();
                _Tela.PortaUDP = Config.PortaUDP.ToString();
            }
        }

        /// <summary>
        /// Obtém o rastreio do gravador EVO ligado ao OperaInbox Lansaro
        /// </summary>
        public RastreioIP ObtenhaRastreioEvoInbox(List<RastreioIP> ListaEvo)
        {
            // Returns the first entry whose current IP equals the fixed address below, or null
            // when no entry matches. ListaEvo must not be null.
            foreach (RastreioIP Rastreio in ListaEvo)
            {
                // string.Compare matches the whole text exactly. A null IP compares as different,
                // so it never matches.
                if (string.Compare(Rastreio.IPAtualDoGravador, Constantes.IP_GRAVADOR_EVO_INBOX) == 0)
                {
                    return Rastreio;
                }
            
            }

            return null;
        
        }

        /// <summary>
        /// Obtém o rastreio do servidor do Opera InBox Lansaro
        /// </summary>
        public RastreioIP ObtenhaRastreioServidorInbox(List<RastreioIP> ListaInbox)
        {
            // The first entry tagged ServidorInBox wins and any later ones are ignored. Returns
            // null when there is none.
            foreach (RastreioIP Rastreio in ListaInbox)
            {
                if (Rastreio.ProdutoLansaro == Enumeradores.ProdutosLansaro.ServidorInBox)
                {
                    return Rastreio;
                }

            }

            return null;

        }



        /// <summary>
        /// Rastreia gravadores na rede
        /// </summary>
        public void RastreieGravadores()
        {
            // In Inbox mode, the server is found by a broadcast scan and the recorder by a scan
            // without broadcast, and only the recorder is listed. Otherwise Evo and IP recorders
            // are merged. The grid is cleared before scanning, so on an error it stays empty and
            // the error is only logged.
            try
            {
                //Verificar se é OpertaInbox
                bool EhInbox = (_Tela.ProdutoLansaro == Enumeradores.ProdutosLansaro.ServidorInBox);


                //Me certificar que não há gravador na lista
                _Tela.grdGravadores.DataContext = null;

                //Colocar mensagem de aguarde...
                _Tela.Cursor = Cursors.Wait;


                //2 - Rastrear os gravadores evo na rede
                List<RastreioIP> ListaRastreioEvo = null;
                List<RastreioIP> ListaComBroadcast = null;
                List<RastreioIP> ListaSemBroadcast = null;

                // The two Inbox fields set in this branch are reused later by
                // AbraTelaConfigGravador. A scan must therefore precede opening the recorder
                // settings in Inbox mode.
                if (EhInbox)
                {
                    ListaRastreioEvo = new List<RastreioIP>();

                    //2.1 Rastrear com broadcast
                    ListaComBroadcast = ObtenhaServicoRastreioEvo().ObtenhaGravadoresEvo(true);
                    _ServidorInbox = ObtenhaRastreioServidorInbox(ListaComBroadcast);


                    //2.2 Rastrear sem broadcast
                    ListaSemBroadcast = ObtenhaServicoRastreioEvo().ObtenhaGravadoresEvo(false);
                    _EvoInbox = ObtenhaRastreioEvoInbox(ListaSemBroadcast);

                    // The recorder entry takes the server's network data, product and date. The
                    // grid row and the settings window then show the server's values for the
                    // recorder.
                    if (_ServidorInbox!=null && _EvoInbox!=null)
                    {
                        //Replicar as informações do servidor
                        _EvoInbox.IpDoHardware = _ServidorInbox.IpDoHardware;
                        _EvoInbox.MascSubRede = _ServidorInbox.MascSubRede;
                        _EvoInbox.Dns = _ServidorInbox.Dns;
                        _EvoInbox.GatewayPadrao = _ServidorInbox.GatewayPadrao;
                        _EvoInbox.ProdutoLansaro = _ServidorInbox.ProdutoLansaro;
                        _EvoInbox.DataAtualHardware = _ServidorInbox.DataAtualHardware;

                        //Adicionar só o evo
                        ListaRastreioEvo.Add(_EvoInbox);
                    }
                    else
                    {
                        // If either the server or the recorder is missing, the grid is bound to an
                        // empty list and only a warning is shown.
                        if (_ServidorInbox==null)
                        {
                            UtilMsgBox.ExibaMsgAdvertencia("O Servidor Inbox não foi encontrado. Observe as informações no LCD do equipamento.");
                        }
                        else
                        {
                            UtilMsgBox.ExibaMsgAdvertencia("Nenhum Hardware Ligado ao Servidor inBox.Observe as conexão de Rede.");
                        }
                    }

                    
                    //3 Alimentar a lista
                    _Tela.grdGravadores.DataContext = ListaRastreioEvo;


                    //3.1 Atualiza a lista de gravadores
                    this._Tela.GravadoresRastreados = ListaRastreioEvo;


                }
                else
                {
                    //Obtém os gravadores Evo na rede sem broadcast
                    ListaSemBroadcast = ObtenhaServicoRastreioEvo().ObtenhaGravadoresEvo(false);


                    //3 Procurar gravador IP
                    List<RastreioIP> ListaRastreioIP = ObtenhaServicoRastreioIP().ObtenhaGravadoresIP();

                    //4 Preencher a lista com os gravadores rastreados ordenados
                    List<RastreioIP> ListaRastreio = ObtenhaListaTodosGravadores(ListaRastreioIP, ListaSemBroadcast);

                    //5 Preencher a lista com os gravadores rastreados
                    _Tela.grdGravadores.DataContext = ListaRastreio;

                    //5.1 Atualiza a lista de gravadores
                    this._Tela.GravadoresRastreados = ListaRastreio;
                }


            }
            catch (Exception ex)
            {
                LansaroGerenciadorDeExcessoes.RegistreExcessao(ex,"","");
            }
            finally
            {
                // Runs on both success and failure, so the wait cursor is never left on. Setting
                // it to null falls back to the inherited cursor.
                _Tela.Cursor = null;
            }


        }

        /// <summary>
        /// Obtém a lista de Gravadores rastreados (Evo e IP)
        /// </summary>
        private List<RastreioIP> ObtenhaListaTodosGravadores(List<RastreioIP> ListaIP, List<RastreioIP> ListaEvo)
        {
            // Both lists must be non-null. Evo entries are added before IP entries, and then the
            // whole list is ordered by first line number.
            List<RastreioIP> ListaTodos = new List<RastreioIP>();

            foreach (RastreioIP RastreioEvo in ListaEvo)
            {
                ListaTodos.Add(RastreioEvo);
            }


            foreach (RastreioIP RastreioIp in ListaIP)
            {
                ListaTodos.Add(RastreioIp);
            }

            //Ordenar a Lista
            ListaTodos.Sort
                (
                delegate(RastreioIP x, RastreioIP y)
                {
                    return x.NumeroDaPrimeiraLinha.CompareTo(y.NumeroDaPrimeiraLinha);
                }
                );

            return ListaTodos;

        }

        /// <summary>
        /// Atualizar gravadores conectados.
        /// </summary>
        public void AtualizeGravadoresConectados()
        {
            try
            {
                List<Lansaro_Componentes.ObjetosDeNegocio.ConexaoDeHardware> Lista = ObtenhaSrvConexaoHardware().ObtenhaHardwaresConectados();

                List<Lansaro_Componentes.ObjetosDeNegocio.ConexaoDeHardware> ListaTela = new List<Lansaro_Componentes.ObjetosDeNegocio.ConexaoDeHardware>();

                foreach (Lansaro_Componentes.ObjetosDeNegocio.ConexaoDeHardware Item in Lista)
                {
                    // Only hardware that is connected and tagged EvoIp reaches the grid. Other
                    // products returned by the same service are dropped.
                    if (Item.EstaConectado)
                    {
                        if (Item.ProdutoLansaro == Enumeradores.ProdutosLansaro.EvoIp)
                        {
                            ListaTela.Add(Item);
                        }
                        
                    }
                
                }



                _Tela.grdConectados.DataContext = null;
                _Tela.grdConectados.DataContext = ListaTela;

            }
            catch (Exception ex)
            {
                LansaroGerenciadorDeExcessoes.RegistreExcessao(ex,"","");
            }
        }

        /// <summary>
        /// Salvar configurações de EvoIP
        /// </summary>
        public bool SalveConfiguracaoEvoIP()
        {
            // Order matters here. E-mail is validated and saved first, and a failure there stops
            // everything. Integration is saved next, before the multi-line fields are validated,
            // so it is kept even when those fields fail.
            if (SalveConfiguracaoEmail())
            {
                _Tela.UsrConfigIntegracao.SalveConfiguracaoDeIntegracao();

                return SalveConfigEvoIP();
            }
            else
                return false;

        }

        /// <summary>
        /// Salva as configurações de EvoIP
        /// </summary>
        private bool SalveConfigEvoIP()
        {

            if (ConfigEvoIPOk())
            {
                // These conversions rely on ConfigEvoIPOk having checked that both fields are
                // present and numeric.
                int Qtde_ChamadaEfetuada = Convert.ToInt32(_Tela.QtdeDesconsiderarChamadaEfetuada);
                int Porta_Udp = Convert.ToInt32(_Tela.PortaUDP);
                ObtenhaServicoConfigEvoIp().GraveConfiguracoesMultiLinhas(new ConfiguracaoMultilinhas(Qtde_ChamadaEfetuada, Porta_Udp));

                return true;
            
            }
            else
                return false;
        }

        /// <summary>
        /// Valida a tela de configução de multi-linhas (audio)
        /// </summary>
        private bool ConfigEvoIPOk()
        {
            // An empty quantity and a non-numeric quantity share one message, while the UDP port
            // gets a separate message for each case. Every failure switches to tab 1 so the user
            // sees the field.
            if (UtilValidaCampo.CampoEstaVazio(_Tela.QtdeDesconsiderarChamadaEfetuada) || !UtilValidaCampo.CampoEhNumerico(_Tela.QtdeDesconsiderarChamadaEfetuada))
            {
                UtilMsgBox.ExibaMsgAdvertencia("A quantidade de caracteres a ser desconsiderados para chamadas efetuadas não foi informado ou é inválido");
                _Tela.tabConfigEvo.SelectedIndex = 1;
                return false;
            }
            else if (UtilValidaCampo.CampoEstaVazio(_Tela.PortaUDP))
            {
                UtilMsgBox.ExibaMsgAdvertencia("A porta UDP deve ser informada.");
                _Tela.tabConfigEvo.SelectedIndex = 1;
                return false;
            }
            else if (!UtilValidaCampo.CampoEhNumerico(_Tela.PortaUDP))
            {
                UtilMsgBox.ExibaMsgAdvertencia("A porta UDP informada é inválida.");
                _Tela.tabConfigEvo.SelectedIndex = 1;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Salva as configurações de email
        /// </summary>
        private bool SalveConfiguracaoEmail()
        {
            return _Tela.UsrConfigEmail.SalveConfiguracaoDeEmail();

        }

        /// <summary>
        /// Mostra a janela de informações do evo
        /// </summary>
        public void MostreInformacoesDoGravador()
        {
            RastreioIP Rastreio = _Tela.GravadorSelecionado;

            // Nothing opens when no row is selected.
            if (Rastreio != null)
            {
                UtilAbreTela.AbreTelaInformacoesGravadorEvoIP(Rastreio);
            }
        }

        /// <summary>
        /// Abrir tela de configuração do Evo
        /// </summary>
        public void AbraTelaConfigGravador()
        {
            RastreioIP Rastreio = _Tela.GravadorSelecionado;

            if (Rastreio != null)
            {
                //Verificar se é OperaInbox
                if (_Tela.ProdutoLansaro== Enumeradores.ProdutosLansaro.ServidorInBox)
                {
                    //Abrir Tela de configuração do gravador inbox
                    UtilAbreTela.AbreTelaConfigGravador(_EvoInbox, _ServidorInbox, Rastreio, _Tela);
                }
                else
                {
                    UtilAbreTela.AbreTelaConfigGravador(Rastreio, _Tela);
                }
               
                
            
            }
        }




        /// <summary>
        /// Obtém serviço de config ip evo
        /// </summary>
        private ServicoDeConfiguracaoMultiLinhas ObtenhaServicoConfigEvoIp()
        {
            // Created on first use and reused for the life of the controller. The other service
            // getters below follow the same rule.
            if (_ServicoConfigEvoIP == null)
                _ServicoConfigEvoIP = new ServicoDeConfiguracaoMultiLinhas();

            return _ServicoConfigEvoIP;
        }

        /// <summary>
        /// Obtém serviço de conexão de hardware instanciado
        /// </summary>
        private ServicoDeConexaoDeHardware ObtenhaSrvConexaoHardware()
        {
            if (_SrvConHardware == null)
            {
                _SrvConHardware = new ServicoDeConexaoDeHardware();
            }

            return _SrvConHardware;
        }


        /// <summary>
        /// Obtém serviço de rastreie de gravadores EVO
        /// </summary>
        private ServicoDeRastreioLansaroEvo ObtenhaServicoRastreioEvo()
        {
            if (_SrvRastreioEvo == null)
            {
                _SrvRastreioEvo = new ServicoDeRastreioLansaroEvo();
            }

            return _SrvRastreioEvo;
        }

        /// <summary>
        /// Obtém serviço de rastreio de gravadores IP
        /// </summary>
        private ServicoDeRastreioLansaroIP ObtenhaServicoRastreioIP()
        {
            if (_SrvRastreioIP == null)
            {
                _SrvRastreioIP = new ServicoDeRastreioLansaroIP();
            }

            return _SrvRastreioIP;
        }
    }

}
