// Device stand-in for the EVO recorder (the real device can't be had): sends one call to the
// recording service as the packets it decodes. Status packets (12) and the stop (11) carry the
// serial from byte 4; caller-id digits are type 10 with 'b' at byte 2 and the tone code
// (1-9, 10 for 0) at byte 3; audio is type 10 with 8 kHz 8-bit PCM from byte 2.
// Usage: EvoDispositivo host port channel serial [digits] [seconds]
using System.Net.Sockets;
using System.Text;

if (args.Length < 4)
{
    Console.WriteLine("EvoDispositivo host porta canal serial [digitos] [segundos]");
    return 1;
}
string host = args[0];
int porta = int.Parse(args[1]);
byte canal = (byte)(int.Parse(args[2]) - 1);
byte[] serial = Encoding.ASCII.GetBytes(args[3]);
string digitos = args.Length > 4 ? args[4] : "";
double segundos = args.Length > 5 ? double.Parse(args[5], System.Globalization.CultureInfo.InvariantCulture) : 3;

using var udp = new UdpClient();
void Envie(byte[] pacote) => udp.Send(pacote, pacote.Length, host, porta);
byte[] ComSerial(byte tipo) => new byte[] { tipo, canal, 0, 0 }.Concat(serial).ToArray();

Envie(ComSerial(12));
byte seq = 0;
foreach (char d in digitos)
{
    Envie(new byte[] { 10, canal, (byte)'b', (byte)(d == '0' ? 10 : d - '0'), seq++ });
    Thread.Sleep(100);
}
if (digitos.Length > 0) Thread.Sleep(1000);

const int AMOSTRAS = 160;
int n = 0;
var inicio = DateTime.Now;
var ultimoStatus = DateTime.Now;
while ((DateTime.Now - inicio).TotalSeconds < segundos)
{
    var pacote = new byte[2 + AMOSTRAS];
    pacote[0] = 10;
    pacote[1] = canal;
    for (int i = 0; i < AMOSTRAS; i++, n++)
        pacote[2 + i] = (byte)(128 + 100 * Math.Sin(2 * Math.PI * 440 * n / 8000.0));
    if (pacote[2] == (byte)'b') pacote[2]++; // byte 2 as 'b' would make it a caller-id packet
    Envie(pacote);
    if ((DateTime.Now - ultimoStatus).TotalSeconds >= 1)
    {
        Envie(ComSerial(12));
        ultimoStatus = DateTime.Now;
    }
    Thread.Sleep(20);
}
Envie(ComSerial(11));
Console.WriteLine($"Ligação enviada: canal {canal + 1}, {n} amostras, serial {args[3]}");
return 0;
