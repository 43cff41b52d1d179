/*
 * Loads and saves the e-mail notification settings of one product screen, which is reached through
 * _Tela.TelaEmConfiguracao and must be a ConfigEvoIP, ConfigE1 or ConfigMonolinha.
 * CarregueConfiguracoes reads the stored e-mail settings for that product. When they exist it
 * fills the fields, copies the product's notification flags onto the host screen and unlocks the
 * fields. Otherwise it shows the default settings with the fields locked. SalveConfiguracaoDeEmail
 * picks a save routine by host type: any checked flag means the e-mail fields are validated and
 * saved before the product's flags, and no checked flag means the product's stored notification is
 * removed. Every call goes through one lazily created ServicoDeConfiguracaoDeNotificacao.
 */
using System;
using System.Collections.Generic;
using Lansaro_Componentes.ObjetosDeNegocio;
using ElleBex.UserControls;
using Lansaro_Componentes.Servicos;
using Lansaro_Componentes;
using Lansaro_Componentes.Excessoes;
using System.Windows;
using ElleBex.Utilidades;
namespace ElleBex.Controladores
{
    /// <summary>
    /// Controlador de tela de configuração de email
    /// </summary>
    class ControladorDeTelaDeConfiguracaoDeEmail
    {

        /// <summary>
        /// Referência para a tela
        /// </summary>
        private ConfigEmail _Tela = null;

        /// <summary>
        /// Referência para o serviço de configuração
        /// </summary>
        private ServicoDeConfiguracaoDeNotificacao _ServicoDeConfigNotificacao = null;

        /// <summary>
        /// Construtor da classe
        /// </summary>
        public ControladorDeTelaDeConfiguracaoDeEmail()
        {
        }

        /// <summary>
        /// Construtor da classe
        /// </summary>
        public ControladorDeTelaDeConfiguracaoDeEmail(ConfigEmail Tela)
        {
            // Every method reads _Tela and its TelaEmConfiguracao, so only a controller built
            // through this constructor can load or save; TelaEmConfiguracao must also be set on
            // the screen before CarregueConfiguracoes runs.
            _Tela = Tela;
        }

        /// <summary>
        /// Carrega configurações de email
        /// </summary>
        public void CarregueConfiguracoes()
        {
            // Any exception is logged and also shown to the user as a warning with its full text,
            // so this method never throws to its caller; that includes the ApplicationException
            // raised for an unsupported host screen.
            try
            {
                //1 Obter as configurações de daquele produto específico
                ConfiguracaoDeEmail Config = ObtenhaServicoDeConfigNotificacao().ObtenhaConfiguracaoDeEmail(UtilProduto.ObtenhaProdutoLansaro(_Tela.TelaEmConfiguracao).Value);


                // A null result means nothing has been saved for this product yet; in that branch
                // the host screen's notification checkboxes are not loaded and keep whatever
                // values they had.
                if (Config != null)
                {
                    //2 Exibir na tela
                    CarregaTelaConfigEmail(Config);

                    //3 Obter as configurações de notificação de acordo com o produto em configuração
                    CarregueConfiguracaoNotificacaoProdutoEmConfiguracao();
                    // The fields are unlocked because this product has its own saved settings, and
                    // the button then reads "Padrão".
                    HabilitaTxtConfigNotificacoes();


                }
                else
                {
                    // Falls back to the service's default settings, then to application settings,
                    // and locks the fields.
                    CarregaTelaConfigEmailPadrao();

                   
                }

            }
            catch (Exception ex)
            {
                LansaroGerenciadorDeExcessoes.RegistreExcessao(ex,"","");
                UtilMsgBox.ExibaMsgAdvertencia(ex.ToString());
            }
        }


