// Stand-in for the maker's Lansaro_Componentes: helpers for folders, the system log, caller-id
// digits, the recorders' packets, protocol numbers, the licence and password encryption.
using System.Security.Cryptography;
using System.Text;
using Lansaro_Componentes.Enumeradores;
using Lansaro_Componentes.ObjetosDeNegocio;

namespace Lansaro_Componentes.Utilidades
{
    public static class UtilDiretorio
    {
        /// <summary>The program's folder, ending with a separator.</summary>
        public static string ObtenhaDiretorioDaAplicacao() => AppContext.BaseDirectory;

        public static string ObtenhaDiretorioDeImagensDaApp() => Path.Combine(AppContext.BaseDirectory, "Imagens");

        /// <summary>The users' photos (user_NNNNN.jpg), kept in the data folder.</summary>
        public static string ObtenhaDiretorioImagemUsuarios() => Path.Combine(Dados.Pasta(), "ImagensUsuarios");

        /// <summary>A full path to a folder that exists or can be created.</summary>
        public static bool DiretorioEhValido(string Caminho)
        {
            try
            {
                if (!Path.IsPathFullyQualified(Caminho)) return false;
                Directory.CreateDirectory(Caminho);
                return true;
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is ArgumentException || ex is NotSupportedException)
            {
                return false;
            }
        }

        /// <summary>The day's folder under the recordings folder, created if missing.</summary>
        public static string ObtenhaDiretorioDoDia(string Caminho)
        {
            string dia = Path.Combine(Caminho, DateTime.Now.ToString("yyyyMMdd"));
            Directory.CreateDirectory(dia);
            return dia;
        }
    }

    /// <summary>The system log, Sistema.log in the data folder.</summary>
    public static class UtilLogSistema
    {
        public static void GereLog(string Msg, ProdutosLansaro Produto) => Dados.AcrescenteLinha("Sistema.log", Produto + ": " + Msg);
    }

    public static class UtilBina
    {
        /// <summary>The digits of the decoder's tone codes: 1-9, 10 is 0, 11 is *, 12 is #, 13-16 are A-D.</summary>
        public static string ObtenhaBinaMultiLinhas(List<BinaMultiLinha> ListaDeBinas, int TipoLigacao)
        {
            var sb = new StringBuilder();
            foreach (var b in ListaDeBinas)
            {
                int codigo = int.Parse(b.Digito);
                sb.Append(codigo < 10 ? (char)('0' + codigo) : "0*#ABCD"[codigo - 10]);
            }
            return sb.ToString();
        }

        /// <summary>
        /// A call whose type is still unknown (4) becomes made (1) when its digits came while it
        /// was recording, and received (2) when they came before the audio.
        /// </summary>
        public static int ObtenhaTipoDaChamadaMultilinhas(int TipoAtual, string Numero, bool DigitosDuranteGravacao, bool DigitosAntesDoAudio)
        {
            if (TipoAtual != 4) return TipoAtual;
            if (DigitosDuranteGravacao) return 1;
            return DigitosAntesDoAudio ? 2 : TipoAtual;
        }
    }

    /// <summary>
    /// Stop (11), status (12) and low line voltage (14) packets carry the recorder's serial as
    /// ASCII from byte 4, ended by a zero byte or the packet's end.
    /// </summary>
    public static class UtilBuffer
    {
        public const int INICIO_SERIAL = 4;

        public static string ObtenhaSerialBufferDeStop(byte[] Buffer)
        {
            if (Buffer.Length <= INICIO_SERIAL) return string.Empty;
            int fim = Array.IndexOf(Buffer, (byte)0, INICIO_SERIAL);
            if (fim < 0) fim = Buffer.Length;
            return Encoding.ASCII.GetString(Buffer, INICIO_SERIAL, fim - INICIO_SERIAL);
        }

        public static string ObtenhaSerialBufferTensaoBaixa(byte[] Buffer) => ObtenhaSerialBufferDeStop(Buffer);
    }

    /// <summary>The in-progress calls file that supervisors read, LigacoesEmAndamento_N.xml.</summary>
    public static class UtilLigacaoEmAndamento
    {
        static int _UltimoCodigo;

        static string Nome(ProdutosLansaro Produto) => "LigacoesEmAndamento_" + (int)Produto;

        public static void GereXmlListaDeLigacoes(ProdutosLansaro Produto, Dictionary<int, LigacaoEmAndamento> Ligacoes, Dictionary<int, int> Ocorrencias)
        {
            var lista = Ligacoes.Values.OrderBy(l => l.NumeroDoCanal).ToList();
            foreach (var l in lista)
                if (Ocorrencias != null && Ocorrencias.TryGetValue(l.NumeroDoCanal, out int oc))
                    l.Ocorrencia = oc;
            Dados.Grave(Nome(Produto), lista);
        }

        public static List<LigacaoEmAndamento> ObtenhaXmlListaDeLigacoes(ProdutosLansaro Produto) => Dados.Leia<List<LigacaoEmAndamento>>(Nome(Produto));

