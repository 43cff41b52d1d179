/*
 * Talks to a device over a serial port at 128000 baud. Each query or command opens a fresh port,
 * writes one-letter commands, waits about 200 ms on a timer, reads what arrived and closes the
 * port again. The constructor probes the connection and then fills Serial, Canal and Linha, while
 * AtualizaConfigDigitais fills Sensibilidade and Silencio by reading fixed columns of a reply
 * line. Queries send "B" before reading and "N" afterwards. Most errors are logged and turned into
 * false, empty or "Erro" values, but the line-type and digital queries rethrow.
 */
using System;
using System.IO.Ports;
using System.Timers;
using Lansaro_Componentes;
using Lansaro_Componentes.Excessoes;

namespace ElleBex.Objetos;

internal class UnoSerial
{
	/// <summary>
	/// Replaced by a new SerialPort on every ConectarSerial and closed and disposed by
	/// DesconectarSerial, so it is only usable between those two calls.
	/// </summary>
	private SerialPort _PortaSerial;

	public string Serial;

	public string Linha;

	public string Sensibilidade;

	public string Silencio;

	public string Canal;

	/// <summary>
	/// Set by the constructor, and true only if the first connection attempt opened the port.
	/// </summary>
	public bool estaConectavel;

	/// <summary>
	/// Set by ConfigureTimerComando and cleared on the timer thread. It is volatile so the polling
	/// loop in AguardaTempoComando sees the change.
	/// </summary>
	private volatile bool _AguardaComando;

	/// <summary>
	/// Replies read, each after the 200 ms command wait, before a query gives up: about 5 s.
	/// </summary>
	private const int TENTATIVAS_DE_LEITURA = 25;

	private System.Timers.Timer _TimerCmd = new System.Timers.Timer(100.0);

	private ServicoDeDebugMonolinha _SrvDebugMono = null;

	public UnoSerial()
	{
		// The probe only checks that the port opens, and it closes the port at once because each
		// later query opens its own connection. Queries run in this order: serial, channel, line
		// type. An exception from the line-type query propagates out of the constructor.
		if (ConectarSerial())
		{
			estaConectavel = true;
			DesconectarSerial();
			Serial = ObtenhaSerial();
			Canal = ObtenhaCanal();
			if (!ehAnalogicaOuDigital())
			{
				Linha = "Digital";
			}
			else
			{
				Linha = "Analógica";
			}
		}
		else
		{
			estaConectavel = false;
		}
	}

	/// <summary>
	/// Returns true for analog and false for digital. It throws TimeoutException when no reply
	/// names a type and UnauthorizedAccessException when the port cannot be opened, closing the
	/// port first in both cases.
	/// </summary>
	private bool ehAnalogicaOuDigital()
	{
		try
		{
			if (ConectarSerial())
			{
				// Keeps sending "B" and reading after the command wait until a reply names the line
				// type, then sends "N" to stop the debug output. After TENTATIVAS_DE_LEITURA replies
				// without it, the query times out.
				for (int Tentativa = 0; Tentativa < TENTATIVAS_DE_LEITURA; Tentativa++)
				{
					_PortaSerial.Write("B");
					AguardaTempoComando();
					string resposta = _PortaSerial.ReadExisting();
					if (resposta.Contains("ANALOGICO"))
					{
						_PortaSerial.Write("N");
						DesconectarSerial();
						return true;
					}
					if (resposta.Contains("DIGITAL"))
					{
						_PortaSerial.Write("N");
						DesconectarSerial();
						return false;
					}
				}
				throw new TimeoutException("O UNO não informou o tipo da linha.");
			}
			throw new UnauthorizedAccessException();
		}
		catch (Exception ex)
		{
			DesconectarSerial();
			throw ex;
		}
	}