        /// <summary>
        /// Carrega as configurações de acordo com o produto selecionado
        /// </summary>
        private void CarregueConfiguracaoNotificacaoProdutoEmConfiguracao()
        {
            // The three type tests are separate ifs rather than else-if, so ProdutoOk is the only
            // record of whether any of them matched.
            bool ProdutoOk = false;
            if (_Tela.TelaEmConfiguracao is ConfigEvoIP)
            {
                //Obter notificacao evo ip
                CarregueConfiguracaoDeNotificacaoEvoIP();
                ProdutoOk = true;
            }

            if (_Tela.TelaEmConfiguracao is ConfigE1)
            {
                //Obter notificacao e1
                CarregueConfiguracaoDeNotificacaoE1();
                ProdutoOk = true;
            }

            if (_Tela.TelaEmConfiguracao is ConfigMonolinha)
            {   
                //Obter notificacao monolinha
               CarregueConfiguracaoDeNotificacaoMonolinha();
                ProdutoOk = true;
            }

             // Reached when the host is none of the three known screens; the exception is caught
             // and shown by CarregueConfiguracoes.
             if (!ProdutoOk)
                 throw new ApplicationException("Obtenção das configurações de e-mail não implementada para este produto.");



        }

        /// <summary>
        /// Obter configuração de notificação do E1
        /// </summary>
        private void CarregueConfiguracaoDeNotificacaoE1()
        {
            // A null result leaves the E1 screen's checkboxes unchanged.
            NotificacaoE1 NotiE1 = ObtenhaServicoDeConfigNotificacao().ObtenhaConfiguracaoNotificacaoE1();

            if (NotiE1 != null)
            {
                // The cast matches the "is ConfigE1" test made before this method is called.
                ConfigE1 Controle = (ConfigE1)_Tela.TelaEmConfiguracao;

                // The business object and the screen name some flags differently
                // (NotificaPoucoEspacoDisco against NotificaPoucoEspacoEmDisco,
                // NotificaPercaDeSinal against NotificaPercaDeSinalE1), so they are paired by
                // meaning and not by name.
                Controle.NotificaArquivoExcluido = NotiE1.NotificaArquivoExcluido;
                Controle.NotificaPoucoEspacoEmDisco = NotiE1.NotificaPoucoEspacoDisco;
                Controle.NotificaPercaDeSinalE1 = NotiE1.NotificaPercaDeSinal;
           
            }

        }

        /// <summary>
        /// Obter configuração de notificação do Monolinha
        /// </summary>
        private void CarregueConfiguracaoDeNotificacaoMonolinha()
        {
            // A null result leaves the Monolinha checkboxes unchanged; the pairing below maps
            // PercaConexao to NotificaPercaConexao and NotificaGravacaoDeletada to
            // NotificaArquivoAudioDeletado.
            NotificacaoMonolinha NotiM = ObtenhaServicoDeConfigNotificacao().ObtenhaConfiguracaoNotificacaoMonolinha();

            if (NotiM != null)
            {
                ConfigMonolinha Controle = (ConfigMonolinha)_Tela.TelaEmConfiguracao;

                Controle.NotificaArquivoAudioDeletado = NotiM.NotificaGravacaoDeletada;
                Controle.NotificaLinhaDesconectada = NotiM.NotificaLinhaDesconectada;
                Controle.NotificaPercaConexao = NotiM.PercaConexao;
                Controle.NotificaPoucoEspacoEmDisco = NotiM.NotificaPoucoEspacoDisco;

            }
        }

        /// <summary>
        /// Obter configuração de notificação do Evolution IP
        /// </summary>
        private void CarregueConfiguracaoDeNotificacaoEvoIP()
        {
            // Same pairing as for Monolinha, with the flags read from the EvoIP notification
            // object and written to the ConfigEvoIP screen.
            NotificacaoEvoIP NotiEvo = ObtenhaServicoDeConfigNotificacao().ObtenhaConfiguracaoNotificacaoEvoIP();

            if (NotiEvo != null)
            {
                // The cast matches the "is ConfigEvoIP" test in
                // CarregueConfiguracaoNotificacaoProdutoEmConfiguracao.
                ConfigEvoIP Controle = (ConfigEvoIP)_Tela.TelaEmConfiguracao;

                Controle.NotificaArquivoAudioDeletado = NotiEvo.NotificaGravacaoDeletada;
                Controle.NotificaLinhaDesconectada = NotiEvo.NotificaLinhaDesconectada;
                Controle.NotificaPercaConexao = NotiEvo.PercaConexao;
                Controle.NotificaPoucoEspacoEmDisco = NotiEvo.NotificaPoucoEspacoDisco;

            }

        }


