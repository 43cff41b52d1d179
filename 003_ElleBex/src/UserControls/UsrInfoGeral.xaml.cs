/*
 * Code-behind for a panel showing one recorder's serial, IP and line count, with a combo of its
 * lines. Each selection asks a controller, created on first use, to show the user of that line,
 * passing the recorder's first line number.
 */
using System.IO;
using System.Windows.Controls;
using Lansaro_Componentes;
using ElleBex.Controladores;

namespace ElleBex.UserControls
{
    /// <summary>
    /// Informações do gravador e o usuário de cada um dos seus canais
    /// </summary>
    public partial class UsrInfoGeral : UserControl
    {
        private RastreioIP _Gravador = null;
        private ControladorDeTelaInformacoesIPEvo _Controlador = null;

        public UsrInfoGeral(RastreioIP Gravador)
        {
            InitializeComponent();
            // Stored before the combo is filled, because selecting the first item below can run
            // the selection handler, which reads NumeroDaPrimeiraLinha from this recorder.
            _Gravador = Gravador;
            UtilImagem.MostreImagem(imgProduto, Path.Combine(UtilDiretorio.ObtenhaDiretorioDeImagensDaApp(), "ip_evo.png"));
            lblSerial.Content = "Serial: " + Gravador.Serial;
            lblIP.Content = "IP: " + Gravador.IPAtualDoGravador;
            lblLinhas.Content = "Linhas: " + Gravador.QuantidadeDeLinhas;
            // Each item is the recorder's own line number; the controller shows the shifted channel.
            for (int Linha = 1; Linha <= Gravador.QuantidadeDeLinhas; Linha++)
                cboCanal.Items.Add(Linha);
            // A recorder with 0 lines leaves the combo empty with nothing selected; with 4 lines
            // the items are 1 to 4 and 1 is selected.
            if (cboCanal.Items.Count > 0)
                cboCanal.SelectedIndex = 0;
        }

        private void cboCanal_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (cboCanal.SelectedItem != null)
                ObtenhaControlador().MostreUsuarioDoCanal((int)cboCanal.SelectedItem, _Gravador.NumeroDaPrimeiraLinha);
        }

        private ControladorDeTelaInformacoesIPEvo ObtenhaControlador()
        {
            if (_Controlador == null)
                _Controlador = new ControladorDeTelaInformacoesIPEvo(this);
            return _Controlador;
        }
    }
}
