/*
 * Checks two field tests: a field is empty when it is blank or only spaces, and numeric when,
 * after trimming, it is a signed whole number.
 */
using Xunit;

namespace ElleBex.Testes
{
    /// <summary>
    /// The field checks every configurator screen validates with.
    /// </summary>
    public class UtilValidaCampoTestes
    {
        [Theory]
        [InlineData("", true)]
        [InlineData("   ", true)]
        [InlineData(" a ", false)]
        public void CampoSoDeEspacosEstaVazio(string Campo, bool Vazio)
        {
            Assert.Equal(Vazio, UtilValidaCampo.CampoEstaVazio(Campo));
        }

        [Theory]
        [InlineData("5100", true)]
        [InlineData(" -7 ", true)]
        [InlineData("3.5", false)]
        [InlineData("99999999999", false)]
        [InlineData("", false)]
        [InlineData("12a", false)]
        public void CampoNumericoEhUmInteiro(string Campo, bool Numerico)
        {
            Assert.Equal(Numerico, UtilValidaCampo.CampoEhNumerico(Campo));
        }
    }
}
