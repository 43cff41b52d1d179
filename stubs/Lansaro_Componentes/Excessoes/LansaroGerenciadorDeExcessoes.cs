// Stand-in for the maker's Lansaro_Componentes: the exception log, Excessoes.log in the data folder.
namespace Lansaro_Componentes.Excessoes
{
    public static class LansaroGerenciadorDeExcessoes
    {
        public static void RegistreExcessao(Exception ex) => RegistreExcessao(ex, string.Empty, string.Empty);

        public static void RegistreExcessao(Exception ex, string Classe, string Metodo)
        {
            try { Dados.AcrescenteLinha("Excessoes.log", (Classe + " " + Metodo).Trim() + " " + ex); }
            catch (IOException) { }
        }
    }
}
