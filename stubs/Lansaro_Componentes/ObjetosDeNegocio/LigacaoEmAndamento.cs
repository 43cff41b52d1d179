// Stand-in for the maker's Lansaro_Componentes: one line of the in-progress calls file that
// supervisors read.
using Lansaro_Componentes.Enumeradores;

namespace Lansaro_Componentes.ObjetosDeNegocio
{
    public class LigacaoEmAndamento
    {
        public LigacaoEmAndamento() { }

        public LigacaoEmAndamento(Ligacao Ligacao)
        {
            NumeroDoCanal = Ligacao.NumeroDoCanal;
            SerialDoHardWare = Ligacao.SerialDoHardware ?? string.Empty;
            NomeDoArquivo = Ligacao.NomeDoArquivo;
            TipoLigacao = Ligacao.TipoLigacao;
            Bina = Ligacao.Telefone;
            Protocolo = Ligacao.Protocolo;
            Produto = Ligacao.Produto;
            DataDeInicioLigacao = Ligacao.DataDeInicioLigacao;
            EstaGravando = Ligacao.IniciouGravacao;
            DataAtualSistema = DateTime.Now;
        }

        public int Codigo { get; set; }
        public int NumeroDoCanal { get; set; }
        public string SerialDoHardWare { get; set; } = string.Empty;
        public ProdutosLansaro Produto { get; set; }
        public string NomeDoArquivo { get; set; }
        public int TipoLigacao { get; set; }
        public string Bina { get; set; }
        public string Protocolo { get; set; }
        public DateTime DataDeInicioLigacao { get; set; }
        public DateTime DataAtualSistema { get; set; }
        public int Ocorrencia { get; set; }
        public bool EstaGravando { get; set; }
        public bool ChamadaEmMemoria { get; set; }
    }
}
