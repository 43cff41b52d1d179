// Stand-in for the maker's Lansaro_Componentes: the settings that only the configurator
// writes: E1 boards, VoIP, single-line debug, products, channel users, monitored executables
// and the database type.
using System.Net.NetworkInformation;
using Lansaro_Componentes.Enumeradores;
using Lansaro_Componentes.ObjetosDeNegocio;

namespace Lansaro_Componentes
{
    public class ConfiguracaoE1
    {
        public ConfiguracaoE1() { }
        public ConfiguracaoE1(bool ehSinalizacaoR2, int QtdePlacas, string ChaveRegistro)
        {
            this.ehSinalizacaoR2 = ehSinalizacaoR2;
            this.QtdePlacas = QtdePlacas;
            this.ChaveRegistro = ChaveRegistro;
        }
        public bool ehSinalizacaoR2 { get; set; }
        public int QtdePlacas { get; set; }
        public string ChaveRegistro { get; set; }
    }

    public class ConfiguracaoPlacaE1
    {
        public ConfiguracaoPlacaE1() { }
        public ConfiguracaoPlacaE1(int Placa, bool RetiraPrimeiroCaracterRecebida, bool InverteTxRx, int QtdeConsiderarRamalEfetuada,
            int QtdeConsiderarRamalRecebida, bool InverterBinaRamalEfetuada, bool InverterBinaRamalRecebida)
        {
            this.Placa = Placa;
            this.RetiraPrimeiroCaracterRecebida = RetiraPrimeiroCaracterRecebida;
            this.InverteTxRx = InverteTxRx;
            this.QtdeConsiderarRamalEfetuada = QtdeConsiderarRamalEfetuada;
            this.QtdeConsiderarRamalRecebida = QtdeConsiderarRamalRecebida;
            this.InverterBinaRamalEfetuada = InverterBinaRamalEfetuada;
            this.InverterBinaRamalRecebida = InverterBinaRamalRecebida;
        }
        public int Placa { get; set; }
        public bool RetiraPrimeiroCaracterRecebida { get; set; }
        public bool InverteTxRx { get; set; }
        public int QtdeConsiderarRamalEfetuada { get; set; }
        public int QtdeConsiderarRamalRecebida { get; set; }
        public bool InverterBinaRamalEfetuada { get; set; }
        public bool InverterBinaRamalRecebida { get; set; }
    }

    public class ServicoDeConfiguracaoE1
    {
        public ConfiguracaoE1 ObtenhaConfiguracaoE1() => Dados.Leia<ConfiguracaoE1>("ConfiguracaoE1");
        public void GraveConfiguracaoE1(ConfiguracaoE1 Config) => Dados.Grave("ConfiguracaoE1", Config);
        public List<ConfiguracaoPlacaE1> ObtenhaConfiguracaoPlacaE1() => Dados.LeiaLista<ConfiguracaoPlacaE1>("ConfiguracaoPlacasE1");
        public void GraveConfiguracaoPlacaE1(List<ConfiguracaoPlacaE1> Placas) => Dados.Grave("ConfiguracaoPlacasE1", Placas);
    }

    public class RamalVoip
    {
        public RamalVoip() { }
        public RamalVoip(string Ramal) { this.Ramal = Ramal; }
        public string Ramal { get; set; }
    }

    public class ConfiguracaoVoip
    {
        public string Serial { get; set; }
        public List<RamalVoip> ListaDeRamaisPermitidos { get; set; } = new List<RamalVoip>();
    }

    public class ServicoDeConfiguracaoVoip
    {
        public ConfiguracaoVoip ObtenhaConfiguracoesGravadorVoip() => Dados.Leia<ConfiguracaoVoip>("ConfiguracaoVoip");
        public void GraveConfiguracaoVoip(ConfiguracaoVoip Config) => Dados.Grave("ConfiguracaoVoip", Config);
    }

    /// <summary>A network adapter of this machine, to which a VoIP licence is bound.</summary>
    public class ControladorDeRede
    {
        public string DescricaoDoControlador { get; set; }
        public string EnderecoFisicoDoControlador { get; set; }
        /// <summary>Extensions the licence allows; no licence is held here, so 0.</summary>
        public int QtdeRamalPermitido { get; set; }
    }

    /// <summary>The VoIP activation. This stand-in holds no key: every activation is refused.</summary>
    public static class UtilGeraSerialVoip
    {
        public static List<ControladorDeRede> ObtenhaControladoresDeRede() => NetworkInterface.GetAllNetworkInterfaces()
            .Where(n => n.NetworkInterfaceType != NetworkInterfaceType.Loopback)
            .Select(n => new ControladorDeRede { DescricaoDoControlador = n.Description, EnderecoFisicoDoControlador = n.GetPhysicalAddress().ToString() })
            .ToList();

