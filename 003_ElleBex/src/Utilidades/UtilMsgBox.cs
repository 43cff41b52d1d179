/*
 * Shows warning and information message boxes under the same "Configurador" caption, each with
 * only an OK button and blocking until the user closes it.
 */
using System.Windows;

namespace ElleBex.Utilidades
{
    /// <summary>
    /// Centraliza as mensagens exibidas ao usuário
    /// </summary>
    class UtilMsgBox
    {
        public static void ExibaMsgAdvertencia(string Msg)
        {
            MessageBox.Show(Msg, "Configurador", MessageBoxButton.OK, MessageBoxImage.Warning);
        }

        public static void ExibaMsgSucesso(string Msg)
        {
            MessageBox.Show(Msg, "Configurador", MessageBoxButton.OK, MessageBoxImage.Information);
        }
    }
}
