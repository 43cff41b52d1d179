/// <summary>
/// Plain data holder for one channel's hardware settings: the channel number, whether the line is
/// analog, an optional vox sensitivity that is null when unset, and whether the line is enabled. It
/// can be built empty and filled through properties, or filled at once through the four-argument
/// constructor.
/// </summary>
internal class ConfigHardwareCanal
{
	private int _Canal;

	private bool _LinhaEhAnalogica;

	private int? _SensibilidadeVox;

	private bool _LinhaHabilitada;

	public int Canal
	{
		get
		{
			return _Canal;
		}
		set
		{
			_Canal = value;
		}
	}

	public bool LinhaEhAnalogica
	{
		get
		{
			return _LinhaEhAnalogica;
		}
		set
		{
			_LinhaEhAnalogica = value;
		}
	}

	public int? SensibilidadeVox
	{
		get
		{
			return _SensibilidadeVox;
		}
		set
		{
			_SensibilidadeVox = value;
		}
	}

	public bool LinhaHabilitada
	{
		get
		{
			return _LinhaHabilitada;
		}
		set
		{
			_LinhaHabilitada = value;
		}
	}

	public ConfigHardwareCanal()
	{
	}

	public ConfigHardwareCanal(int Canal, bool LinhaEhAnalogica, int? SensibilidadeVox, bool LinhaHabilitada)
	{
		_Canal = Canal;
		_LinhaEhAnalogica = LinhaEhAnalogica;
		_SensibilidadeVox = SensibilidadeVox;
		_LinhaHabilitada = LinhaHabilitada;
	}
}
