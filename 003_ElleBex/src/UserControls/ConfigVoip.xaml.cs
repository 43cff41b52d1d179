/*
 * WPF panel for VoIP setup: the activation key, the extension count and the list of extensions to
 * save, with add and remove buttons. All loading, saving, adding and removing is handed to one
 * controller, which receives this control and works through its public properties. The controller
 * is created on first use and reused, and the constructor loads the settings through it right
 * away. PodeAddRamal decides whether the add and remove labels respond to clicks and show a hand
 * cursor.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;

using System.Windows.Controls;
using System.Windows.Documents;


namespace ElleBex.UserControls
{
    public partial class ConfigVoip :System.Windows.Controls.UserControl
    {
        private bool _PodeAddRamal;
        private bool _ehPrimeiraAtivacao = true;

        /// <summary>
        /// Holds the grid's source, and the getter hands out this same instance.
        /// </summary>
        List<Lansaro_Componentes.RamalVoip> _RamaisParaGravacao = new List<Lansaro_Componentes.RamalVoip>();

        ElleBex.Controladores.ControladorDeTelaConfigVoip _ControladorVoip = null;


        #region Construtores e metodos de inicializacao
        public ConfigVoip()
        {
            // The named controls must exist before the controller loads settings into this
            // control.
            InitializeComponent();

            ObtenhaControlador().CarregueConfiguracoes();
        }
        #endregion


        #region Metodos Publicos
        public string ChaveAtivacao
        {
            get
            {
                return this.txtAtivacao.Text;
            }
            set
            {
                this.txtAtivacao.Text = value;
            }
        }

        public string QtdeRamais
        {
            get
            {
                return this.txtQtdeRamais.Text;
            }
            set
            {
                this.txtQtdeRamais.Text = value;
            }
        }

        /// <summary>
        /// Starts as true, and nothing in this class changes it.
        /// </summary>
        public bool ehPrimeiraAtivacao
        {
            get
            {
                return _ehPrimeiraAtivacao;
            }
            set
            {
                _ehPrimeiraAtivacao = value;
            }
        }

        public bool PodeAddRamal
        {
            get
            {
                return _PodeAddRamal;
            }
            set
            {
                _PodeAddRamal = value;
            }
        }

        public List<Lansaro_Componentes.RamalVoip> RamaisParaGravacao
        {
            get
            {
                return _RamaisParaGravacao;
            }
            set
            {
                _RamaisParaGravacao = value;
                
                // Clearing the DataContext before setting it makes the grid rebind even when the
                // same list instance is assigned again after its items changed.
                this.grdRamais.DataContext = null;
                this.grdRamais.DataContext = value;
            }
        }

        public bool SalveConfigVoip()
        {
            // Returns the controller's bool result without checking it here.
            return ObtenhaControlador().SalveConfiguracoes();
        }

        public string RamalParaAdd
        {
            get
            {
                // Raw text from the box, not validated here.
                return txtRamal.Text;
            }
        }
        #endregion

        #region Tratamento dos eventos de controles da tela
        private void lblAdd_MouseEnter(object sender, MouseEventArgs e)
        {
            if (PodeAddRamal == true)
                this.Cursor = Cursors.Hand;
        }

        private void lblAdd_MouseLeave(object sender, MouseEventArgs e)
        {
            // Resets the cursor unconditionally, so it also clears any hand cursor left from
            // before PodeAddRamal became false.
            this.Cursor = null;
        }

        private void lblAdd_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (PodeAddRamal == true)
                ObtenhaControlador().AddRamal();
        }

        private void lblRemover_MouseEnter(object sender, MouseEventArgs e)
        {
            if (PodeAddRamal == true)
                this.Cursor = Cursors.Hand;
        }

        private void lblRemover_MouseLeave(object sender, MouseEventArgs e)
        {
            this.Cursor = null;
        }

        private void lblRemover_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (PodeAddRamal == true)
                ObtenhaControlador().RemovaRamal();
        }
        #endregion


        #region Metodos privados
        private Controladores.ControladorDeTelaConfigVoip ObtenhaControlador()
        {
            // Created lazily so the constructor and the event handlers all share one controller,
            // and any state it keeps, for the life of this control.
            if (_ControladorVoip == null)
                _ControladorVoip = new Controladores.ControladorDeTelaConfigVoip(this);

            return _ControladorVoip;
        }
        #endregion
    }
}
