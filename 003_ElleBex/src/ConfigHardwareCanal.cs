/// <summary>
/// Hardware settings for one channel: line type, voice-activation sensitivity (may be null) and
/// whether the line is enabled.
/// </summary>
internal class ConfigHardwareCanal
{
	private int _Canal;

	private bool _LinhaEhAnalogica;

	private int? _SensiblidadeVox;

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
			return _SensiblidadeVox;
		}
		set
		{
			_SensiblidadeVox = value;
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

	public ConfigHardwareCanal(int Canal, bool LinhaEhAnalogica, int? SensiblidadeVox, bool LinhaHabilitada)
	{
		_Canal = Canal;
		_LinhaEhAnalogica = LinhaEhAnalogica;
		_SensiblidadeVox = SensiblidadeVox;
		_LinhaHabilitada = LinhaHabilitada;
	}
}