        /// <summary>
        /// Preenche a teal com as configurações de email
        /// </summary>
        private void CarregaTelaConfigEmail(ConfiguracaoDeEmail Config)
        {
            _Tela.Remetente = Config.Remetente;
            _Tela.Smtp = Config.Smtp;

            // The screen works with the plain password; ObtenhaConfiguracaoDeEmailDaTela encrypts
            // it again with UtilCriptografia.Criptografe when saving.
            _Tela.Senha = Config.SenhaDescritpografada;
            
            // The stored port is converted to text because the screen's Porta property is a
            // string.
            _Tela.Porta = Config.Porta.ToString();

            // Wraps each stored address in a Destinatario for the screen;
            // ObtenhaListaDeDestinatarios does the reverse when saving.
            List<Destinatario> Lista = new List<Destinatario>();
            
            foreach (string Email in Config.ListaDeDestinatarios)
            {
                Lista.Add(new Destinatario(Email));
            }

            _Tela.ListaDestinatarios = Lista;

        }

        /// <summary>
        /// Carrega as configurações de email padrao da aplicação
        /// </summary>
        public void CarregaTelaConfigEmailPadrao()
        {
            // This is the second source of settings; application settings are the third when the
            // service also returns null.
            ConfiguracaoDeEmail Config = ObtenhaServicoDeConfigNotificacao().ObtenhaConfiguracaoDeEmailPadrao();

            if (Config != null)
            {
                // Only the four server fields are filled here; the recipient list on the screen is
                // not touched in this path.
                _Tela.Remetente = Config.Remetente;
                _Tela.Smtp = Config.Smtp;
                _Tela.Senha = Config.SenhaDescritpografada;
                _Tela.Porta = Config.Porta.ToString();


            }
            else
            { 
                //Config default
                _Tela.Remetente = Properties.Settings.Default.EmailRemetente;
                // These values come from Properties.Settings.Default, the last fallback when no
                // default configuration is stored.
                _Tela.Smtp = Properties.Settings.Default.EmailSMTP;
                _Tela.Senha = Properties.Settings.Default.EmailSenha;
                _Tela.Porta = Properties.Settings.Default.EmailPorta;            
            }

             // Both paths through this method end with the fields locked, whichever source
             // supplied the values.
             DesabilitaTxtConfigNotificacoes();

        }

        /// <summary>
        /// Desabilita os textbox de configuração de notificação e mudança o titulo do botão
        /// </summary>
        public void DesabilitaTxtConfigNotificacoes()
        {
            // Locks only the server fields and the password; the recipient box and grid stay
            // editable.
            _Tela.txtPassWord.IsEnabled = false;
            _Tela.txtPorta.IsEnabled = false;
            _Tela.txtRemetente.IsEnabled = false;
            _Tela.txtSmtp.IsEnabled = false;
            // The button text "Modificar" marks the locked state, and
            // HabilitaTxtConfigNotificacoes sets it back to "Padrão".
            _Tela.btoPadrao.Content = "Modificar";
        }

        /// <summary>
        /// Habilita os textbox de configuração de notificação de email
        /// </summary>
        public void HabilitaTxtConfigNotificacoes()
        {
            // Counterpart of DesabilitaTxtConfigNotificacoes; it unlocks the same four fields and
            // changes the button text back.
            _Tela.txtPassWord.IsEnabled = true;
            _Tela.txtPorta.IsEnabled = true;
            _Tela.txtRemetente.IsEnabled = true;
            _Tela.txtSmtp.IsEnabled = true;
            _Tela.btoPadrao.Content = "Padrão";

        }

        /// <summary>
        /// Salve as configurações de e-mail.
        /// </summary>
        public bool SalveConfiguracaoDeEmail()
        {

            // Dispatches on the host screen type, and the first match returns the result of its
            // save routine.
            if (_Tela.TelaEmConfiguracao is ConfigEvoIP)
            {
                return SalveConfiguracoesNotificacaoEvo();
            }


            if (_Tela.TelaEmConfiguracao is ConfigE1)
            {
                return SalveConfiguracoesNotificacaoE1();
            }

            if (_Tela.TelaEmConfiguracao is ConfigMonolinha)
            {
                return SalveConfiguracoesNotificacaoMonolinha();
            }

            // Unlike the load path, this exception is not caught here and reaches whoever called
            // the save.
            throw new ApplicationException("Salvamento de configuração de e-mail não implementada para este produto.");
           
        }