        public static int ObtenhaCodigoDoRegistroDaLigacao() => Interlocked.Increment(ref _UltimoCodigo);

        public static LigacaoEmAndamento ObtenhaNovaLigacao(ProdutosLansaro Produto, int Canal, bool EstaGravando) => new LigacaoEmAndamento
        {
            Codigo = ObtenhaCodigoDoRegistroDaLigacao(), Produto = Produto, NumeroDoCanal = Canal,
            EstaGravando = EstaGravando, DataAtualSistema = DateTime.Now
        };
    }

    public static class UtilProtocolo
    {
        /// <summary>Starts the protocol numbering, once the protocol licence is validated.</summary>
        public static void criaTbProtocolo()
        {
            if (Dados.Leia<int?>("UltimoProtocolo") == null) Dados.Grave("UltimoProtocolo", 0);
        }

        public static int obtemUltimoCodigo() => Dados.Leia<int>("UltimoProtocolo");

        /// <summary>yyyyMMdd, the channel in three digits and the sequence in six.</summary>
        public static string montaProtocolo(Ligacao Ligacao, int Codigo)
        {
            Dados.Grave("UltimoProtocolo", Codigo);
            return string.Format("{0:yyyyMMdd}{1:000}{2:000000}", Ligacao.DataDeInicioLigacao, Ligacao.NumeroDoCanal, Codigo);
        }
    }

    /// <summary>The licence check. This stand-in holds no key and always refuses.</summary>
    public static class UtilLicenca
    {
        public static bool getPermissao() => false;
        public static bool getPermissaoEProtocolo() => false;
        public static bool validar(string Chave, string NumeroHD) => false;
    }

    /// <summary>Passwords kept in the settings, encrypted with AES.</summary>
    public static class UtilCriptografia
    {
        static readonly byte[] _Chave = SHA256.HashData(Encoding.UTF8.GetBytes("Lansaro_Componentes.UtilCriptografia"));

        public static string Criptografe(string Texto)
        {
            if (string.IsNullOrEmpty(Texto)) return Texto;
            using (var aes = Aes.Create())
            {
                aes.Key = _Chave;
                byte[] cifrado = aes.EncryptCbc(Encoding.UTF8.GetBytes(Texto), aes.IV);
                return Convert.ToBase64String(aes.IV.Concat(cifrado).ToArray());
            }
        }

        public static string Descriptografe(string Texto)
        {
            if (string.IsNullOrEmpty(Texto)) return Texto;
            byte[] dados = Convert.FromBase64String(Texto);
            using (var aes = Aes.Create())
            {
                aes.Key = _Chave;
                return Encoding.UTF8.GetString(aes.DecryptCbc(dados.AsSpan(16), dados.AsSpan(0, 16)));
            }
        }
    }

    /// <summary>Channels on or off, as the configurator saves them and the recording service reads them.</summary>
    public static class UtilCanal
    {
        public static void CadastreCanalDeGravacao(int NumeroDoCanal, bool EstaAtivo) =>
            new Servicos.ServicoDeCanal().GraveCanal(new ObjetosDeNegocio.Canal(NumeroDoCanal, EstaAtivo));

        /// <summary>A channel not registered records.</summary>
        public static bool CanalEstaAtivo(int NumeroDoCanal) =>
            new Servicos.ServicoDeCanal().ObtenhaTodosOsCanais().Find(c => c.NumeroDoCanal == NumeroDoCanal)?.EstaAtivo ?? true;

        /// <summary>The channel number the system uses for a recorder's line: line 1 is the recorder's first line number.</summary>
        public static int ObtenhaNumeroCanalDeslocado(int CanalReal, int NumeroDaPrimeiraLinha) => CanalReal + NumeroDaPrimeiraLinha - 1;
    }

    public static class UtilIP
    {
        /// <summary>Four dotted numbers from 0 to 255.</summary>
        public static bool IPehValido(string IP)
        {
            if (string.IsNullOrEmpty(IP)) return false;
            string[] partes = IP.Split('.');
            return partes.Length == 4 && partes.All(p => p.Length > 0 && p.Length <= 3 && p.All(char.IsDigit) && int.Parse(p) <= 255);
        }

        /// <summary>This machine's first IPv4 address on a working network adapter.</summary>
        public static string ObtenhaIPLocal() => System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            .Where(n => n.OperationalStatus == System.Net.NetworkInformation.OperationalStatus.Up && n.NetworkInterfaceType != System.Net.NetworkInformation.NetworkInterfaceType.Loopback)
            .SelectMany(n => n.GetIPProperties().UnicastAddresses)
            .Select(a => a.Address).FirstOrDefault(a => a.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)?.ToString() ?? "127.0.0.1";
    }

    public static class UtilEmail
    {
        public static bool EmailEhValido(string Email) => System.Net.Mail.MailAddress.TryCreate(Email, out var m) && m.Address == Email;
    }
}
