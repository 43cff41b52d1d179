// Stand-in for the maker's Lansaro_Componentes: the enumerations. One product named in
// several ways has one value, so data saved under one name is found under the other.
namespace Lansaro_Componentes.Enumeradores
{
    public enum ProdutosLansaro
    {
        IP_EVO = 1, EvoIp = 1, TalreNo = 1,
        USB = 2, MonoLinha = 2, Audio = 2,
        E1 = 3, LogicE1 = 3,
        INBOX = 4, Inbox = 4, InBox = 4, ServidorInBox = 4,
        VOIP_EVO = 5,
        CHANNEL_BANK = 6,
        Evolucao_PCTX = 7,
        Gravador = 8
    }

    public enum OcorrenciasDoSistema
    {
        Sucesso = 0,
        Inicializacao_Software = 1,
        Finalizacao_Software = 2,
        Conexao_nterrompida_com_Hardware = 3,
        Conexao_Reestabelecida_com_Hardware = 4,
        Linha_Desconectada = 5,
        Gravacao_Interrompida_Pela_Duracao_Maxima_Da_Gravacao = 6
    }

    public enum IdiomasLansaro { Portugues = 0, Ingles = 1, Espanhol = 2 }

    public enum TiposBanco { Indefinido = 0, Access = 1, SqlServer = 2, MySql = 3 }

    public enum FormatosDeGravacao { Wav = 0, Mp3 = 1 }
}
