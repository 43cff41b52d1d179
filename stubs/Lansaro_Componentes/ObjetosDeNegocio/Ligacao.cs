// Stand-in for the maker's Lansaro_Componentes: a call, its caller-id digits and its WAV file
// (".rec" while recording, ".wav" when finished; 8 kHz, 8-bit unsigned mono PCM).
using System.Xml.Serialization;
using Lansaro_Componentes.Enumeradores;

namespace Lansaro_Componentes.ObjetosDeNegocio
{
    public class Contato
    {
        public string Nome { get; set; }
        public string Telefone { get; set; }
    }

    public class BinaMultiLinha
    {
        public BinaMultiLinha() { }
        /// <param name="Digito">the decoder's tone code, "1" to "16" (10 is 0, 11 is *, 12 is #).</param>
        public BinaMultiLinha(string Digito, byte Sequencia, DateTime DataDaBina)
        {
            this.Digito = Digito;
            this.Sequencia = Sequencia;
            this.DataDaBina = DataDaBina;
        }
        public string Digito { get; set; }
        public byte Sequencia { get; set; }
        public DateTime DataDaBina { get; set; }
    }

    public class Ligacao
    {
        public const int TAXA_DE_AMOSTRAGEM = 8000;
        const int TAMANHO_CABECALHO = 44;
        FileStream _Arquivo;

        public Ligacao() { }

        /// <param name="Codigo">0 or String.Empty for a call not yet registered.</param>
        public Ligacao(object Codigo, string NomeDoArquivo, int NumeroDoCanal, int TipoLigacao, string Telefone,
            List<Contato> Contatos, string Observacao, string SerialDoHardware, int Status,
            DateTime DataDeInicioLigacao, DateTime DataDeFimDaLigacao, DateTime HoraDeInicioLigacao, DateTime HoraDeFimDaLigacao,
            int Duracao, bool IniciouGravacao, bool AtualizouDataInicioChamadaRecebida, string Protocolo,
            int CodigoOcorrenciaDuranteGravacao, string Usuario, string Ramal)
        {
            int.TryParse(Convert.ToString(Codigo), out int cod);
            this.Codigo = cod;
            this.NomeDoArquivo = NomeDoArquivo;
            this.NumeroDoCanal = NumeroDoCanal;
            this.TipoLigacao = TipoLigacao;
            this.Telefone = Telefone;
            this.Contatos = Contatos;
            this.Observacao = Observacao;
            this.SerialDoHardware = SerialDoHardware;
            this.Status = Status;
            this.DataDeInicioLigacao = DataDeInicioLigacao;
            this.DataDeFimDaLigacao = DataDeFimDaLigacao;
            this.HoraDeInicioLigacao = HoraDeInicioLigacao;
            this.HoraDeFimDaLigacao = HoraDeFimDaLigacao;
            this.Duracao = Duracao;
            this.IniciouGravacao = IniciouGravacao;
            this.AtualizouDataInicioChamadaRecebida = AtualizouDataInicioChamadaRecebida;
            this.Protocolo = Protocolo;
            this.CodigoOcorrenciaDuranteGravacao = CodigoOcorrenciaDuranteGravacao;
            this.Usuario = Usuario;
            this.Ramal = Ramal;
        }

        public int Codigo { get; set; }
        /// <summary>The full path of the call's file.</summary>
        public string NomeDoArquivo { get; set; }
        public int NumeroDoCanal { get; set; }
        /// <summary>1 made, 2 received (caller id before the audio), 4 not yet known.</summary>
        public int TipoLigacao { get; set; }
        public string Telefone { get; set; }
        public List<Contato> Contatos { get; set; } = new List<Contato>();
        public string Observacao { get; set; }
        public string SerialDoHardware { get; set; }
        public int Status { get; set; }
        public DateTime DataDeInicioLigacao { get; set; }
        public DateTime DataDeFimDaLigacao { get; set; }
        public DateTime HoraDeInicioLigacao { get; set; }
        public DateTime HoraDeFimDaLigacao { get; set; }
        /// <summary>Seconds of audio in the finished file.</summary>
        public int Duracao { get; set; }
        public bool IniciouGravacao { get; set; }
        public bool AtualizouDataInicioChamadaRecebida { get; set; }
        public string Protocolo { get; set; }
        public int CodigoOcorrenciaDuranteGravacao { get; set; }
        public string Usuario { get; set; }
        public string Ramal { get; set; }
        public ProdutosLansaro Produto { get; set; }
        public List<BinaMultiLinha> ListaDeBinas { get; set; } = new List<BinaMultiLinha>();

        /// <summary>Seconds since the call started.</summary>
        [XmlIgnore]
        public int TempoDecorrido => (int)(DateTime.Now - DataDeInicioLigacao).TotalSeconds;

        public void AdicioneBina(BinaMultiLinha Bina)
        {
            ListaDeBinas.Add(Bina);
            Telefone = Utilidades.UtilBina.ObtenhaBinaMultiLinhas(ListaDeBinas, TipoLigacao);
        }

        public void InicieArquivoWav(string Diretorio, ProdutosLansaro Produto)
        {
            this.Produto = Produto;
            Directory.CreateDirectory(Diretorio);
            NomeDoArquivo = Path.Combine(Diretorio, string.Format("Canal{0:00}_{1:yyyyMMdd_HHmmss_fff}.rec", NumeroDoCanal, DateTime.Now));
            _Arquivo = new FileStream(NomeDoArquivo, FileMode.Create, FileAccess.ReadWrite, FileShare.Read);
            _Arquivo.Write(new byte[TAMANHO_CABECALHO], 0, TAMANHO_CABECALHO);
        }

        public void EscrevaBufferArquivoWav(byte[] Buffer, int Quantidade)
        {
            _Arquivo.Write(Buffer, 0, Quantidade);
        }

        /// <summary>
        /// Writes the header and closes the file. A call under the minimum time, or a made call
        /// with fewer digits than the multi-line setting asks, is deleted; otherwise the ".rec"
        /// becomes ".wav" unless MantenhaRec.
        /// </summary>
        public void FinalizeArquivoWav(bool MantenhaRec, bool RespeitouTempoMinimo, ConfiguracaoMultilinhas Config)
        {
            if (_Arquivo == null) return;
            int dados = (int)_Arquivo.Length - TAMANHO_CABECALHO;
            Duracao = dados / TAXA_DE_AMOSTRAGEM;
            _Arquivo.Position = 0;
            var w = new BinaryWriter(_Arquivo);
            w.Write("RIFF"u8.ToArray()); w.Write(36 + dados); w.Write("WAVEfmt "u8.ToArray());
            w.Write(16); w.Write((short)1); w.Write((short)1); w.Write(TAXA_DE_AMOSTRAGEM); w.Write(TAXA_DE_AMOSTRAGEM);
            w.Write((short)1); w.Write((short)8); w.Write("data"u8.ToArray()); w.Write(dados);
            w.Flush();
            _Arquivo.Dispose();
            _Arquivo = null;
            bool desconsiderar = Config != null && TipoLigacao == 1 && ListaDeBinas.Count < Config.QtdeDesconsiderarChamadaEFetuada;
            if (!RespeitouTempoMinimo || desconsiderar)
                File.Delete(NomeDoArquivo);
            else if (!MantenhaRec)
            {
                string wav = Path.ChangeExtension(NomeDoArquivo, ".wav");
                File.Move(NomeDoArquivo, wav, true);
                NomeDoArquivo = wav;
            }
        }
    }
}
