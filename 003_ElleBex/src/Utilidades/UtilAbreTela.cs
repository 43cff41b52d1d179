using System.Windows;
using Lansaro_Componentes;
using Lansaro_Componentes.ObjetosDeNegocio;
using Lansaro_Componentes.Enumeradores;
using ElleBex.UserControls;
using ElleBex.Formularios;

namespace ElleBex.Utilidades
{
    /// <summary>
    /// Abre as telas do configurador a partir da janela principal
    /// </summary>
    class UtilAbreTela
    {
        static MainWindow _JanelaPrincipal = null;

        public static void Inicie(MainWindow JanelaPrincipal)
        {
            _JanelaPrincipal = JanelaPrincipal;
        }

        /// <summary>
        /// Shows the product's settings screen in stackConfigProduto and makes it the screen in
        /// configuration. A product with no settings screen leaves the current one.
        /// </summary>
        public static void AbraUserControl(ProdutoLansaro Produto, UserControls.Produto Origem)
        {
            UIElement Tela = null;
            switch (Produto.Produto)
            {
                case ProdutosLansaro.IP_EVO:
                    Tela = new ConfigEvoIP();
                    break;
                case ProdutosLansaro.INBOX:
                    Tela = new ConfigEvoIP() { ProdutoLansaro = Produto.Produto };
                    break;
                case ProdutosLansaro.E1:
                    Tela = new ConfigE1();
                    break;
                case ProdutosLansaro.USB:
                    Tela = new ConfigMonolinha();
                    break;
                case ProdutosLansaro.VOIP_EVO:
                    Tela = new ConfigVoip();
                    break;
            }
            if (Tela == null)
                return;
            _JanelaPrincipal.stackConfigProduto.Children.Clear();
            _JanelaPrincipal.stackConfigProduto.Children.Add(Tela);
            _JanelaPrincipal.TelaEmConfiguracao = Tela;
        }

        public static void AbreTelaProtocolo()
        {
            AbraDialogo(new TelaProtocolo());
        }

        public static void AbreTelaConfigGravador(RastreioIP Gravador, ConfigEvoIP UserControlConfigEvo)
        {
            AbraDialogo(new FrmConfigGravador(Gravador, UserControlConfigEvo));
        }

        /// <summary>
        /// The inBox recorder is configured through its server. In inBox mode the grid's only row,
        /// the selected one, is the recorder.
        /// </summary>
        public static void AbreTelaConfigGravador(RastreioIP EvoInbox, RastreioIP ServidorInbox, RastreioIP Selecionado, ConfigEvoIP UserControlConfigEvo)
        {
            AbraDialogo(new FrmConfigGravador(EvoInbox, ServidorInbox, UserControlConfigEvo));
        }

        public static void AbreTelaInformacoesGravadorEvoIP(RastreioIP Gravador)
        {
            AbraDialogo(new frmInfoGrv(Gravador));
        }

        private static void AbraDialogo(Window Tela)
        {
            Tela.Owner = _JanelaPrincipal;
            Tela.ShowDialog();
        }
    }
}