        /// <summary>
        /// Salva as configurações de notificação para o E1
        /// </summary>
        private bool SalveConfiguracoesNotificacaoE1()
        {
            //1 Obter o controle
            ConfigE1 Controle = (ConfigE1)_Tela.TelaEmConfiguracao;

            // If at least one E1 notification is on, a full e-mail setup is required. If every
            // flag is off, the stored notification is removed and no field is validated.
            if (Controle.NotificaArquivoExcluido || Controle.NotificaPercaDeSinalE1 || Controle.NotificaPoucoEspacoEmDisco)
            {
                // On failure the validator has already shown a warning and switched the host
                // screen's tab, so this method only returns false.
                if (ConfiguracaoDeEmailOk(Controle))
                {
                    //1 Salvar configurações basicas de email
                    SalveConfiguracoesDeEmailDaTela();

                    //2 Salvar configurações daquele produto
                     SalveConfiguracaoNotificacaoE1(Controle);
                }
                else
                { return false; }
            }
            else
            { 
             //Remova as configurações
                RemovaConfiguracaoNotificacao(Enumeradores.ProdutosLansaro.LogicE1);
            
            }

            // True is returned both after a successful save and after a removal.
            return true;
        }


        /// <summary>
        /// Salva as configurações de notificação de e-mail do Evo
        /// </summary>
        private bool SalveConfiguracoesNotificacaoEvo()
        {
             //1 Obter o controle
            ConfigEvoIP Controle = (ConfigEvoIP)_Tela.TelaEmConfiguracao;

            // Checks the four EvoIP flags; the same flags are passed on to NotificacaoEvoIP when
            // saving.
            if (Controle.NotificaPercaConexao || Controle.NotificaPoucoEspacoEmDisco || Controle.NotificaLinhaDesconectada || Controle.NotificaArquivoAudioDeletado)
            {

                // The basic e-mail settings are saved before the product's flags, and only after
                // every check in ConfiguracaoDeEmailOk has passed.
                if (ConfiguracaoDeEmailOk(Controle))
                {
                    //1 Salvar configurações basicas de email
                    SalveConfiguracoesDeEmailDaTela();

                    //2 Salvar configurações daquele produto
                    SalveConfiguracaoNotificacaoEvo(Controle);
                }
                else
                { return false; }
            }
            else
            {
                //Remova as configurações
                RemovaConfiguracaoNotificacao(Enumeradores.ProdutosLansaro.EvoIp);

            }
            // True covers both a successful save and a removal under ProdutosLansaro.EvoIp.
            return true;
            
        }

        /// <summary>
        /// Salva as configurações de notificação de e-mail do Monolinha
        /// </summary>
        private bool SalveConfiguracoesNotificacaoMonolinha()
        {
            //1 Obter o controle
            ConfigMonolinha Controle = (ConfigMonolinha)_Tela.TelaEmConfiguracao;

            // When every Monolinha flag is off, the removal is done under ProdutosLansaro.Audio
            // and not under a Monolinha-named value.
            if (Controle.NotificaPercaConexao || Controle.NotificaPoucoEspacoEmDisco || Controle.NotificaLinhaDesconectada || Controle.NotificaArquivoAudioDeletado)
            {
                if (ConfiguracaoDeEmailOk(Controle))
                {
                    //1 Salvar configurações basicas de email
                    SalveConfiguracoesDeEmailDaTela();

                    //2 Salvar configurações daquele produto
                    SalveConfiguracaoNotificacaoMonolinha(Controle);
                }
                else
                { return false; }
            }
            else
            {
                //Remova as configurações
                RemovaConfiguracaoNotificacao(Enumeradores.ProdutosLansaro.Audio);

            }
            // Reached after a successful save or a removal; only a failed validation returns
            // false.
            return true;
            
        }

