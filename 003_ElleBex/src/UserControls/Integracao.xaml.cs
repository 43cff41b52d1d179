/*
 * Code-behind for a WPF panel that lists the integration servers of the product being configured.
 * The address and port text boxes and the server grid are exposed as properties. Loading, saving,
 * adding and removing are all passed to one controller, created on first use and given this panel.
 * The grid shows whatever list was last assigned to ListaDeServidores.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Lansaro_Componentes;
using ElleBex.Controladores;

namespace ElleBex.UserControls
{
    /// <summary>
    /// Servidores de destino das mensagens de integração do produto em configuração
    /// </summary>
    public partial class Integracao : UserControl
    {
        /// <summary>
        /// Starts as an empty list, so the getter returns a list even before any list is assigned.
        /// </summary>
        private List<ConfiguracaoServidorDeIntegracao> _ListaDeServidores = new List<ConfiguracaoServidorDeIntegracao>();
        private UIElement _TelaEmConfiguracao = null;
        private ControladorDeTelaDeIntegracao _Controlador = null;

        public Integracao()
        {
            InitializeComponent();
        }

        public String IPServidor
        {
            get { return this.txtEndSupervisao.Text; }
            set { this.txtEndSupervisao.Text = value; }
        }

        public String PortaServidor
        {
            get { return this.txtPortaSup.Text; }
            set { this.txtPortaSup.Text = value; }
        }

        public int IndiceDaGrid
        {
            // WPF gives -1 here when no row of the grid is selected.
            get { return this.grdServidores.SelectedIndex; }
        }

        public List<ConfiguracaoServidorDeIntegracao> ListaDeServidores
        {
            get { return this._ListaDeServidores; }
            set
            {
                this._ListaDeServidores = value;
                // Clearing the DataContext first makes WPF register a change even when the same
                // list instance is assigned again, so the grid rebinds and shows rows added to or
                // removed from that list.
                this.grdServidores.DataContext = null;
                this.grdServidores.DataContext = this._ListaDeServidores;
            }
        }

        public UIElement TelaEmConfiguracao
        {
            get { return this._TelaEmConfiguracao; }
            set { this._TelaEmConfiguracao = value; }
        }

        public void CarregueConfiguracoes()
        {
            this.ObtenhaControlador().CarregueConfiguracoesDeIntegracao();
        }

        public void SalveConfiguracaoDeIntegracao()
        {
            this.ObtenhaControlador().SalveConfiguracaoDeIntegracao();
        }

        private void lblAdd_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            this.ObtenhaControlador().AddServidor();
        }

        private void lblRemover_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            this.ObtenhaControlador().RemovaServidor();
        }

        private void lblAdd_MouseEnter(object sender, MouseEventArgs e)
        {
            // Sets the cursor of the whole panel, not just the label; setting null on leave lets
            // it fall back to the inherited cursor.
            this.Cursor = Cursors.Hand;
        }

        private void lblAdd_MouseLeave(object sender, MouseEventArgs e)
        {
            this.Cursor = null;
        }

        /// <summary>
        /// Keeps one controller per panel after the first call, so every handler and public method
        /// works through the same instance and whatever state it holds.
        /// </summary>
        private ControladorDeTelaDeIntegracao ObtenhaControlador()
        {
            if (this._Controlador == null)
                this._Controlador = new ControladorDeTelaDeIntegracao(this);
            return this._Controlador;
        }
    }
}
