/*
 * Builds the protocol-number string for one record from a copy of a Mascara's settings plus the
 * record's sequential id, channel text and timestamp. montarPreVisualizacao joins the prefix,
 * channel, date, time and id in that fixed order, with no separators. Because the flags are
 * copied, later changes to the Mascara do not affect an existing Protocolo.
 */
using System;

namespace ElleBex.Objetos;

internal class Protocolo
{
	private string StringProtocolo;

	private string Id;

	private string Canal;

	private DateTime Data;

	private string _numeroPreDefinido;

	private bool? _mostrarNumeroDoCanal;

	private bool? _mostrarData;

	private bool? _mostrarHora;

	private bool? _mostrarNumeroSequencial;

	private bool? _dataInvertida;

	private bool? _horaInvertida;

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

	public Protocolo(Mascara m, string Id, string Canal, DateTime Data)
	{
		this.Id = Id;
		this.Canal = Canal;
		this.Data = Data;
		numeroPreDefinido = m.numeroPreDefinido;
		mostrarNumeroDoCanal = m.mostrarNumeroDoCanal;
		mostrarData = m.mostrarData;
		mostrarHora = m.mostrarHora;
		mostrarNumeroSequencial = m.mostrarNumeroSequencial;
		horaInvertida = m.horaInvertida;
		dataInvertida = m.dataInvertida;
	}

	/// <summary>
	/// Each flag is tested with == true, so a null flag leaves its part out. For example, prefix
	/// "0800", channel "2" and time 14:05:09, with only the channel and time shown and not
	/// reversed, gives "08002140509".
	/// </summary>
	public string montarPreVisualizacao()
	{
		// "#" means no prefix, so the string starts with a single space instead.
		if (numeroPreDefinido == "#")
		{
			StringProtocolo = " ";
		}
		else
		{
			StringProtocolo = numeroPreDefinido;
		}
		if (mostrarNumeroDoCanal == true)
		{
			StringProtocolo += Canal;
		}
		if (mostrarData == true)
		{
			// Only an explicit false keeps day-first order; a null dataInvertida gives year-first
			// order.
			if (dataInvertida == false)
			{
				StringProtocolo += Data.ToString("ddMMyyyy");
			}
			else
			{
				StringProtocolo += Data.ToString("yyyyMMdd");
			}
		}
		if (mostrarHora == true)
		{
			if (horaInvertida == false)
			{
				StringProtocolo += Data.ToString("HHmmss");
			}
			else
			{
				// Reversed time swaps the pairs, so 14:05:09 becomes "090514".
				StringProtocolo += Data.ToString("ssmmHH");
			}
		}
		if (mostrarNumeroSequencial == true)
		{
			StringProtocolo += Id;
		}
		return StringProtocolo;
	}
}
