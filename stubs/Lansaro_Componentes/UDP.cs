// Stand-in for the maker's Lansaro_Componentes: the UDP server that takes the recorders'
// packets, the live-listening sender and the caller-id integration timer.
using System.Net;
using System.Net.Sockets;
using Lansaro_Componentes.Enumeradores;
using Lansaro_Componentes.ObjetosDeNegocio;
using Lansaro_Componentes.Utilidades;

namespace Lansaro_Componentes
{
    /// <summary>
    /// Raises RecebaBuffer for each packet, all events from one thread. A recorder is known by
    /// the serial of its stop, status or low-voltage packets; VerifiqueConexaoHardware tells
    /// when it starts sending and when it has sent nothing for SEGUNDOS_SEM_PACOTES, and is
    /// raised with Nothing once a second as a tick.
    /// </summary>
    public class UDPServidor
    {
        public const int SEGUNDOS_SEM_PACOTES = 5;

        public delegate void RecebaBufferEventHandler(byte[] Buffer, int Qtde, string EndIp);
        public delegate void VerifiqueConexaoHardwareEventHandler(ConexaoDeHardware Hardware);
        public event RecebaBufferEventHandler RecebaBuffer;
        public event VerifiqueConexaoHardwareEventHandler VerifiqueConexaoHardware;

        class Gravador { public string Serial; public DateTime UltimoPacote; public bool Conectado; }

        readonly Dictionary<string, Gravador> _Gravadores = new Dictionary<string, Gravador>();
        UdpClient _Udp;
        Thread _Thread;
        volatile bool _Ativo;
        DateTime _UltimoTique = DateTime.Now;

        public void InicieUdp(int Porta, bool Grava24h)
        {
            _Udp = new UdpClient(new IPEndPoint(IPAddress.Any, Porta));
            _Udp.Client.ReceiveTimeout = 1000;
        }

        public void ObtenhaBuffersUDP()
        {
            _Ativo = true;
            _Thread = new Thread(Receba) { IsBackground = true, Name = "UDPServidor" };
            _Thread.Start();
        }

        public void FinalizeConexoesUDP()
        {
            _Ativo = false;
            _Udp?.Close();
            if (_Thread != null && _Thread != Thread.CurrentThread) _Thread.Join(3000);
            _Udp = null;
            _Thread = null;
        }

        void Receba()
        {
            var udp = _Udp;
            while (_Ativo)
            {
                try
                {
                    var origem = new IPEndPoint(IPAddress.Any, 0);
                    byte[] buffer = udp.Receive(ref origem);
                    string ip = origem.Address.ToString();
                    AnoteGravador(ip, buffer);
                    RecebaBuffer?.Invoke(buffer, buffer.Length, ip);
                }
                catch (SocketException ex) when (ex.SocketErrorCode == SocketError.TimedOut) { }
                catch (Exception) when (!_Ativo) { }
                VerifiqueSilencio();
            }
        }

        void AnoteGravador(string Ip, byte[] Buffer)
        {
            if (!_Gravadores.TryGetValue(Ip, out var g))
                _Gravadores[Ip] = g = new Gravador();
            g.UltimoPacote = DateTime.Now;
            if (Buffer.Length > UtilBuffer.INICIO_SERIAL && (Buffer[0] == 11 || Buffer[0] == 12 || Buffer[0] == 14))
                g.Serial = UtilBuffer.ObtenhaSerialBufferDeStop(Buffer);
            if (!g.Conectado && !string.IsNullOrEmpty(g.Serial))
            {
                g.Conectado = true;
                VerifiqueConexaoHardware?.Invoke(new ConexaoDeHardware(g.Serial, Ip, true, ProdutosLansaro.EvoIp));
            }
        }

        void VerifiqueSilencio()
        {
            foreach (var par in _Gravadores)
                if (par.Value.Conectado && (DateTime.Now - par.Value.UltimoPacote).TotalSeconds >= SEGUNDOS_SEM_PACOTES)
                {
                    par.Value.Conectado = false;
                    VerifiqueConexaoHardware?.Invoke(new ConexaoDeHardware(par.Value.Serial, par.Key, false, ProdutosLansaro.EvoIp));
                }
            if ((DateTime.Now - _UltimoTique).TotalSeconds >= 1)
            {
                _UltimoTique = DateTime.Now;
                VerifiqueConexaoHardware?.Invoke(null);
            }
        }
    }

    /// <summary>Sends a channel's PCM audio to a supervisor that asked to hear it.</summary>
    public class UDPEscutaTempoReal
    {
        readonly UdpClient _Udp = new UdpClient();

        public void EnvieBufferPCM(string IP, int Porta, byte[] Buffer, int Qtde) => _Udp.Send(Buffer, Qtde, IP, Porta);
    }

    /// <summary>Sends a call's caller-id digits to the integration servers once no digit has come for two seconds.</summary>
    public class TimerBinaIntegracao
    {
        const int INTERVALO_MS = 2000;
        readonly System.Threading.Timer _Timer;
        readonly ServicoDeIntegracao _Integracao;

        public TimerBinaIntegracao(Ligacao Ligacao, ServicoDeIntegracao Integracao)
        {
            this.Ligacao = Ligacao;
            _Integracao = Integracao;
            _Timer = new System.Threading.Timer(_ => Envie(), null, INTERVALO_MS, Timeout.Infinite);
        }

        public Ligacao Ligacao { get; }

        public void ReinicieTimer() => _Timer.Change(INTERVALO_MS, Timeout.Infinite);

        void Envie()
        {
            try { _Integracao.EnvieMsgBinaRecebida(Ligacao.NumeroDoCanal, UtilBina.ObtenhaBinaMultiLinhas(Ligacao.ListaDeBinas.ToList(), Ligacao.TipoLigacao)); }
            catch (Exception ex) { Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex); }
        }
    }
}
