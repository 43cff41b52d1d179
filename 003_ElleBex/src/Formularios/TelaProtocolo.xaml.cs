/*
 * Configures the protocol number mask and shows a live preview of a sample protocol built from it.
 * The license permission decides whether the activation group or the mask settings can be used,
 * and a successful key validation creates the protocol table. Checkbox changes rebuild the Mascara
 * from the form, and saving exports that Mascara.
 */
using System.Windows;
using System.Windows.Controls;
using ElleBex.Utilidades;
using System;
using System.Text.RegularExpressions;
using Lansaro_Componentes;
using Lansaro_Componentes.Utilidades;
using ElleBex.Objetos;

namespace ElleBex.Formularios
{
    /// <summary>
    /// Lógica interna para TelaProtocolo.xaml
    /// </summary>
    public partial class TelaProtocolo
    {
        private bool permissao;
        public TelaProtocolo()
        {
            this.InitializeComponent();

            try
            {
                // With permission, only the protocol group and the save button are enabled;
                // without it, only the activation group is. A NullReferenceException from the
                // license check disables the protocol group and leaves the rest in their XAML
                // state.
                permissao = UtilLicenca.getPermissao();
                gbAtivacao.IsEnabled = !permissao;
                gbProtocolo.IsEnabled = permissao;
                btSalvar.IsEnabled = permissao;
            }
            catch (NullReferenceException) {
                gbProtocolo.IsEnabled = false;
            }

            // _m is already a new Mascara here, because field initializers run before the
            // constructor body. import fills it from saved settings.
            if (_m.import())
            {
                this.txbNumeroPreDefinido.Text = _m.numeroPreDefinido;
                this.ckbNumeroDoCanal.IsChecked = _m.mostrarNumeroDoCanal;
                this.ckbData.IsChecked = _m.mostrarData;
                this.ckbHora.IsChecked = _m.mostrarHora;
                this.ckbNumeroSequencial.IsChecked = _m.mostrarNumeroSequencial;
                this.ckbDataInvertida.IsChecked = _m.dataInvertida;
                this.ckbHoraInvertida.IsChecked = _m.horaInvertida;
                // The preview uses fixed sample values and the current time.
                Protocolo p = new Protocolo(_m,"000001","001",DateTime.Now);
                protocoloPreVisualizacao.Content = p.montarPreVisualizacao();
            }
            else
            {
                // With no saved mask, the form defaults to date, inverted date and sequential
                // number.
                ckbData.IsChecked = true;
                ckbDataInvertida.IsChecked = true;
                ckbNumeroSequencial.IsChecked = true;
            }
        }
        private Mascara _m = new Mascara();

        private void AtualizePreVisualizacao(object sender, RoutedEventArgs e)
        {
            // The inverted options are usable only while date or hour is shown. An indeterminate
            // (null) check counts as shown.
            if (this.ckbData.IsChecked == false)
                this.ckbDataInvertida.IsEnabled = false;
            else
                this.ckbDataInvertida.IsEnabled = true;
            if (this.ckbHora.IsChecked == false)
                this.ckbHoraInvertida.IsEnabled = false;
            else
                this.ckbHoraInvertida.IsEnabled = true;

            // Save exports this rebuilt _m, so the saved mask reflects the form only after some
            // change has triggered this handler.
            _m = new Mascara(this);
            Protocolo p = new Protocolo(_m,"000001","001",DateTime.Now);
            this.protocoloPreVisualizacao.Content = p.montarPreVisualizacao();
        }

        private void LimpeNumeroPreDefinido(object sender, RoutedEventArgs e)
        {
            this.txbNumeroPreDefinido.Text = "";
            // Opacity values above 1 render as fully opaque.
            this.txbNumeroPreDefinido.Opacity = 100;
        }

        public void btSalvar_Click(object sender, RoutedEventArgs e)
        {
            if(!_m.export())
                this.protocoloPreVisualizacao.Content = "Erro de Exportação!!!";
            else
            {
                MessageBox.Show(
                    "Configurações de Exportação Salvas com sucesso!", "Configuração de Protocolo", MessageBoxButton.OK, MessageBoxImage.Asterisk);

                Close();
            }
        }

        private void btValidar_Click(object sender, RoutedEventArgs e)
        {
            String numHD = txbCnpj.Text;
            // Strips separators: for example, "12.345.678/0001-90" becomes "12345678000190". If
            // validation fails, nothing visible happens.
            numHD = numHD.Replace(" ", "");
            numHD = numHD.Replace(".", "");
            numHD = numHD.Replace("/", "");
            numHD = numHD.Replace("-", "");

            if (UtilLicenca.validar(txbChave.Text, numHD))
            {
                UtilProtocolo.criaTbProtocolo();
                Close();
            }
        }

        private void txbNumeroPreDefinido_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Drops every non-digit: for example, "a1-2" becomes "12". The reassignment fires this
            // handler again, which finds nothing left to remove.
            this.txbNumeroPreDefinido.Text = Regex.Replace(this.txbNumeroPreDefinido.Text, "[^0-9]", "");
        }
    }
}
