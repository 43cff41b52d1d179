/*
 * Shows one debug reading as a row of labels, each set through a write-only property that formats
 * or labels its value.
 */
namespace ElleBex.UserControls {
    
    
    /// <summary>
    /// Debug
    /// </summary>
    public partial class Debug : System.Windows.Controls.UserControl {

        public Debug()
        {
            InitializeComponent();
        }

        public System.DateTime Hora
        {
            set
            {
                // Time of day only, 24-hour, with seconds: 14:05:09 shows as "14:05:09".
                lblHora.Content = value.ToString("HH:mm:ss");
            }
        }

        public string Status
        {
            set
            {
                // This setter and the ones below put a fixed caption before the value; a null
                // value is joined as empty text, leaving only the caption.
                lblStatus.Content = "Status: " + value;
            }
        }

        public string Bina
        {
            set
            {
                lblBina.Content = "Bina: " + value;
            }
        }

        public string ValorPino
        {
            set
            {
                lblPino.Content = "Valor pino: " + value;
            }
        }

        public string ValorEmUsoFlash
        {
            set
            {
                lblEmUsoFlash.Content = "Em uso flash: " + value;
            }
        }

        public string ValorSemUsoFlash
        {
            set
            {
                lblSemUsoFlash.Content = "Sem uso flash: " + value;
            }
        }
    }
}