	/// <summary>
	/// Returns true when the freshly configured port is open. Access denied shows a warning, any
	/// other error is logged, and both return false.
	/// </summary>
	public bool ConectarSerial()
	{
		try
		{
			if (ConfiguraPorta())
			{
				if (!_PortaSerial.IsOpen)
				{
					_PortaSerial.Open();
					if (_PortaSerial.IsOpen)
					{
						return true;
					}
				}
				else
				{
					return true;
				}
			}
			return false;
		}
		catch (UnauthorizedAccessException)
		{
			UtilMsgBox.ExibaMsgAdvertencia("O Acesso a porta COM 3 não foi autorizado. \n Isso provavelmente ocorreu porque o serviço do UNO está ativo. Pare o serviço e tente atualizar as configurações do UNO ");
			return false;
		}
		catch (Exception erro)
		{
			LansaroGerenciadorDeExcessoes.RegistreExcessao(erro);
			return false;
		}
	}

	private string ObtenhaSerial()
	{
		string resposta = "";
		string serial = "";
		// The loop condition reconnects before each attempt, so a failed connection ends the loop
		// with an empty serial.
		for (int Tentativa = 0; Tentativa < TENTATIVAS_DE_LEITURA && ConectarSerial(); Tentativa++)
		{
			try
			{
				_PortaSerial.Write("B");
				_PortaSerial.Write("S");
				AguardaTempoComando();
				resposta = _PortaSerial.ReadExisting();
				_PortaSerial.Write("N");
				DesconectarSerial();
				// The reply is split on carriage returns, and the serial is the five characters
				// starting at index 10 of the first line containing "SERIAL".
				string[] linhas = resposta.Split('\r');
				if (resposta != "")
				{
					foreach (string linha in linhas)
					{
						if (linha.Contains("SERIAL"))
						{
							return linha.Substring(10, 5);
						}
					}
				}
				else
				{
					// An empty reply retries with a new connection, up to TENTATIVAS_DE_LEITURA
					// times; then the serial stays empty.
					continue;
				}
			}
			catch (Exception erro)
			{
				LansaroGerenciadorDeExcessoes.RegistreExcessao(erro);
				DesconectarSerial();
				// An exception ends the loop with "Erro"; a non-empty reply with no SERIAL line
				// ends it with an empty string.
				serial = "Erro";
			}
			break;
		}
		return serial;
	}

	private string ObtenhaCanal()
	{
		try
		{
			// The channel comes from a separate debug service, not from this port, and any failure
			// becomes "Erro".
			return ObtenhaServicoDebugMonolinha().ObtenhaDebugMonolinha().Canal;
		}
		catch (Exception erro)
		{
			LansaroGerenciadorDeExcessoes.RegistreExcessao(erro);
			return "Erro";
		}
	}

	private ServicoDeDebugMonolinha ObtenhaServicoDebugMonolinha()
	{
		// The service is created on first use and reused afterwards.
		if (_SrvDebugMono == null)
		{
			_SrvDebugMono = new ServicoDeDebugMonolinha();
		}
		return _SrvDebugMono;
	}

	private bool ConfiguraPorta()
	{
		try
		{
			_PortaSerial = new SerialPort();
			// The port settings are fixed here, and all others keep the SerialPort defaults.
			_PortaSerial.BaudRate = 128000;
			_PortaSerial.PortName = "COM3";
			if (_PortaSerial != null)
			{
				return true;
			}
			return false;
		}
		catch (Exception erro)
		{
			LansaroGerenciadorDeExcessoes.RegistreExcessao(erro);
			return false;
		}
	}