        /// <summary>
        /// Salva as configurações de notificação do evo
        /// </summary>
        private void SalveConfiguracaoNotificacaoEvo(ConfigEvoIP Controle)
        {
            // Constructor arguments run in the order connection loss, line disconnected, low disk
            // space, audio deleted; Monolinha uses the same order.
            ObtenhaServicoDeConfigNotificacao().SalveConfiguracaoDeNotificacaoEvoIP(new NotificacaoEvoIP(Controle.NotificaPercaConexao, Controle.NotificaLinhaDesconectada, Controle.NotificaPoucoEspacoEmDisco, Controle.NotificaArquivoAudioDeletado));
 
        }

        /// <summary>
        /// Remove a configuração de notificação de email de qualquer produto
        /// </summary>
        private void RemovaConfiguracaoNotificacao(Enumeradores.ProdutosLansaro produto)
        {
           // The product value chooses which stored notification the service deletes.
           ObtenhaServicoDeConfigNotificacao().RemovaNotificaoEmail(produto);
        }


        /// <summary>
        /// Salva as configurações de notificação do Monolinha
        /// </summary>
        private void SalveConfiguracaoNotificacaoMonolinha(ConfigMonolinha Controle)
        {
            // The argument order must match NotificacaoMonolinha's constructor, which is the same
            // order as for EvoIP.
            ObtenhaServicoDeConfigNotificacao().SalveConfiguracaoDeNotificacaoMonolinha(new NotificacaoMonolinha(Controle.NotificaPercaConexao, Controle.NotificaLinhaDesconectada, Controle.NotificaPoucoEspacoEmDisco, Controle.NotificaArquivoAudioDeletado));

        }

        /// <summary>
        /// Salva as configurações de notificação do E1
        /// </summary>
        private void SalveConfiguracaoNotificacaoE1(ConfigE1 Controle)
        {

            // E1 order is file deleted, low disk space, signal loss, which differs from the other
            // two products.
            ObtenhaServicoDeConfigNotificacao().SalveConfiguracaoDeNotificacaoE1(new NotificacaoE1(Controle.NotificaArquivoExcluido, Controle.NotificaPoucoEspacoEmDisco, Controle.NotificaPercaDeSinalE1));
        }

        /// <summary>
        /// Salve as configurações básicas de email
        /// </summary>
        private void SalveConfiguracoesDeEmailDaTela()
        {
            // Builds the configuration from the current field values at save time and stores it.
            ObtenhaServicoDeConfigNotificacao().SalveConfiguracaoDeEmail(ObtenhaConfiguracaoDeEmailDaTela());

        }

        /// <summary>
        /// Obtém as configurações de e-mail da tela
        /// </summary>
        private ConfiguracaoDeEmail ObtenhaConfiguracaoDeEmailDaTela()
        {
            // The product comes from the host screen, so the saved record is tied to that product;
            // the password is encrypted here, while the screen itself keeps plain text.
            return new ConfiguracaoDeEmail() 
            {
                ProdutoLansaro = UtilProduto.ObtenhaProdutoLansaro(_Tela.TelaEmConfiguracao).Value,
                Remetente = _Tela.Remetente,
                Smtp = _Tela.Smtp,
                Porta = _Tela.Porta,
                Senha = Lansaro_Componentes.Utilidades.UtilCriptografia.Criptografe(_Tela.Senha),
                ListaDeDestinatarios = ObtenhaListaDeDestinatarios()
            
            };
        }

        /// <summary>
        /// Obtém os e-mails dos destinatários informados na tela
        /// </summary>
        private List<string> ObtenhaListaDeDestinatarios()
        {
            // Returns only the address strings from the screen's Destinatario list, in grid order.
            List<string> Lista = new List<string>();

            foreach (Destinatario Item in _Tela.ListaDestinatarios)
                Lista.Add(Item.EmailDestinatario);

            return Lista;
        }

        /// <summary>
        /// Validar informações de configurações de email
        /// </summary>
        private bool ConfiguracaoDeEmailOk(UIElement TelaEmConfiguracao)
        {
            // The checks run in the order sender, SMTP, port, password, recipients, and stop at
            // the first failure, so each save attempt shows at most one warning.
            if (!ValidaRemetente(TelaEmConfiguracao)){
                return false;
            }
                
            if (!ValidaSmtp(TelaEmConfiguracao)){
                return false;
            }
               

            if (!ValidaPortaSmtp(TelaEmConfiguracao)){
                return false;
            }
                

            if (!ValidaSenha(TelaEmConfiguracao)){
                return false;
            }
                

            if (!ValidaDestinatarios(TelaEmConfiguracao)){
                return false;
            }
                

            return true;
        }

