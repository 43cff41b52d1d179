/*
 * Shows a recorder's general information. The constructor builds the controls, stores the
 * RastreioIP and places one UsrInfoGeral for it in stackInfoGrv, and Escape closes the window.
 */
using System.Windows;
using System.Windows.Input;
using Lansaro_Componentes;
using ElleBex.UserControls;

namespace ElleBex.Formularios
{
    /// <summary>
    /// Interaction logic for FrmInfoGrv.xaml
    /// </summary>

    public partial class frmInfoGrv : Window
    {
        #region Atributos
        private RastreioIP _Gravador = null;
        #endregion Atributos

        #region Construtor
        public frmInfoGrv(RastreioIP Gravador)
        {
            InitializeComponent();

            // Gravador must be set before the panel is built, because UsrInfoGeral is created from
            // it.
            this.Gravador = Gravador;
            ColeUserControlInfoGravadorStackPanel();
        }
        #endregion Construtor

        #region Métodos
        private void ColeUserControlInfoGravadorStackPanel()
        {
            UsrInfoGeral UserControlInfoGeral = new UsrInfoGeral(Gravador);

            // Clearing first leaves exactly one info control in the panel.
            stackInfoGrv.Children.Clear();
            stackInfoGrv.Children.Add(UserControlInfoGeral);
        }
        #endregion Métodos

        #region Propriedades
        public RastreioIP Gravador
        {
            get
            {
                return _Gravador;
            }

            set
            {
                _Gravador = value;
            }
        }

        #endregion Propriedades

        #region Trecho modal
        private void Window_KeyDown_1(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
                this.Close();
        }
        #endregion Trecho modal
    }
}
