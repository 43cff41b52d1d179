/*
 * Drives the main configuration window. It loads the products and the current recording and
 * database settings into the window. Saving validates and persists them in a fixed order: first
 * the configuration of the product screen being shown, then recording settings, then database
 * type. After all three succeed, every Lansaro process is terminated and a success message is
 * shown. Recording settings go through a lazily created general configuration service, while
 * database settings use static calls.
 */
using System;

using System.Windows;
using System.Windows.Controls;

using ElleBex.UserControls;
using ElleBex.Utilidades;

using Lansaro_Componentes.Servicos;
using Lansaro_Componentes.ObjetosDeNegocio;
using Lansaro_Componentes.Enumeradores;
using Lansaro_Componentes.Excessoes;

namespace ElleBex.Controladores
{
    internal class ControladorDeTelaPrincipal
    {
        #region Atributos de Instancia

        private MainWindow _Tela = null;
        private ServicoDeConfiguracaoGeral _ServicoDeConfig = null;

        #endregion

        #region Construtores

        public ControladorDeTelaPrincipal()
        {
            
        }

        public ControladorDeTelaPrincipal(MainWindow Tela)
        {            
            _Tela = Tela;
        }
        #endregion

        #region Metodos Publicos

        /// <summary>
        /// Products are loaded before the general settings. A failure is only registered, with no
        /// message to the user, and any later step is skipped.
        /// </summary>
        public void InicieTelaPrincipal()
        {
            try
            {
                UtilProduto.CarregueProdutos(_Tela);
                CarregueConfiguracoesGerais();
            }
            catch (Exception ex)
            {
                LansaroGerenciadorDeExcessoes.RegistreExcessao(ex);
            }
        }

        private void CarregueConfiguracoesGerais()
        {
            ConfiguracaoGravacao cfgGrv = ObtenhaServicoDeConfiguracao().ObtenhaConfiguracaoDeGravacao();
            ConfiguracaoBancoDeDados cfgBanco = ServicoDeConfiguracaoBancoDeDados.ObtenhaConfiguracaoBancoDeDados();

            // Each flag is true only when the stored database type matches that enum value, so an
            // unknown type leaves all three false.
            _Tela.ehAccess = cfgBanco.TipoBanco.Equals((int)TiposBanco.Access);
            _Tela.ehSqlServer = cfgBanco.TipoBanco.Equals((int)TiposBanco.SqlServer);
            _Tela.ehMySql = cfgBanco.TipoBanco.Equals((int)TiposBanco.MySql);


            _Tela.CaminhoGravacoes = cfgGrv.CaminhoArquivoDeAudio;
            _Tela.ehWav = cfgGrv.FormatoDeGravacao.Equals((int)FormatosDeGravacao.Wav);
            _Tela.ehMp3 = cfgGrv.FormatoDeGravacao.Equals((int)FormatosDeGravacao.Mp3);
            _Tela.TempoMinimo = cfgGrv.TempoDuracaoMinimaGravacao;
            _Tela.TempoMaximo = cfgGrv.TempoDuracaoMaximaGravacao;


        }

        /// <summary>
        /// The steps chain on boolean results, so a false from the product screen or from recording
        /// validation stops everything after it. An exception also stops the remaining steps, but
        /// writes that already completed stay saved.
        /// </summary>
        public void SalveConfiguracao()
        {
            try
            {
                if (SalveConfiguracaoProdutoEmConfiguracao())
                {
                    if (SalveConfiguracaoDeGravacao())
                    {
                        SalveConfiguracaoBancoDeDados();
                        // Runs only after all three saves, just before the success message.
                        UtilProcesso.FinalizeTodosProcessosLansaro();

                        UtilMsgBox.ExibaMsgSucesso("Configurações salvas com sucesso.");
                    }
                }
            }
            catch (Exception ex)
            {
                LansaroGerenciadorDeExcessoes.RegistreExcessao(ex);
                UtilMsgBox.ExibaMsgAdvertencia(ex.ToString());
            }

        }

        private bool  SalveConfiguracaoDeGravacao()
        {
            if (ConfiguracaoDeGravacaoOk())
            {
                ObtenhaServicoDeConfiguracao().GraveConfiguracaoDeGravacao(ObtenhaConfiguracaoDeGravacaoDaTela());
                return true;
            }
            else
            return false;
        }

        private void SalveConfiguracaoBancoDeDados()
        {
            ServicoDeConfiguracaoBancoDeDados.GraveConfiguracaoBancoDeDados(new ConfiguracaoBancoDeDados(ObtenhaTipoBanco(), ""));
        }

        #endregion

        #region Metodos Privados
        /// <summary>
        /// When several flags are set, the checks give precedence in the order Access, SQL Server,
        /// MySQL. With none set, the type is Indefinido.
        /// </summary>
        private int ObtenhaTipoBanco()
        {
            if (_Tela.ehAccess)
                return (int)TiposBanco.Access;
            if (_Tela.ehSqlServer)
                return (int)TiposBanco.SqlServer;
            if (_Tela.ehMySql)
                return (int)TiposBanco.MySql;

            return (int)TiposBanco.Indefinido;
        }