        /// <summary>
        /// Valida os destinatários informados
        /// </summary>
        private bool ValidaDestinatarios(UIElement TelaEmConfiguracao)
        {
            // An empty list fails; duplicates were already kept out when each address was added.
            if (_Tela.ListaDestinatarios.Count.Equals(0))
            {
                UtilMsgBox.ExibaMsgAdvertencia("Pelo menos um destinatário deve ser informado.");
                ColocaFocoTab(TelaEmConfiguracao);
                return false;
            }

            return  true;
        }



        /// <summary>
        /// Valida a senha do email e retorna se ela foi preenchida
        /// </summary>
        private bool ValidaSenha(UIElement TelaEmConfiguracao)
        {
            // Only checks that the password is not empty; its content is not checked.
            if (UtilValidaCampo.CampoEstaVazio(_Tela.Senha))
            {
                UtilMsgBox.ExibaMsgAdvertencia("A senha deve ser informada.");
                ColocaFocoTab(TelaEmConfiguracao);
                return false;
            }

            return true;

        }


        /// <summary>
        /// Valida a porta SMTP e retorna se ela foi preenchida 
        /// </summary>
        private bool ValidaPortaSmtp(UIElement TelaEmConfiguracao)
        {
            // Checks the port in two steps, first for an empty value and then for a non-numeric
            // one; only the second step clears the box.
            if (UtilValidaCampo.CampoEstaVazio(_Tela.Porta))
            {
                UtilMsgBox.ExibaMsgAdvertencia("A porta dever ser informada.");
                ColocaFocoTab(TelaEmConfiguracao);
                return false;
            }

            if (!UtilValidaCampo.CampoEhNumerico(_Tela.Porta))
            {
                UtilMsgBox.ExibaMsgAdvertencia("A porta informada não é válida.");
                ColocaFocoTab(TelaEmConfiguracao);
                // The invalid port is cleared so the user retypes it.
                _Tela.txtPorta.Clear();
                return false;
            }

            return true;
        }


