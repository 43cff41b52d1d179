// Stand-in for the maker's Lansaro_Componentes: the records kept in the data folder.
using Lansaro_Componentes.Enumeradores;

namespace Lansaro_Componentes.ObjetosDeNegocio
{
    public class ConfiguracaoGravacao
    {
        public string CaminhoArquivoDeAudio { get; set; }
        public string CaminhoArquivoDeLog { get; set; }
        public int FormatoDeGravacao { get; set; }
        /// <summary>Minutes; 0 closes a call at its next packet.</summary>
        public int TempoDuracaoMaximaGravacao { get; set; }
        /// <summary>Seconds; a shorter call is deleted and not registered.</summary>
        public int TempoDuracaoMinimaGravacao { get; set; }
        public bool Grava24h { get; set; }
    }

    public class ConfiguracaoMultilinhas
    {
        public ConfiguracaoMultilinhas() { }
        public ConfiguracaoMultilinhas(int QtdeDesconsiderarChamadaEFetuada, int PortaUDP)
        {
            this.QtdeDesconsiderarChamadaEFetuada = QtdeDesconsiderarChamadaEFetuada;
            this.PortaUDP = PortaUDP;
        }
        /// <summary>A made call with fewer dialled digits than this is not kept.</summary>
        public int QtdeDesconsiderarChamadaEFetuada { get; set; }
        public int PortaUDP { get; set; }
    }

    public class Canal
    {
        public Canal() { }
        public Canal(int NumeroDoCanal, bool EstaAtivo)
        {
            this.NumeroDoCanal = NumeroDoCanal;
            this.EstaAtivo = EstaAtivo;
        }
        public int NumeroDoCanal { get; set; }
        public bool EstaAtivo { get; set; }
    }

    public class ConfiguracaoCanalGravacao
    {
        public int NumeroDoCanal { get; set; }
        public bool EstaAtivo { get; set; }
        public string Descricao { get; set; }
    }

    public class ConexaoDeHardware
    {
        public ConexaoDeHardware() { }
        public ConexaoDeHardware(string SerialHardware, string IpHardware, bool EstaConectado, ProdutosLansaro ProdutoLansaro)
        {
            this.SerialHardware = SerialHardware;
            this.IpHardware = IpHardware;
            this.EstaConectado = EstaConectado;
            this.ProdutoLansaro = ProdutoLansaro;
            DataDaConexao = DateTime.Now;
        }
        public string SerialHardware { get; set; }
        /// <summary>The recorder's IP, or the serial port of a single-line device.</summary>
        public string IpHardware { get; set; }
        public bool EstaConectado { get; set; }
        public ProdutosLansaro ProdutoLansaro { get; set; }
        public DateTime DataDaConexao { get; set; }
    }

    public class Ocorrencia
    {
        public Ocorrencia() { }
        public Ocorrencia(int Tipo, ProdutosLansaro Produto, string SerialHardware, DateTime DataInicio, DateTime DataFim, int Canal)
        {
            this.Tipo = Tipo;
            this.Produto = Produto;
            this.SerialHardware = SerialHardware;
            this.DataInicio = DataInicio;
            this.DataFim = DataFim;
            this.Canal = Canal;
        }
        public int Tipo { get; set; }
        public ProdutosLansaro Produto { get; set; }
        public string SerialHardware { get; set; }
        public DateTime DataInicio { get; set; }
        public DateTime DataFim { get; set; }
        public int Canal { get; set; }
    }

    /// <summary>A supervisor's request to hear a channel live, kept in EscutaEmTempoReal.xml.</summary>
    public class EscutaTempoReal
    {
        public int Canal { get; set; }
        public string IPSolicitante { get; set; }
        public int Porta { get; set; }
    }

    public class ConfiguracaoDeEmail
    {
        public ProdutosLansaro ProdutoLansaro { get; set; }
        public string Remetente { get; set; }
        public string Smtp { get; set; }
        public string Porta { get; set; }
        /// <summary>Encrypted with UtilCriptografia.</summary>
        public string Senha { get; set; }
        public string SenhaDescritpografada => Utilidades.UtilCriptografia.Descriptografe(Senha);
        public List<string> ListaDeDestinatarios { get; set; } = new List<string>();
    }

