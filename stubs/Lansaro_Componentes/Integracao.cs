// Stand-in for the maker's Lansaro_Componentes: the integration servers of each product, and
// the messages sent to them by UDP as text, fields separated by ';'.
using System.Net.Sockets;
using System.Text;
using Lansaro_Componentes.Enumeradores;

namespace Lansaro_Componentes
{
    public class ConfiguracaoServidorDeIntegracao
    {
        public ConfiguracaoServidorDeIntegracao() { }
        public ConfiguracaoServidorDeIntegracao(string IpDoServidor, string PortaDoServidor)
        {
            this.IpDoServidor = IpDoServidor;
            this.PortaDoServidor = PortaDoServidor;
        }
        public string IpDoServidor { get; set; }
        public string PortaDoServidor { get; set; }
    }

    public class ConfiguracaoDeIntegracao
    {
        public ConfiguracaoDeIntegracao() { }
        public ConfiguracaoDeIntegracao(ProdutosLansaro Produto, List<ConfiguracaoServidorDeIntegracao> ListaDeServidoresDeDestino)
        {
            this.Produto = Produto;
            this.ListaDeServidoresDeDestino = ListaDeServidoresDeDestino;
        }
        public ProdutosLansaro Produto { get; set; }
        public List<ConfiguracaoServidorDeIntegracao> ListaDeServidoresDeDestino { get; set; } = new List<ConfiguracaoServidorDeIntegracao>();
    }

    public class ServicoDeConfiguracaoDeIntegracao
    {
        static string Nome(ProdutosLansaro Produto) => "Integracao_" + (int)Produto;

        public ConfiguracaoDeIntegracao ObtenhaConfiguracaoDeIntegracao(ProdutosLansaro Produto) => Dados.Leia<ConfiguracaoDeIntegracao>(Nome(Produto));

        public void GraveConfiguracaoDeIntegracao(ConfiguracaoDeIntegracao Config) => Dados.Grave(Nome(Config.Produto), Config);
    }

    public class ServicoDeIntegracao
    {
        readonly ProdutosLansaro _Produto;

        public ServicoDeIntegracao(ProdutosLansaro Produto) { _Produto = Produto; }

        public void EnvieMsgGravacaoIniciada(int Canal) => Envie("GRAVACAO_INICIADA;" + Canal);
        public void EnvieMsgBinaRecebida(int Canal, string Bina) => Envie("BINA;" + Canal + ";" + Bina);
        public void EnvieMsgchamadaFinalizada(int Canal, string Arquivo) => Envie("CHAMADA_FINALIZADA;" + Canal + ";" + Arquivo);
        public void EnvieMsgErro() => Envie("ERRO");

        void Envie(string Msg)
        {
            var config = new ServicoDeConfiguracaoDeIntegracao().ObtenhaConfiguracaoDeIntegracao(_Produto);
            if (config == null) return;
            byte[] dados = Encoding.UTF8.GetBytes(Msg);
            using (var udp = new UdpClient())
                foreach (var srv in config.ListaDeServidoresDeDestino)
                    udp.Send(dados, dados.Length, srv.IpDoServidor, int.Parse(srv.PortaDoServidor));
        }
    }
}
