/*
 * Product control that reacts to the mouse only while its assigned product reports EstaInstalado:
 * hovering shows a hand cursor, leaving restores the default, and a left click passes the product
 * and this control to UtilAbreTela.AbraUserControl. ProdutoLansaro must be assigned before any
 * mouse event, since every handler reads EstaInstalado from it.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Lansaro_Componentes.ObjetosDeNegocio;
using ElleBex.Utilidades;

namespace ElleBex.UserControls
{
    public partial class Produto
    {
        private ProdutoLansaro produto;

        public Produto()
        {
            InitializeComponent();
        }

        public ProdutoLansaro ProdutoLansaro
        {
            get { return produto; }
            set { produto = value; }
        }

        private void UserControl_MouseEnter_1(object sender, MouseEventArgs e)
        {
            if (ProdutoLansaro.EstaInstalado)
                Cursor = Cursors.Hand;
        }

        private void UserControl_MouseLeave_1(object sender, MouseEventArgs e)
        {
            if (ProdutoLansaro.EstaInstalado)
                Cursor = null;
        }

        private void UserControl_MouseLeftButtonDown_1(object sender, MouseButtonEventArgs e)
        {
            if (ProdutoLansaro.EstaInstalado)
                UtilAbreTela.AbraUserControl(ProdutoLansaro, this);
        }
    }
}
