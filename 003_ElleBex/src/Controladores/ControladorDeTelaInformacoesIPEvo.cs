/*
 * Shows the user information for a single telephony channel inside the general-information
 * screen's user stack. UtilUsuarioCanal builds the control from a channel number and a first line,
 * and it replaces whatever the stack held.
 */
using ElleBex.UserControls;
using ElleBex.Utilidades;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using Lansaro_Componentes.Excessoes;


namespace ElleBex.Controladores
{
    internal class ControladorDeTelaInformacoesIPEvo
    {
        #region Atributos de Instancia

        private UsrInfoGeral _Tela = null;

        #endregion

        #region Construtores

        public ControladorDeTelaInformacoesIPEvo() {}

        public ControladorDeTelaInformacoesIPEvo(UsrInfoGeral Tela)
        {
            _Tela = Tela;
        }


        #endregion


        #region Métodos Públicos

        public void MostreUsuarioDoCanal(int Canal, int PrimeiraLinha)
        {

            // Nothing is changed when no control comes back, so the previously shown channel stays
            // visible.
            UsrInfoCanal usersInfo = UtilUsuarioCanal.ObtenhaUserControlInfoCanal(Canal,PrimeiraLinha);
            if (usersInfo != null)
            {
                // The stack is cleared first so it holds at most one channel's control at a time.
                _Tela.StackUsers.Children.Clear();
                _Tela.StackUsers.Children.Add(usersInfo);
            }
        }

        #endregion


    }
}
