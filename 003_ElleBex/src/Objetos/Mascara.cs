/*
 * Holds the protocol-number layout chosen on the protocol screen: an optional numeric prefix, plus
 * nullable flags for which parts to show and whether the date and time are reversed. It is built
 * from the form's controls, saved by export and loaded by import as XML in Config_Protocolo.xml
 * under the application directory. Protocolo copies these fields to build the number. The prefix
 * is stored as "#" when there is none, and import turns that marker into a single space for
 * display.
 */
using System;
using System.IO;
using System.Windows;
using System.Xml;
using System.Xml.Serialization;
using Lansaro_Componentes.Utilidades;
using ElleBex.Formularios;

namespace ElleBex.Objetos;

public class Mascara
{
	private string _numeroPreDefinido;

	private bool? _mostrarNumeroDoCanal;

	private bool? _mostrarData;

	private bool? _mostrarHora;

	private bool? _mostrarNumeroSequencial;

	private bool? _dataInvertida;

	private bool? _horaInvertida;

	/// <summary>
	/// Holds either digits accepted by Convert.ToInt64, kept exactly as typed so "0800" keeps its
	/// leading zero, or "#" for no prefix.
	/// </summary>
	public string numeroPreDefinido
	{
		get
		{
			return _numeroPreDefinido;
		}
		set
		{
			_numeroPreDefinido = value;
		}
	}

	/// <summary>
	/// Each flag is the checkbox's nullable IsChecked value, and Protocolo treats null as not
	/// shown.
	/// </summary>
	public bool? mostrarNumeroDoCanal
	{
		get
		{
			return _mostrarNumeroDoCanal;
		}
		set
		{
			_mostrarNumeroDoCanal = value;
		}
	}

	public bool? mostrarData
	{
		get
		{
			return _mostrarData;
		}
		set
		{
			_mostrarData = value;
		}
	}

	public bool? mostrarHora
	{
		get
		{
			return _mostrarHora;
		}
		set
		{
			_mostrarHora = value;
		}
	}

	public bool? mostrarNumeroSequencial
	{
		get
		{
			return _mostrarNumeroSequencial;
		}
		set
		{
			_mostrarNumeroSequencial = value;
		}
	}

	public bool? dataInvertida
	{
		get
		{
			return _dataInvertida;
		}
		set
		{
			_dataInvertida = value;
		}
	}

	public bool? horaInvertida
	{
		get
		{
			return _horaInvertida;
		}
		set
		{
			_horaInvertida = value;
		}
	}

	public Mascara(TelaProtocolo t)
	{
		try
		{
			// The parsed number is thrown away; the call only checks that the text is a whole
			// number within Int64 range. For example, "12a" throws FormatException and becomes
			// "#", while a twenty-digit number throws OverflowException, warns the user and also
			// becomes "#".
			Convert.ToInt64(t.txbNumeroPreDefinido.Text);
			numeroPreDefinido = t.txbNumeroPreDefinido.Text;
		}
		catch (FormatException)
		{
			numeroPreDefinido = "#";
		}
		catch (OverflowException)
		{
			MessageBox.Show("Número não suportado! ", "Configuração de Protocolo", MessageBoxButton.OK, MessageBoxImage.Asterisk);
			numeroPreDefinido = "#";
		}
		catch
		{
			numeroPreDefinido = "#";
		}
		// A single space is what import puts in the box for "no prefix", so it is mapped back to
		// "#" here.
		if (t.txbNumeroPreDefinido.Text == " " || t.txbNumeroPreDefinido == null)
		{
			numeroPreDefinido = "#";
		}
		mostrarNumeroDoCanal = t.ckbNumeroDoCanal.IsChecked;
		mostrarData = t.ckbData.IsChecked;
		mostrarHora = t.ckbHora.IsChecked;
		mostrarNumeroSequencial = t.ckbNumeroSequencial.IsChecked;
		horaInvertida = t.ckbHoraInvertida.IsChecked;
		dataInvertida = t.ckbDataInvertida.IsChecked;
	}

	/// <summary>
	/// XmlSerializer needs this public parameterless constructor to create the instance it fills in
	/// import.
	/// </summary>
	public Mascara()
	{
	}

	/// <summary>
	/// File.Create overwrites any existing file. Any failure returns false, and a message is shown
	/// only when access is denied.
	/// </summary>
	public bool export()
	{
		try
		{
			using FileStream stream = File.Create(Path.Combine(UtilDiretorio.ObtenhaDiretorioDaAplicacao(), "Config_Protocolo.xml"));
			XmlSerializer xmlSerializer = new XmlSerializer(typeof(Mascara));
			xmlSerializer.Serialize(stream, this);
			stream.Close();
			return true;
		}
		catch (UnauthorizedAccessException)
		{
			MessageBox.Show("Acesso não autorizado ao diretório " + Path.Combine(UtilDiretorio.ObtenhaDiretorioDaAplicacao(), "Config_Protocolo.xml") + " - Verifique se o programa foi executado como Administrador ou que você tenha autorização para essa operação.", "Configuração de Protocolo", MessageBoxButton.OK, MessageBoxImage.Asterisk);
			return false;
		}
		catch
		{
			return false;
		}
	}

	public bool import()
	{
		// If the file is missing, every field stays unchanged and the method returns false.
		if (new FileInfo(Path.Combine(UtilDiretorio.ObtenhaDiretorioDaAplicacao(), "Config_Protocolo.xml")).Exists)
		{
			try
			{
				using FileStream stream = new FileStream(Path.Combine(UtilDiretorio.ObtenhaDiretorioDaAplicacao(), "Config_Protocolo.xml"), FileMode.Open);
				XmlSerializer xmlSerializer = new XmlSerializer(typeof(Mascara));
				// DTDs are prohibited and no resolver is set, so the file cannot pull in external
				// entities.
				XmlReader reader = XmlReader.Create(stream, new XmlReaderSettings
				{
					DtdProcessing = DtdProcessing.Prohibit,
					XmlResolver = null
				});
				Mascara mascara = (Mascara)xmlSerializer.Deserialize(reader);
				// Fields are assigned only after deserialization succeeds, so a malformed file
				// leaves this object as it was.
				if (mascara.numeroPreDefinido == "#")
				{
					numeroPreDefinido = " ";
				}
				else
				{
					numeroPreDefinido = mascara.numeroPreDefinido;
				}
				mostrarNumeroDoCanal = mascara.mostrarNumeroDoCanal;
				mostrarData = mascara.mostrarData;
				mostrarHora = mascara.mostrarHora;
				mostrarNumeroSequencial = mascara.mostrarNumeroSequencial;
				dataInvertida = mascara.dataInvertida;
				horaInvertida = mascara.horaInvertida;
				stream.Close();
				return true;
			}
			catch (UnauthorizedAccessException)
			{
				MessageBox.Show("Acesso não autorizado a pasta C:\\Program Files\\LANSARO - Verifique se o programa foi executado como Administrador ou que você tenha autorização para essa operação.", "Configuração de Protocolo", MessageBoxButton.OK, MessageBoxImage.Asterisk);
				return false;
			}
			catch
			{
				return false;
			}
		}
		return false;
	}
}
