using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using Lansaro_Componentes;
using Lansaro_Componentes.Excessoes;
using Lansaro_Componentes.ObjetosDeNegocio;
using Lansaro_Componentes.Servicos;
using Lansaro_Componentes.Utilidades;
using ElleBex.UserControls;

namespace ElleBex.Controladores
{
    /// <summary>
    /// Responsável pelo controle da tela de configurações de Voip
    /// </summary>
    class ControladorDeTelaConfigVoip
    {

        #region Atributos

        private ConfigVoip _Tela = null;
        private ServicoDeConfiguracaoVoip _SrvConfigVoip = null;

        #endregion

        #region Construtores

        /// <summary>
        /// Instancia o controlador da tela de configurações de VoIP
        /// </summary>
        public ControladorDeTelaConfigVoip()
        {
        }

        /// <summary>
        /// Instancia o controlador de tela configurações de VoIP. Associa a tela de configurações de
        /// VoIP que será controlada
        /// </summary>
        public ControladorDeTelaConfigVoip(ConfigVoip Tela)
        {
            _Tela = Tela;
        }

        #endregion

        #region Métodos Públicos

        /// <summary>
        /// Carrega as configurações para a tela de configurações de Voip
        /// </summary>
        public void CarregueConfiguracoes()
        {
            try
            {
                CarregueControladoresDeRede();
                CarregueConfiguracoesVoip();
            }
            catch (System.Exception Excessao)
            {
                LansaroGerenciadorDeExcessoes.RegistreExcessao(Excessao, "", "");
                // The full exception text, stack trace included, is shown to the user as well as
                // logged.
                UtilMsgBox.ExibaMsgAdvertencia(Excessao.ToString());
            }
        }

        /// <summary>
        /// Carrega os controladores de rede disponíveis no grid de controladores
        /// </summary>
        private void CarregueControladoresDeRede()
        {
            //obtém os controladores de rede
            List<ControladorDeRede> ListaDeControladores = UtilGeraSerialVoip.ObtenhaControladoresDeRede();

            //Insere os controladores de rede no grid de controladores
            _Tela.grdControladores.DataContext = null;
            _Tela.grdControladores.DataContext = ListaDeControladores;
        }

        /// <summary>
        /// Carrega as configurações de VoIP
        /// </summary>
        private void CarregueConfiguracoesVoip()
        {
            ConfiguracaoVoip Configuracao = ObtenhaSrvConfigVoip().ObtenhaConfiguracoesGravadorVoip();

            // No saved configuration means first activation, so the key box stays editable and
            // gets focus.
            if (Configuracao != null)
            {
                ControladorDeRede Controlador = UtilGeraSerialVoip.ObtenhaControladorDeRede(Configuracao.Serial);

                // A saved key whose adapter is not found leaves the fields unfilled and
                // ehPrimeiraAtivacao unchanged.
                if (Controlador == null)
                {
                    UtilMsgBox.ExibaMsgAdvertencia("Não foi possivel obter a placa de rede associada a licensa informada. verifique a instalação do driver ou entre em contato como suporte da Lansaro.");
                }
                else
                {

                    _Tela.ChaveAtivacao = Configuracao.Serial;
                    // The extension limit shown comes from the matched adapter, not from the saved
                    // key.
                    _Tela.QtdeRamais = Controlador.QtdeRamalPermitido.ToString();
                    _Tela.RamaisParaGravacao = Configuracao.ListaDeRamaisPermitidos;
                    _Tela.txtAtivacao.IsReadOnly = true;
                    _Tela.ehPrimeiraAtivacao = false;
                    _Tela.PodeAddRamal = true;
                }
            }
            else
            {
                _Tela.txtAtivacao.IsReadOnly = false;
                _Tela.txtAtivacao.Focus();
            }
        }

