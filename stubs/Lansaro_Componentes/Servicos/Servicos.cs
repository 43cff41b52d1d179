// Stand-in for the maker's Lansaro_Componentes: the services that keep the recording settings,
// channels, calls, occurrences, hardware connections and live-listening requests in the data
// folder.
using Lansaro_Componentes.Enumeradores;
using Lansaro_Componentes.ObjetosDeNegocio;

namespace Lansaro_Componentes.Servicos
{
    public class ServicoDeConfiguracaoGeral
    {
        public ConfiguracaoGravacao ObtenhaConfiguracaoDeGravacao() => Dados.Leia<ConfiguracaoGravacao>("ConfiguracaoGravacao");

        public void GraveConfiguracaoDeGravacao(ConfiguracaoGravacao Config) => Dados.Grave("ConfiguracaoGravacao", Config);

        public List<ConfiguracaoCanalGravacao> ObtenhaConfiguracaoCanalGravacao(IdiomasLansaro Idioma)
        {
            string palavra = Idioma == IdiomasLansaro.Ingles ? "Channel" : "Canal";
            return new ServicoDeCanal().ObtenhaTodosOsCanais().ConvertAll(c => new ConfiguracaoCanalGravacao
            { NumeroDoCanal = c.NumeroDoCanal, EstaAtivo = c.EstaAtivo, Descricao = palavra + " " + c.NumeroDoCanal });
        }
    }

    public class ServicoDeConfiguracaoMultiLinhas
    {
        public ConfiguracaoMultilinhas ObtenhaConfiguracoesMultilinhas() => Dados.Leia<ConfiguracaoMultilinhas>("ConfiguracaoMultilinhas");

        public void GraveConfiguracoesMultiLinhas(ConfiguracaoMultilinhas Config) => Dados.Grave("ConfiguracaoMultilinhas", Config);
    }

    /// <summary>Channels on or off, kept in Canais.xml; a channel not listed records.</summary>
    public class ServicoDeCanal
    {
        public List<Canal> ObtenhaTodosOsCanais() => Dados.LeiaLista<Canal>("Canais");

        public void GraveCanal(Canal Canal)
        {
            var lista = ObtenhaTodosOsCanais();
            lista.RemoveAll(c => c.NumeroDoCanal == Canal.NumeroDoCanal);
            lista.Add(Canal);
            Dados.Grave("Canais", lista);
        }
    }

    /// <summary>The calls register, Ligacoes.xml.</summary>
    public class ServicoDeLigacao
    {
        public void CadastreLigacao(int CodigoDoUsuario, Ligacao Ligacao, string Observacao)
        {
            var lista = Dados.LeiaLista<Ligacao>("Ligacoes");
            Ligacao.Codigo = lista.Count == 0 ? 1 : lista.Max(l => l.Codigo) + 1;
            if (!string.IsNullOrEmpty(Observacao)) Ligacao.Observacao = Observacao;
            if (CodigoDoUsuario != 0) Ligacao.Usuario = CodigoDoUsuario.ToString();
            lista.Add(Ligacao);
            Dados.Grave("Ligacoes", lista);
        }
    }

    public class ServicoDeOcorrencia
    {
        public void RegistreOcorrencia(Ocorrencia Ocorrencia)
        {
            var lista = Dados.LeiaLista<Ocorrencia>("Ocorrencias");
            lista.Add(Ocorrencia);
            Dados.Grave("Ocorrencias", lista);
        }
    }

    /// <summary>The recorders seen by the recording service, one line per serial.</summary>
    public class ServicoDeConexaoDeHardware
    {
        public void GraveConexaoHardware(ConexaoDeHardware Hardware)
        {
            var lista = ObtenhaHardwaresConectados();
            lista.RemoveAll(h => h.SerialHardware == Hardware.SerialHardware);
            lista.Add(Hardware);
            Dados.Grave("ConexoesDeHardware", lista);
        }

        public List<ConexaoDeHardware> ObtenhaHardwaresConectados() => Dados.LeiaLista<ConexaoDeHardware>("ConexoesDeHardware");
    }

    /// <summary>Live-listening requests that supervisors leave in EscutaEmTempoReal.xml.</summary>
    public class ServicoDeEscutaEmTempoReal
    {
        public List<EscutaTempoReal> ObtenhaSolicitacoesDeEscutaEmTempoReal() => Dados.LeiaLista<EscutaTempoReal>("EscutaEmTempoReal");
    }
}
