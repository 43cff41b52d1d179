/*
 * Code-behind for one channel's settings row inside FrmConfigGravador. It exposes the row's radio
 * buttons, sensitivity box and enable checkbox as properties. It also keeps the parent form's
 * shared silence-time box enabled only while some channel is digital.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using ElleBex.Formularios;

namespace ElleBex.UserControls;

public partial class ConfigCanal : UserControl
{
	private int _Canal;

	private FrmConfigGravador _FormPai = null;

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

	public bool ehAnalogica
	{
		get
		{
			return rdAnalogico.IsChecked.Value;
		}
		set
		{
			rdAnalogico.IsChecked = value;
		}
	}

	public bool ehDigital
	{
		get
		{
			return rdDigital.IsChecked.Value;
		}
		set
		{
			rdDigital.IsChecked = value;
		}
	}

	/// <summary>
	/// Returns null when the text is not numeric. Setting null leaves the box empty, since a null
	/// int? formats as an empty string.
	/// </summary>
	public int? SensibilidadeVox
	{
		get
		{
			if (UtilValidaCampo.CampoEhNumerico(txtSensibilidade.Text))
			{
				return Convert.ToInt32(txtSensibilidade.Text);
			}
			return null;
		}
		set
		{
			txtSensibilidade.Text = value.ToString();
		}
	}

	public bool LinhaEstaHabilitada
	{
		get
		{
			return chkHabilitar.IsChecked.Value;
		}
		set
		{
			chkHabilitar.IsChecked = value;
		}
	}

	public FrmConfigGravador FormPrincipal => _FormPai;

	public ConfigCanal(FrmConfigGravador FormPai)
	{
		InitializeComponent();
		_FormPai = FormPai;
	}

	private void rdAnalogico_Checked(object sender, RoutedEventArgs e)
	{
		// Guards against the handler running before the text box exists.
		if (txtSensibilidade != null)
		{
			VerifiqueLimpaTempoSilencio();
			txtSensibilidade.Clear();
			txtSensibilidade.IsEnabled = false;
		}
	}

	private void VerifiqueLimpaTempoSilencio()
	{
		bool haCanalDigital = false;
		// Every child of the parent's panel is cast to ConfigCanal, so the panel may hold only
		// these rows. If no row is digital, the shared silence time is reset to 0 and locked.
		foreach (ConfigCanal child in FormPrincipal.stackPanelCanal.Children)
		{
			if (child.ehDigital)
			{
				haCanalDigital = true;
			}
		}
		if (!haCanalDigital)
		{
			FormPrincipal.TempoSilencioVox = 0;
			FormPrincipal.txtTempoSilencioVox.IsEnabled = false;
		}
	}

	private void rdDigital_Checked(object sender, RoutedEventArgs e)
	{
		// Choosing digital always re-enables the shared silence time and moves focus to this row's
		// sensitivity box.
		FormPrincipal.txtTempoSilencioVox.IsEnabled = true;
		txtSensibilidade.IsEnabled = true;
		txtSensibilidade.Focus();
	}
}