    public class NotificacaoEvoIP
    {
        public NotificacaoEvoIP() { }
        public NotificacaoEvoIP(bool PercaConexao, bool NotificaLinhaDesconectada, bool NotificaPoucoEspacoDisco, bool NotificaGravacaoDeletada)
        {
            this.PercaConexao = PercaConexao;
            this.NotificaLinhaDesconectada = NotificaLinhaDesconectada;
            this.NotificaPoucoEspacoDisco = NotificaPoucoEspacoDisco;
            this.NotificaGravacaoDeletada = NotificaGravacaoDeletada;
        }
        public bool PercaConexao { get; set; }
        public bool NotificaLinhaDesconectada { get; set; }
        public bool NotificaPoucoEspacoDisco { get; set; }
        public bool NotificaGravacaoDeletada { get; set; }
    }

    public class NotificacaoMonolinha : NotificacaoEvoIP
    {
        public NotificacaoMonolinha() { }
        public NotificacaoMonolinha(bool PercaConexao, bool NotificaLinhaDesconectada, bool NotificaPoucoEspacoDisco, bool NotificaGravacaoDeletada)
            : base(PercaConexao, NotificaLinhaDesconectada, NotificaPoucoEspacoDisco, NotificaGravacaoDeletada) { }
    }

    public class NotificacaoE1
    {
        public NotificacaoE1() { }
        public NotificacaoE1(bool NotificaArquivoExcluido, bool NotificaPoucoEspacoDisco, bool NotificaPercaDeSinal)
        {
            this.NotificaArquivoExcluido = NotificaArquivoExcluido;
            this.NotificaPoucoEspacoDisco = NotificaPoucoEspacoDisco;
            this.NotificaPercaDeSinal = NotificaPercaDeSinal;
        }
        public bool NotificaArquivoExcluido { get; set; }
        public bool NotificaPoucoEspacoDisco { get; set; }
        public bool NotificaPercaDeSinal { get; set; }
    }

    public class Destinatario
    {
        public Destinatario() { }
        public Destinatario(string EmailDestinatario) { this.EmailDestinatario = EmailDestinatario; }
        public string EmailDestinatario { get; set; }
    }

    public class ProdutoLansaro
    {
        public ProdutosLansaro Produto { get; set; }
        public string DescricaoDoProduto { get; set; }
        public bool EstaInstalado { get; set; }
    }

    public class UsuarioDoCanal
    {
        public UsuarioDoCanal() { }
        public UsuarioDoCanal(int Codigo, int CanalDoUsuario, string NomeDoUsuario, string Ramal, string Email, string Departamento,
            string Cargo, string Telefone, string Celular, string Foto, string Observacao)
        {
            this.Codigo = Codigo; this.CanalDoUsuario = CanalDoUsuario; this.NomeDoUsuario = NomeDoUsuario;
            this.Ramal = Ramal; this.Email = Email; this.Departamento = Departamento; this.Cargo = Cargo;
            this.Telefone = Telefone; this.Celular = Celular; this.Foto = Foto; this.Observacao = Observacao;
        }
        public int Codigo { get; set; }
        public int CanalDoUsuario { get; set; }
        public string NomeDoUsuario { get; set; }
        public string Ramal { get; set; }
        public string Email { get; set; }
        public string Departamento { get; set; }
        public string Cargo { get; set; }
        public string Telefone { get; set; }
        public string Celular { get; set; }
        public string Foto { get; set; }
        public string Observacao { get; set; }
    }

    /// <summary>An executable that the Lansaro service manager watches and restarts.</summary>
    public class ArquivoExeParaMonitoramento
    {
        public string NomeDoArquivo { get; set; }
    }

    public class ConfiguracaoBancoDeDados
    {
        public ConfiguracaoBancoDeDados() { }
        public ConfiguracaoBancoDeDados(int TipoBanco, string StringDeConexao)
        {
            this.TipoBanco = TipoBanco;
            this.StringDeConexao = StringDeConexao;
        }
        public int TipoBanco { get; set; }
        public string StringDeConexao { get; set; }
    }

    public class AjustesInbox
    {
        public DateTime Data { get; set; }
        public ConfigRedeInbox Rede { get; set; }
    }
}