        /// <summary>
        /// Valida o Smtp e retorna se ele foi preenchido 
        /// </summary>
        private bool ValidaSmtp(UIElement TelaEmConfiguracao)
        {
            if (UtilValidaCampo.CampoEstaVazio(_Tela.Smtp))
            {
                UtilMsgBox.ExibaMsgAdvertencia("O Smtp deve ser informado.");
                ColocaFocoTab(TelaEmConfiguracao);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Validar o remetente e retorna se ele foi preenchido
        /// </summary>
        private bool ValidaRemetente(UIElement TelaEmConfiguracao)
        {

            // The sender must be present and must pass UtilEmail.EmailEhValido.
            if (UtilValidaCampo.CampoEstaVazio(_Tela.Remetente))
            {
                UtilMsgBox.ExibaMsgAdvertencia("O remetente deve ser informado.");
                
                ColocaFocoTab(TelaEmConfiguracao);
                
                return false;
            }

            if(!Lansaro_Componentes.Utilidades.UtilEmail.EmailEhValido(_Tela.Remetente))
            {
                UtilMsgBox.ExibaMsgAdvertencia("O remetente informado não é válido.");
                ColocaFocoTab(TelaEmConfiguracao);
                // An invalid sender is cleared, but an empty one simply stays empty.
                _Tela.txtRemetente.Clear();
                return false;
            
            }

            return true;

        }

        /// <summary>
        /// Adiciona um destinatario.
        /// </summary>
        public void AddDestinatario()
        {
            // Adds the typed address only when it is present, valid and not already in the list.
            if (PodeAddDestinatario())
            {
                // The screen's list is changed in place and then assigned back through the
                // ListaDestinatarios property.
                List<Destinatario> Lista = _Tela.ListaDestinatarios;
                Lista.Add(new Destinatario(_Tela.DestinatarioInformado));
                _Tela.ListaDestinatarios = Lista;
                // The input is cleared and focused again so the next address can be typed straight
                // away.
                _Tela.txtDestinatario.Clear();
                _Tela.txtDestinatario.Focus();
            }
        }

        /// <summary>
        /// Remove o destinatário selecionado
        /// </summary>
        public void RemovaDestinatario(int IndexGrid)
        {
            // A negative index such as -1, meaning no grid row is selected, gives a warning
            // instead of a removal.
            if (IndexGrid >= 0)
            {
                // Removal works by position, so IndexGrid must match the item's place in
                // ListaDestinatarios.
                List<Destinatario> Lista = _Tela.ListaDestinatarios;
                Lista.RemoveAt(IndexGrid);
                _Tela.ListaDestinatarios = Lista;
            }
            else
            {
                UtilMsgBox.ExibaMsgAdvertencia("Selecione um destinatário para remoção.");
            }
        }


        /// <summary>
        /// Verifica se é possível inserir um destinatário
        /// </summary>
        private bool PodeAddDestinatario()
        {

            // Checks run in the order empty, invalid, duplicate; the invalid and duplicate cases
            // also clear the input box.
            if (UtilValidaCampo.CampoEstaVazio(_Tela.DestinatarioInformado))
            {
                UtilMsgBox.ExibaMsgAdvertencia("O destinatário deve ser informado.");
                _Tela.txtDestinatario.Focus();
                return false;
            }

            if (!Lansaro_Componentes.Utilidades.UtilEmail.EmailEhValido(_Tela.DestinatarioInformado))
            {
                UtilMsgBox.ExibaMsgAdvertencia("O destinatário informado não é válido.");
                _Tela.txtDestinatario.Clear();
                _Tela.txtDestinatario.Focus();
                return false;
            }

            if (DestinatarioJaFoiAdicionado())
            {
                UtilMsgBox.ExibaMsgAdvertencia("Este destinatário já foi adicionado.");
                _Tela.txtDestinatario.Clear();
                _Tela.txtDestinatario.Focus();
              
                return false;   
            }

            return true;

        }

         /// <summary>
        /// Verifica se o destinatario selecionado já não foi adiciondado
        /// </summary>
        private bool DestinatarioJaFoiAdicionado()
        {
            foreach (Destinatario Item in _Tela.ListaDestinatarios)
            {
                // Compares with CurrentCultureIgnoreCase, so the result follows the current
                // culture's casing rules.
                if (string.Equals(Item.EmailDestinatario, _Tela.DestinatarioInformado, StringComparison.CurrentCultureIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }

        


        /// <summary>
        /// Colocar a tela no foco
        /// </summary>
        private void ColocaFocoTab(UIElement TelaEmConfiguracao)
        {
            // Selects the host screen's e-mail tab: index 2 on ConfigEvoIP, where index 1 holds
            // the multi-line fields, and index 1 on ConfigE1 and ConfigMonolinha.
            bool Produtook = false;

            if (TelaEmConfiguracao is ConfigEvoIP)
            {
                ConfigEvoIP Tela = (ConfigEvoIP)TelaEmConfiguracao;

                Tela.tabConfigEvo.SelectedIndex = 2;

                Produtook = true;
                
            }


            if (TelaEmConfiguracao is ConfigE1)
            {
                ConfigE1 Tela = (ConfigE1)TelaEmConfiguracao;

                Tela.tabConfigE1.SelectedIndex = 1;

                Produtook = true;
            }

            if (TelaEmConfiguracao is ConfigMonolinha)
            {
                ConfigMonolinha Tela = (ConfigMonolinha)TelaEmConfiguracao;

                Tela.tabConfigMonolinha.SelectedIndex = 1;

                Produtook = true;
            }

            // An unknown host type throws; since the validators call this method, that exception
            // ends the save.
            if (!Produtook)
                throw new ApplicationException("Não implementado tab control focus para este produto");
        }

        /// <summary>
        /// Obtém serviço de configuração de notificação instanciado
        /// </summary>
        private ServicoDeConfiguracaoDeNotificacao ObtenhaServicoDeConfigNotificacao()
        {
            // The service is created on first use and then reused for every later load, save and
            // removal by this controller.
            if (_ServicoDeConfigNotificacao == null)
            {
                _ServicoDeConfigNotificacao = new ServicoDeConfiguracaoDeNotificacao();
            }

            return _ServicoDeConfigNotificacao;
        }

    }
}
