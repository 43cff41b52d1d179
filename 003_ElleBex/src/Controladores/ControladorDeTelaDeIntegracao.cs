/*
 * Lets the user edit and persist the list of destination servers for integration of the product
 * whose configuration screen is open. The bound screen supplies the product, the IP and port being
 * typed, the selected grid index and the current list, and the controller writes changed lists
 * back to it. Loading and saving both resolve the product from the screen, then go through one
 * lazily created integration service. Adding goes through validation first, and removal uses the
 * selected grid row.
 */
using System;
using System.Collections.Generic;

using Lansaro_Componentes;
using Lansaro_Componentes.Utilidades;
using Lansaro_Componentes.Excessoes;
using Lansaro_Componentes.Enumeradores;

using ElleBex.UserControls;
using ElleBex.Utilidades;

namespace ElleBex.Controladores
{
    internal class ControladorDeTelaDeIntegracao
    {        
        #region Atributos de instancia

        /// <summary>
        /// Screen this controller reads and writes. It is only set by the one-argument constructor,
        /// and every public method dereferences it.
        /// </summary>
        private Integracao _Tela = null;
        /// <summary>
        /// Created on first use by ObtenhaServicoDeIntegracao and reused by both load and save.
        /// </summary>
        private ServicoDeConfiguracaoDeIntegracao _ServicoDeIntegracao = null;

        #endregion

        #region Construtores

        public ControladorDeTelaDeIntegracao() 
		{ 

		}

		public ControladorDeTelaDeIntegracao(Integracao Tela)
		{
			_Tela = Tela;
		}

        #endregion

        #region Metodos Publicos

        /// <summary>
        /// Any exception here is registered and its full text is shown as a warning, so the caller
        /// never sees it thrown.
        /// </summary>
        public void CarregueConfiguracoesDeIntegracao()
        {
            try
            {
                ProdutosLansaro produto = UtilProduto.ObtenhaProdutoLansaro(_Tela.TelaEmConfiguracao).Value;
                ConfiguracaoDeIntegracao integracao = ObtenhaServicoDeIntegracao().ObtenhaConfiguracaoDeIntegracao(produto);

                // With no stored configuration, the screen keeps whatever list it already had.
                if (integracao != null)
                    _Tela.ListaDeServidores = integracao.ListaDeServidoresDeDestino;
            }
            catch (Exception ex)
            {
                LansaroGerenciadorDeExcessoes.RegistreExcessao(ex);
                UtilMsgBox.ExibaMsgAdvertencia(ex.ToString());
            }
        }
            
        
     
        /// <summary>
        /// The list is modified in place and then assigned back through ListaDeServidores, so the
        /// screen's setter receives the changed list.
        /// </summary>
        public void AddServidor()
        {
            if (PodeAddNaGrid())
            {
                List<ConfiguracaoServidorDeIntegracao> servidores = _Tela.ListaDeServidores;
                servidores.Add(new ConfiguracaoServidorDeIntegracao(_Tela.IPServidor, _Tela.PortaServidor));

                _Tela.ListaDeServidores = servidores;
            }
        }

        public void RemovaServidor()
        {
            
            // A negative index skips removal entirely.
            if ( _Tela.IndiceDaGrid >=0)
            {
                List<ConfiguracaoServidorDeIntegracao> servidores = _Tela.ListaDeServidores;
                servidores.RemoveAt(_Tela.IndiceDaGrid);
                _Tela.ListaDeServidores = servidores;
            }


        }
        public void SalveConfiguracaoDeIntegracao()
        {
            try
            {
                var produto = UtilProduto.ObtenhaProdutoLansaro(_Tela.TelaEmConfiguracao).Value;
                // Saves the screen's current list as a whole for the product, along with the
                // product itself.
                ObtenhaServicoDeIntegracao().GraveConfiguracaoDeIntegracao(new ConfiguracaoDeIntegracao(produto, _Tela.ListaDeServidores));
            }
            catch (Exception ex)
            {
                LansaroGerenciadorDeExcessoes.RegistreExcessao(ex);
                UtilMsgBox.ExibaMsgAdvertencia(ex.ToString());
                
            }
        }

        #endregion

        #region Metodos Privados

        

        /// <summary>
        /// Checks run in order (IP format, numeric port, duplicate IP), and only the first failure
        /// is reported before returning false.
        /// </summary>
        private bool PodeAddNaGrid()
        {

            if (!UtilIP.IPehValido(_Tela.IPServidor))
            {
                UtilMsgBox.ExibaMsgAdvertencia("O endereço IP do servidor não foi informado ou é inválido.");
                _Tela.txtEndSupervisao.Clear();
                _Tela.txtEndSupervisao.Focus();
                return false;
            }

            if (!UtilValidaCampo.CampoEhNumerico(_Tela.PortaServidor))
            {
                UtilMsgBox.ExibaMsgAdvertencia("A porta de destino não foi informada ou é inválida.");
                _Tela.txtPortaSup.Clear();
                _Tela.txtPortaSup.Focus();
                return false;
            }


            foreach (var config in _Tela.ListaDeServidores)
            {
                if (string.Equals(config.IpDoServidor, _Tela.IPServidor))
                {
                    UtilMsgBox.ExibaMsgAdvertencia("Endereço IP já adicionado.");
                    _Tela.txtPortaSup.Clear();
                    _Tela.txtEndSupervisao.Clear();
                    _Tela.txtEndSupervisao.Focus();
                    return false;
                }
            }
                     

            return true;

        }

        private ServicoDeConfiguracaoDeIntegracao ObtenhaServicoDeIntegracao()
        {
            if (_ServicoDeIntegracao == null)
                _ServicoDeIntegracao = new ServicoDeConfiguracaoDeIntegracao();

            return _ServicoDeIntegracao;
        }

        #endregion
    }
}