        /// <summary>
        /// Salva as configurações de VoIP
        /// </summary>
        public bool SalveConfiguracoes()
        {
            try
            {
                //Verifica se as configurações estão ok
                if (ConfigOk())
                {
                    /*A chave só será redescriptografada e gravada na configuração caso seja
                     * a primeira ativação */
                    string Serial = _Tela.ehPrimeiraAtivacao ? UtilGeraSerialVoip.ObtenhaSerialDeAtivacao(_Tela.ChaveAtivacao) : _Tela.ChaveAtivacao;

                    ConfiguracaoVoip Configuracao = new ConfiguracaoVoip();
                    Configuracao.Serial = Serial;
                    Configuracao.ListaDeRamaisPermitidos = _Tela.RamaisParaGravacao;
                    ObtenhaSrvConfigVoip().GraveConfiguracaoVoip(Configuracao);

                    // The screen then holds the stored serial, so later saves pass it through
                    // without conversion.
                    _Tela.ChaveAtivacao = Serial;
                    _Tela.txtAtivacao.IsReadOnly = true;
                    _Tela.PodeAddRamal = true;

                    return true;
                }
            }
            catch (System.Exception Excessao)
            {
                LansaroGerenciadorDeExcessoes.RegistreExcessao(Excessao, "", "");
                UtilMsgBox.ExibaMsgAdvertencia(Excessao.ToString());
            }

            // Reached both for invalid input and after a logged exception.
            return false;
        }

        /// <summary>
        /// Verifica se os controles da tela de configurações de Voip estão ok
        /// </summary>
        private bool ConfigOk()
        {
            if (UtilValidaCampo.CampoEstaVazio(_Tela.ChaveAtivacao))
            {
                UtilMsgBox.ExibaMsgAdvertencia("A chave de ativação deve ser informada.");
                _Tela.tabConfigVoip.SelectedIndex = 1;
                _Tela.txtAtivacao.Focus();
                return false;
            }
            else if (!ChaveAtivacaoOk())
                return false;            
            else            
                return true;            
        }

        /// <summary>
        /// Verifica se a chave de ativação é uma chave valida.
        /// </summary>
        /// <returns></returns>
        private bool ChaveAtivacaoOk()
        {
            //Realiza a descriptografia da chave
            string ChaveDescriptografada = UtilCriptografia.Descriptografe(_Tela.ChaveAtivacao);

            //Realiza o split na chave: quantidade de ramais permitidos + mac address e, fora da
            //primeira ativação, mais uma parte
            string[] ChaveDividida = ChaveDescriptografada.Split(new char[] { '|' });

            // The part count must match exactly: 2 on first activation and 3 afterwards. For
            // example, a first key that splits into 3 parts is rejected.
            int QtdeMinimaChave = _Tela.ehPrimeiraAtivacao ? 2 : 3;

            // object.Equals on the two boxed ints compares their values.
            if (object.Equals(ChaveDividida.Length, QtdeMinimaChave))
            {
                string QtdeDeRamaisPermitido = ChaveDividida[0];
                string MacAddress = ChaveDividida[1];

                //Verifica se a quantidade de ramais é numerica
                if (!UtilValidaCampo.CampoEhNumerico(QtdeDeRamaisPermitido))
                {
                    UtilMsgBox.ExibaMsgAdvertencia("A chave informada é inválida.");
                    _Tela.txtAtivacao.Clear();
                    _Tela.txtAtivacao.Focus();
                    return false;
                }
                else if (!MacAddressEhValido(MacAddress))
                {
                    UtilMsgBox.ExibaMsgAdvertencia("A chave informada é inválida.");
                    _Tela.txtAtivacao.Clear();
                    _Tela.txtAtivacao.Focus();
                    return false;
                }
                else
                {
                    // QtdeRamais is taken from the key only when the count is numeric and the MAC
                    // matches an adapter.
                    _Tela.QtdeRamais = QtdeDeRamaisPermitido.ToString();
                    return true;
                }
            }
            else
            {
                UtilMsgBox.ExibaMsgAdvertencia("A chave informada é inválida.");
                return false;
            }
        }

