/*
 * WPF panel for one board's settings, named by its number and read and written through typed
 * properties. Each property reads or writes a checkbox or text box directly, so values live only
 * in the controls and not in fields, except for the board number. The count properties turn a
 * non-numeric text box into null rather than failing.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;

namespace ElleBex.UserControls
{
	public partial class ConfigPlacaE1 : System.Windows.Controls.UserControl
	{
		private int _Placa = 0;

		public ConfigPlacaE1()
		{
			this.InitializeComponent();
		}

        public int Placa
        {
            get
            {
                return this._Placa;
            }
            set
            {
                // Only this setter updates the label, so the field and the label stay in sync only
                // if the number is set through the property; with "00" formatting, 3 shows as
                // "Placa 03" and 12 as "Placa 12".
                this._Placa = value;
                this.lblNomePlaca.Content = "Placa " + value.ToString("00");
			}
		}

        public bool RetiraPrimeiroCaracter
        {
            get
            {
                // IsChecked is a nullable bool, so this reads its Value and does not treat a null
                // state as false.
                return this.chkRetiraPrimeiroCaracter.IsChecked.Value;
            }
            set
            {
                this.chkRetiraPrimeiroCaracter.IsChecked = value;
            }
        }

        public bool InverteTxRx
        {
            get
            {
                return this.chkInverteTxRx.IsChecked.Value;
            }
            set
            {
                this.chkInverteTxRx.IsChecked = value;
            }
        }

        public bool InverteBinaRamalEfetuada
        {
            get
            {
                return this.chkInverteBinaRamalEfetuada.IsChecked.Value;
            }
            set
            {
                this.chkInverteBinaRamalEfetuada.IsChecked = value;
            }
        }

		public bool InverteBinaRamalRecebida
		{
			get
			{
				return this.chkInverteBinaRamalRecebida.IsChecked.Value;
			}
			set
			{
                this.chkInverteBinaRamalRecebida.IsChecked = value;
			}
		}

        public int? QtdeConsiderarRamalEfetuada
        {
            get
            {
                // A failed numeric check yields null, not 0, so callers can tell an empty or
                // invalid box from a real zero.
                if (UtilValidaCampo.CampoEhNumerico(this.TxtQtdeConsiderarRamalEfetuada.Text) == false)
                    return null;
                return Convert.ToInt32(this.TxtQtdeConsiderarRamalEfetuada.Text);
            }
            set
            {
                // When the value is null, ToString gives an empty string and the box is cleared,
                // which the getter reads back as null.
                this.TxtQtdeConsiderarRamalEfetuada.Text = value.ToString();
            }
        }

        public int? QtdeConsiderarRamalRecebida
        {
            get
            {
                if (UtilValidaCampo.CampoEhNumerico(this.txtQtdeConsiderarRamalRecebida.Text) == false)
                    return null;
                return Convert.ToInt32(this.txtQtdeConsiderarRamalRecebida.Text);
            }
            set
            {
                this.txtQtdeConsiderarRamalRecebida.Text = value.ToString();
            }
        }
    }
}