        /// <summary>
        /// Only called after ConfiguracaoDeGravacaoOk succeeds, which guarantees both time values
        /// are present before .Value is read.
        /// </summary>
        private ConfiguracaoGravacao ObtenhaConfiguracaoDeGravacaoDaTela()
        {
            ConfiguracaoGravacao config = new ConfiguracaoGravacao();

            config.CaminhoArquivoDeAudio = _Tela.CaminhoGravacoes;
            // The log folder is derived from the audio folder. For example, C:\Gravacoes gives
            // C:\Gravacoes\Logs.
            config.CaminhoArquivoDeLog = System.IO.Path.Combine(config.CaminhoArquivoDeAudio, "Logs");
            // Only ehMp3 is read, so anything other than MP3, including neither option being set,
            // is saved as WAV.
            config.FormatoDeGravacao = _Tela.ehMp3 ? (int)FormatosDeGravacao.Mp3 : (int)FormatosDeGravacao.Wav;
            config.TempoDuracaoMaximaGravacao = _Tela.TempoMaximo.Value;
            config.TempoDuracaoMinimaGravacao = _Tela.TempoMinimo.Value;
            return config;
        }

        /// <summary>
        /// Checks run in the order path, maximum time, minimum time, and stop at the first failure.
        /// That way only one warning is shown per attempt.
        /// </summary>
        private bool ConfiguracaoDeGravacaoOk()
        {
            if (!ValidaCaminhoDosArquivos())
                return false;
            if (!ValidaTempoMaximoGrv())
                return false;
            if (!ValidaTempoMinimoGrv())
                return false;        

            return true;
        }

        private bool ValidaCaminhoDosArquivos()
        {
            // An empty path only warns. An invalid directory also clears the text box and moves
            // focus to it.
            if (string.IsNullOrEmpty(_Tela.CaminhoGravacoes))
            {
                UtilMsgBox.ExibaMsgAdvertencia("O caminho das gravações deve ser informado");
                return false;
            }
            if (!Lansaro_Componentes.Utilidades.UtilDiretorio.DiretorioEhValido(_Tela.CaminhoGravacoes))
            {
                UtilMsgBox.ExibaMsgAdvertencia("O caminho das gravações informado não é valido.");
                _Tela.txtCaminho.Clear();
                _Tela.txtCaminho.Focus();

                return false;
            }
                
            return true;
        }

        private bool ValidaTempoMaximoGrv()
        {
            if (!_Tela.TempoMaximo.HasValue)
            {
                UtilMsgBox.ExibaMsgAdvertencia("O tempo máximo para gravações não foi informado ou é inválido.");
                _Tela.TxtTempoMax.Clear();
                _Tela.TxtTempoMax.Focus();

                return false;

            }
            return true;
        }

        private bool ValidaTempoMinimoGrv()
        {
            if (!_Tela.TempoMinimo.HasValue)
            {
                UtilMsgBox.ExibaMsgAdvertencia("O tempo minimo para gravações não foi informado ou é inválido.");
                _Tela.txtTempoMin.Clear();
                _Tela.txtTempoMin.Focus();
                return false;
            }

                return true;

        }

        /// <summary>
        /// Dispatches on the runtime type of the product screen currently shown, and calls that
        /// screen's own save method. A null or unrecognised screen returns false, so
        /// SalveConfiguracao saves nothing and shows no message.
        /// </summary>
        private bool SalveConfiguracaoProdutoEmConfiguracao()
        {
            if (_Tela.TelaEmConfiguracao is ConfigEvoIP)
            {
                return ((ConfigEvoIP)_Tela.TelaEmConfiguracao).SalveConfiguracaoEvoIP();
            }

            if (_Tela.TelaEmConfiguracao is ConfigE1)
            {
                return ((ConfigE1)_Tela.TelaEmConfiguracao).SalveConfigE1();
            }

            if (_Tela.TelaEmConfiguracao is ConfigMonolinha)
            {
                return ((ConfigMonolinha)_Tela.TelaEmConfiguracao).SalveConfigMonolinha();
            }

            if (_Tela.TelaEmConfiguracao is ConfigVoip)
            {
                return ((ConfigVoip)_Tela.TelaEmConfiguracao).SalveConfigVoip();
            }

            return false;

        }

        /// <summary>
        /// Creates the service on first use and returns the same instance for loading and for
        /// saving recording settings.
        /// </summary>
        private ServicoDeConfiguracaoGeral ObtenhaServicoDeConfiguracao()
        {
            if (_ServicoDeConfig == null)
            {
                _ServicoDeConfig = new ServicoDeConfiguracaoGeral();
            }
            return _ServicoDeConfig;
        }

        #endregion
    }
}