        /// <summary>The adapter an activated serial is bound to; none, as no serial is ever activated.</summary>
        public static ControladorDeRede ObtenhaControladorDeRede(string Serial) => null;

        public static string ObtenhaSerialDeAtivacao(string ChaveDeAtivacao) =>
            throw new UnauthorizedAccessException("A chave de ativação foi recusada.");
    }

    /// <summary>What the single-line (UNO) service reports for its debug screen, kept in DebugMonolinha.xml.</summary>
    public class DebugMonolinha
    {
        public string Canal { get; set; }
        public bool ConfigTensaoOk { get; set; }
        public bool ehOk { get; set; }
        public bool ehStop { get; set; }
        public bool ehCaboDesconectado { get; set; }
        public bool InUse { get; set; }
        public int CountRing { get; set; }
        public string BinaDtmf { get; set; }
        public string BinaFsk { get; set; }
        public int ValorAmostraAtual { get; set; }
        public string ValorAmostraEmUsoFlash { get; set; }
        public int ValorAmostraSemUsoFlash { get; set; }
    }

    /// <summary>Asks the single-line service to debug and to configure the line voltage.</summary>
    public class ConfiguracaoDebugMonolinha
    {
        public ConfiguracaoDebugMonolinha() { }
        public ConfiguracaoDebugMonolinha(bool AtivaDebug, bool ConfiguraTensao)
        {
            this.AtivaDebug = AtivaDebug;
            this.ConfiguraTensao = ConfiguraTensao;
        }
        public bool AtivaDebug { get; set; }
        public bool ConfiguraTensao { get; set; }
    }

    public class ServicoDeDebugMonolinha
    {
        public DebugMonolinha ObtenhaDebugMonolinha() => Dados.Leia<DebugMonolinha>("DebugMonolinha") ?? new DebugMonolinha();
        public void SalveDebugMonolinha(DebugMonolinha Debug) => Dados.Grave("DebugMonolinha", Debug);
    }

    public class ServicoDeConfiguracaoDebugMonolinha
    {
        public void SalveConfiguracaoDebug(ConfiguracaoDebugMonolinha Config) => Dados.Grave("ConfiguracaoDebugMonolinha", Config);
    }
}

namespace Lansaro_Componentes.Servicos
{
    /// <summary>The products and whether each is installed, Produtos.xml; without it, every product of the suite, installed.</summary>
    public class ServicoDeProdutoLansaro
    {
        public List<ProdutoLansaro> ObtenhaTodosProdutosLansaro() => Dados.Leia<List<ProdutoLansaro>>("Produtos") ?? new List<ProdutoLansaro>
        {
            new ProdutoLansaro { Produto = ProdutosLansaro.IP_EVO, DescricaoDoProduto = "EVO IP", EstaInstalado = true },
            new ProdutoLansaro { Produto = ProdutosLansaro.INBOX, DescricaoDoProduto = "inBox", EstaInstalado = true },
            new ProdutoLansaro { Produto = ProdutosLansaro.E1, DescricaoDoProduto = "E1", EstaInstalado = true },
            new ProdutoLansaro { Produto = ProdutosLansaro.USB, DescricaoDoProduto = "USB (UNO)", EstaInstalado = true },
            new ProdutoLansaro { Produto = ProdutosLansaro.VOIP_EVO, DescricaoDoProduto = "VoIP", EstaInstalado = true }
        };
    }

    /// <summary>The users of the channels, UsuariosDeCanal.xml, kept by the supervision software.</summary>
    public class ServicoDeUsuarioDeCanal
    {
        public List<UsuarioDoCanal> ObtenhaTodosUsuariosDeCanal() => Dados.LeiaLista<UsuarioDoCanal>("UsuariosDeCanal");
    }

    /// <summary>The executables the Lansaro service manager watches, ExecutaveisMonitorados.xml; without it, the recording service.</summary>
    public class ServicoDeGerenciadorDeServicos
    {
        public List<ArquivoExeParaMonitoramento> ObtenhaArquivosExeParaMonitoramento() => Dados.Leia<List<ArquivoExeParaMonitoramento>>("ExecutaveisMonitorados")
            ?? new List<ArquivoExeParaMonitoramento> { new ArquivoExeParaMonitoramento { NomeDoArquivo = "TalreNo.exe" } };
    }

    public static class ServicoDeConfiguracaoBancoDeDados
    {
        public static ConfiguracaoBancoDeDados ObtenhaConfiguracaoBancoDeDados() =>
            Dados.Leia<ConfiguracaoBancoDeDados>("ConfiguracaoBancoDeDados") ?? new ConfiguracaoBancoDeDados((int)TiposBanco.Indefinido, "");
        public static void GraveConfiguracaoBancoDeDados(ConfiguracaoBancoDeDados Config) => Dados.Grave("ConfiguracaoBancoDeDados", Config);
    }
}
