// Stand-in for the maker's Lansaro_Componentes: the recorders found on the network and the
// configuration sent to them. The devices can't be had here: the recorders "on the network"
// are the list in GravadoresNaRede.xml in the data folder, and a configuration sent to one is
// applied to its entry there, as the device would apply it.
using Lansaro_Componentes.Enumeradores;
using Lansaro_Componentes.ObjetosDeNegocio;

namespace Lansaro_Componentes
{
    public class RastreioIP
    {
        public string Serial { get; set; }
        public ProdutosLansaro ProdutoLansaro { get; set; }
        /// <summary>EVO recorder; false for an IP recording board.</summary>
        public bool ehEvo { get; set; }
        public string IPAtualDoGravador { get; set; }
        public string IpDoHardware { get; set; }
        public string MascSubRede { get; set; }
        public string GatewayPadrao { get; set; }
        public string Dns { get; set; }
        public bool DhcpHabilitado { get; set; }
        public bool DhcpFalhou { get; set; }
        /// <summary>Where the recorder sends its audio: the recording service's address and UDP port.</summary>
        public string IpDeDestino { get; set; }
        public string Porta { get; set; }
        public DateTime DataAtualHardware { get; set; }
        public int NumeroDaPrimeiraLinha { get; set; } = 1;
        public int QuantidadeDeLinhas { get; set; }
        public int TempoDeSilencio { get; set; }
        public string SenhaDeAcessoHardware { get; set; }
        public bool SenhaEhInvalida { get; set; }
        public string NovaSenha { get; set; }
        public bool Linha01EhAnalogica { get; set; }
        public bool Linha02EhAnalogica { get; set; }
        public bool Linha03EhAnalogica { get; set; }
        public bool Linha04EhAnalogica { get; set; }
        public bool Linha05ehAnalogica { get; set; }
        public bool Linha06ehAnalogica { get; set; }
        public bool Linha07ehAnalogica { get; set; }
        public bool Linha08ehAnalogica { get; set; }
        public int SensibilidadeLinha01 { get; set; }
        public int SensibilidadeLinha02 { get; set; }
        public int SensibilidadeLinha03 { get; set; }
        public int SensibilidadeLinha04 { get; set; }
        public int SensibilidadeLinha05 { get; set; }
        public int SensibilidadeLinha06 { get; set; }
        public int SensibilidadeLinha07 { get; set; }
        public int SensibilidadeLinha08 { get; set; }
        public bool Linha01EstaHabilitada { get; set; } = true;
        public bool Linha02EstaHabilitada { get; set; } = true;
        public bool Linha03EstaHabilitada { get; set; } = true;
        public bool Linha04EstaHabilitada { get; set; } = true;
        public bool Linha05EstaHabilitada { get; set; } = true;
        public bool Linha06EstaHabilitada { get; set; } = true;
        public bool Linha07EstaHabilitada { get; set; } = true;
        public bool Linha08EstaHabilitada { get; set; } = true;
    }

    public class ConfigRedeInbox
    {
        public string IP { get; set; }
        public string Mascara { get; set; }
        public string Gateway { get; set; }
        public string Dns { get; set; }
    }

    public static class UtilRastreioIPEvo
    {
        const string GRAVADORES = "GravadoresNaRede";

        public static void EnvieBufferConfigEvo(RastreioIP Gravador) => Aplique(Gravador);

        public static void EnvieBufferConfigIP(RastreioIP Gravador) => Aplique(Gravador);

        /// <summary>The inBox server takes its network settings and clock.</summary>
        public static void EnvieBufferConfigInbox(AjustesInbox Ajustes)
        {
            var lista = Dados.LeiaLista<RastreioIP>(GRAVADORES);
            foreach (var g in lista.Where(g => g.ProdutoLansaro == ProdutosLansaro.ServidorInBox))
            {
                g.IpDoHardware = Ajustes.Rede.IP;
                g.MascSubRede = Ajustes.Rede.Mascara;
                g.GatewayPadrao = Ajustes.Rede.Gateway;
                g.Dns = Ajustes.Rede.Dns;
                g.DataAtualHardware = Ajustes.Data;
            }
            Dados.Grave(GRAVADORES, lista);
        }

        /// <summary>The recorder with the same serial takes the new settings, and the new password when one is given.</summary>
        static void Aplique(RastreioIP Novo)
        {
            var lista = Dados.LeiaLista<RastreioIP>(GRAVADORES);
            int i = lista.FindIndex(g => g.Serial == Novo.Serial);
            if (i < 0) throw new InvalidOperationException("O gravador " + Novo.Serial + " não respondeu.");
            var atual = lista[i];
            Novo.ehEvo = atual.ehEvo;
            Novo.ProdutoLansaro = atual.ProdutoLansaro;
            Novo.IPAtualDoGravador = Novo.DhcpHabilitado ? atual.IPAtualDoGravador : Novo.IpDoHardware;
            if (!string.IsNullOrEmpty(Novo.NovaSenha)) Novo.SenhaDeAcessoHardware = Novo.NovaSenha;
            Novo.SenhaEhInvalida = false;
            Novo.NovaSenha = null;
            Novo.DataAtualHardware = DateTime.Now;
            lista[i] = Novo;
            Dados.Grave(GRAVADORES, lista);
        }
    }

    public static class UtilAPP
    {
        /// <summary>True when another copy of this program has a window with this title.</summary>
        public static bool ProcessoEmExecucao(string Titulo)
        {
            var atual = System.Diagnostics.Process.GetCurrentProcess();
            return System.Diagnostics.Process.GetProcessesByName(atual.ProcessName)
                .Any(p => p.Id != atual.Id && p.MainWindowTitle == Titulo);
        }
    }
}

namespace Lansaro_Componentes.Servicos
{
    public class ServicoDeRastreioLansaroEvo
    {
        /// <summary>The EVO recorders; only a broadcast reaches the inBox server.</summary>
        public List<RastreioIP> ObtenhaGravadoresEvo(bool ComBroadcast) => Dados.LeiaLista<RastreioIP>("GravadoresNaRede")
            .Where(g => g.ehEvo && (ComBroadcast || g.ProdutoLansaro != ProdutosLansaro.ServidorInBox)).ToList();
    }

    public class ServicoDeRastreioLansaroIP
    {
        public List<RastreioIP> ObtenhaGravadoresIP() => Dados.LeiaLista<RastreioIP>("GravadoresNaRede").Where(g => !g.ehEvo).ToList();
    }
}