	/// <summary>
	/// Sensibilidade and Silencio stay unchanged if the line is analog, if every reply is too
	/// short, or if the connection fails. Exceptions are rethrown after the port is closed.
	/// </summary>
	public void AtualizaConfigDigitais()
	{
		for (int Tentativa = 0; Tentativa < TENTATIVAS_DE_LEITURA; Tentativa++)
		{
			if (!ConectarSerial())
			{
				break;
			}
			try
			{
				_PortaSerial.Write("B");
				AguardaTempoComando();
				string resposta = _PortaSerial.ReadExisting();
				_PortaSerial.Write("N");
				string[] linhas = resposta.Split('\r');
				// At least two reply lines are needed. Otherwise the method reconnects and tries
				// again, up to TENTATIVAS_DE_LEITURA times.
				if (resposta == "" || linhas.Length <= 1)
				{
					DesconectarSerial();
					continue;
				}
				// The first line is overwritten with the second, and the loop below returns on a
				// match or otherwise closes the port and breaks. So in effect only the second
				// reply line decides each attempt.
				linhas[0] = linhas[1];
				foreach (string linha in linhas)
				{
					if (linha.Contains("ANALOGICO"))
					{
						DesconectarSerial();
						return;
					}
					if (linha.Contains("DIGITAL"))
					{
						// Silencio is the single digit at index 41, doubled; for example, "3"
						// gives "6". A non-digit at that position throws.
						Silencio = (Convert.ToInt32(linha.Substring(41, 1)) * 2).ToString();
						// The two characters at index 37 map to sensitivity levels 1 to 9; any
						// other code leaves Sensibilidade as it was.
						switch (linha.Substring(37, 2))
						{
						case "S1":
							Sensibilidade = "1";
							break;
						case "S4":
							Sensibilidade = "2";
							break;
						case "S9":
							Sensibilidade = "3";
							break;
						case "S@":
							Sensibilidade = "4";
							break;
						case "SI":
							Sensibilidade = "5";
							break;
						case "ST":
							Sensibilidade = "6";
							break;
						case "Sa":
							Sensibilidade = "7";
							break;
						case "Sp":
							Sensibilidade = "8";
							break;
						case "S?":
							Sensibilidade = "9";
							break;
						}
						DesconectarSerial();
						return;
					}
					DesconectarSerial();
					break;
				}
				// A non-matching line leads to another attempt with a new connection.
				continue;
			}
			catch (Exception ex)
			{
				DesconectarSerial();
				throw ex;
			}
		}
		DesconectarSerial();
	}

	/// <summary>
	/// The values are joined without separators, so 3 and 4 send "L34" and 12 and 4 send "L124".
	/// </summary>
	public void ConfiguraDigital(int sensibilidade, int silencio)
	{
		EnviaDados("L" + sensibilidade.ToString() + silencio.ToString());
	}

	public void HabilitarDebug()
	{
		EnviaDados("B");
	}

	public void DesabilitarDebug()
	{
		EnviaDados("N");
	}

	public void ConfiguraAnalogico()
	{
		// The instruction is shown whether or not the command was sent, because EnviaDados's
		// result is not checked.
		EnviaDados("T");
		UtilMsgBox.ExibaMsgAdvertencia("Configuração de tensão: Retire o telefone do gancho por 15 segundos. ");
	}

	/// <summary>
	/// Opens, writes and closes for each command. It returns false when the port did not open or
	/// the write failed.
	/// </summary>
	private bool EnviaDados(string dados)
	{
		try
		{
			if (ConectarSerial())
			{
				_PortaSerial.Write(dados);
				DesconectarSerial();
				return true;
			}
			return false;
		}
		catch (Exception erro)
		{
			LansaroGerenciadorDeExcessoes.RegistreExcessao(erro);
			DesconectarSerial();
			return false;
		}
	}

	/// <summary>
	/// Any failure, such as a port that was never configured, is logged and returns false.
	/// </summary>
	private bool DesconectarSerial()
	{
		try
		{
			_PortaSerial.Close();
			_PortaSerial.Dispose();
			return true;
		}
		catch (Exception erro)
		{
			LansaroGerenciadorDeExcessoes.RegistreExcessao(erro);
			return false;
		}
	}

	/// <summary>
	/// Waits, sleeping 10 ms at a time, until the timer's Elapsed handler, running on another
	/// thread, clears the volatile flag after about 200 ms.
	/// </summary>
	private void AguardaTempoComando()
	{
		ConfigureTimerComando();
		while (_AguardaComando)
		{
			System.Threading.Thread.Sleep(10);
		}
	}

	/// <summary>
	/// A new 200 ms timer is made for each wait, and FinalizaTimerCmd stops and disposes it on its
	/// first tick.
	/// </summary>
	private void ConfigureTimerComando()
	{
		_AguardaComando = true;
		_TimerCmd = new System.Timers.Timer(200.0);
		_TimerCmd.Elapsed += FinalizaTimerCmd;
		_TimerCmd.AutoReset = true;
		_TimerCmd.Enabled = true;
	}

	private void FinalizaTimerCmd(object source, ElapsedEventArgs e)
	{
		_AguardaComando = false;
		_TimerCmd.Stop();
		_TimerCmd.Dispose();
		_TimerCmd = null;
	}
}