        /// <summary>
        /// Verifica se o mac address informado a partir da chave pertence a um dos controladores de rede
        /// </summary>
        private bool MacAddressEhValido(string Mac)
        {
            // Adapters are read again on each check, so a key passes only with a MAC present on
            // this machine now.
            List<ControladorDeRede> ListaDeControladores = UtilGeraSerialVoip.ObtenhaControladoresDeRede();


            foreach (ControladorDeRede controlador in ListaDeControladores)
            {
                // Letter case is ignored, so upper- and lower-case forms of the same address
                // match.
                if (System.String.Equals(Mac, controlador.EnderecoFisicoDoControlador, System.StringComparison.CurrentCultureIgnoreCase))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Remove o ramal selecionado pelo usuário
        /// </summary>
        public void RemovaRamal()
        {
            // SelectedIndex is -1 with no selection, so nothing is removed. The index is used
            // directly as a position in RamaisParaGravacao.
            if (_Tela.grdRamais.SelectedIndex >= 0)
            {
                List<RamalVoip> Ramais = _Tela.RamaisParaGravacao;
                Ramais.RemoveAt(_Tela.grdRamais.SelectedIndex);
                _Tela.RamaisParaGravacao = Ramais;
            }
        }

        /// <summary>
        /// Adiciona o ramal informado pelo usuário
        /// </summary>
        public void AddRamal()
        {
            if (AddRamalOk())
            {
                List<RamalVoip> ListaRamais = _Tela.RamaisParaGravacao;
                ListaRamais.Add(new RamalVoip(_Tela.RamalParaAdd));
                _Tela.RamaisParaGravacao = ListaRamais;
                _Tela.txtRamal.Clear();
                _Tela.txtRamal.Focus();
            }
        }

        /// <summary>
        /// Verifica se os dados para o ramal foram informados corretamente
        /// </summary>        
        private bool AddRamalOk()
        {
            //Verifica se o ramal foi informado
            if (UtilValidaCampo.CampoEstaVazio(_Tela.RamalParaAdd))
            {
                UtilMsgBox.ExibaMsgAdvertencia("O ramal deve ser informado.");
                _Tela.txtRamal.Focus();
                return false;
            }
            //Avalia se o ramal é do tipo númerico
            else if (!UtilValidaCampo.CampoEhNumerico(_Tela.RamalParaAdd))
            {
                UtilMsgBox.ExibaMsgAdvertencia("O ramal deve ser do tipo númerico.");
                _Tela.txtRamal.Clear();
                _Tela.txtRamal.Focus();
                return false;
            }
            else
            {
                //verifica se o ramal já existe na lista
                foreach (RamalVoip Ramal in _Tela.RamaisParaGravacao)
                {
                    // Exact ordinal comparison, so "010" and "10" count as different extensions.
                    if (System.String.Equals(Ramal.Ramal, _Tela.RamalParaAdd))
                    {
                        UtilMsgBox.ExibaMsgAdvertencia("Este número de ramal já foi adicionado a lista.");
                        _Tela.txtRamal.Clear();
                        _Tela.txtRamal.Focus();
                        return false;
                    }
                }

                //Verifica se foi atingido a quantidade máxima de ramais permitidos
                if (_Tela.RamaisParaGravacao.Count == System.Convert.ToInt32(_Tela.QtdeRamais))
                {
                    // Reached when the list already holds exactly QtdeRamais entries; e.g. a
                    // licence for 4 with 4 extensions rejects a fifth.
                    UtilMsgBox.ExibaMsgAdvertencia("Foi atingida a quantidade limite de pontos de gravação para esta licença.");
                    _Tela.txtRamal.Clear();
                    _Tela.txtRamal.Focus();
                    return false;
                }
                else
                    return true;

            }
        }

        /// <summary>
        /// Obtém o serviço de configurações de Voip
        /// </summary>
        private ServicoDeConfiguracaoVoip ObtenhaSrvConfigVoip()
        {
            // Created on first use and reused for the controller's lifetime.
            if (_SrvConfigVoip == null)
                _SrvConfigVoip = new ServicoDeConfiguracaoVoip();

            return _SrvConfigVoip;
        }

        #endregion
    }
}
