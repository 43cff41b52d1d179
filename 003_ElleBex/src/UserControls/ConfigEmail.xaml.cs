/*
 * WPF control for editing email settings: sender, SMTP server, port, password, a recipient being
 * typed, and a grid of recipients. The string properties read and write the text boxes directly.
 * Loading, saving, adding and removing recipients and the default button are all passed to one
 * controller, which receives this control and works through these properties. The controller is
 * created on first use. Assigning ListaDestinatarios is the step that refreshes the grid.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using Lansaro_Componentes.ObjetosDeNegocio;
using ElleBex.Controladores;

namespace ElleBex.UserControls
{
    /// <summary>
    /// Interaction logic for ConfigEmail.xaml
    /// </summary>
    public partial class ConfigEmail : UserControl
    {

        /// <summary>
        /// Backs the recipient grid. Changing this list in place does not redraw the grid, because
        /// only the ListaDestinatarios setter rebinds it.
        /// </summary>
        private List<Destinatario> _ListaDestinatario = new List<Destinatario>();

        private UIElement _TelaEmConfiguracao = null;

        private ControladorDeTelaDeConfiguracaoDeEmail _Controlador = null;

        public ConfigEmail()
        {
            InitializeComponent();
        }

        public String Remetente {
            get { return this.txtRemetente.Text; }
            set { this.txtRemetente.Text = value;}
        }

        public String Smtp {
            get { return this.txtSmtp.Text; }
            set { this.txtSmtp.Text = value; }
        }

        public String Porta
        {
            get { return this.txtPorta.Text; }
            set { this.txtPorta.Text = value; }
        }

        public String Senha
        {
            // A PasswordBox holds its content in Password, not Text.
            get { return this.txtPassWord.Password; }
            set { this.txtPassWord.Password = value; }
        }

        public String DestinatarioInformado
        {
            get { return this.txtDestinatario.Text; }
            set { this.txtDestinatario.Text = value; }
        }

        public List<Destinatario> ListaDestinatarios
        {
            get { return this._ListaDestinatario; }
            set { 
                this._ListaDestinatario = value;
                // Rebinding here keeps the grid in step with the list that was just assigned.
                this.CarregaGridDestinatario();
            }
        }

        public void CarregueConfiguracoes(){
            this.ObtenhaControlador().CarregueConfiguracoes();
        }

        public Boolean SalveConfiguracaoDeEmail(){
            return this.ObtenhaControlador().SalveConfiguracaoDeEmail();
        }

        private void CarregaGridDestinatario(){
            // Clearing DataContext first makes WPF rebind even when the same list instance is
            // assigned again, so edits made to it show up.
            this.grdDestinatario.DataContext = null;
            this.grdDestinatario.DataContext = this.ListaDestinatarios;
        }

        public UIElement TelaEmConfiguracao
        {
            get { return this._TelaEmConfiguracao; }
            set { this._TelaEmConfiguracao = value; }
        }

        private void lblRemover_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {

            // Passes the selected row's position, which is -1 when no row is selected.
            this.ObtenhaControlador().RemovaDestinatario(this.grdDestinatario.SelectedIndex);
        }

        private void lblAdd_MouseEnter_1(object sender, MouseEventArgs e)
        {
            this.Cursor = Cursors.Hand;
        }

        private void lblAdd_MouseLeave_1(object sender, MouseEventArgs e)
        {
            // A null cursor goes back to the one inherited from the parent.
            this.Cursor = null;
        }

        private void lblAdd_MouseLeftButtonDown_1(object sender, MouseButtonEventArgs e)
        {
            this.ObtenhaControlador().AddDestinatario();
        }

        /// <summary>
        /// Every handler uses this single controller, created on the first call.
        /// </summary>
        private ControladorDeTelaDeConfiguracaoDeEmail ObtenhaControlador(){

            if (this._Controlador == null)
            {
                this._Controlador = new ControladorDeTelaDeConfiguracaoDeEmail(this);
            }
        
            return this._Controlador;
        
        }

        private void btoPadrao_Click(object sender, RoutedEventArgs e)
        {
            // The enabled state of the port box picks the action: enabled loads the default
            // settings, disabled turns the notification fields back on.
            if (this.txtPorta.IsEnabled)
            {
                this.ObtenhaControlador().CarregaTelaConfigEmailPadrao();
            }
            else
            {
                this.ObtenhaControlador().HabilitaTxtConfigNotificacoes();
            }
        }
    }
}
