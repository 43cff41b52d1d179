using System;
using System.IO;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace ElleBex.Utilidades
{
    /// <summary>
    /// Carrega imagens do disco nos controles
    /// </summary>
    class UtilImagem
    {
        /// <summary>
        /// A missing file leaves the control without an image.
        /// </summary>
        public static void MostreImagem(Image Controle, string Caminho)
        {
            if (File.Exists(Caminho))
                Controle.Source = new BitmapImage(new Uri(Caminho));
        }
    }
}
