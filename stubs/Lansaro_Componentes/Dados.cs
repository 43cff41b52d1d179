// Stand-in for the maker's Lansaro_Componentes: the one data folder where every stand-in
// service keeps its records as plain XML files.
using System.Xml.Serialization;

namespace Lansaro_Componentes
{
    public static class Dados
    {
        public const string VARIAVEL_PASTA = "LANSARO_DADOS";
        static readonly object _Trava = new object();

        /// <summary>LANSARO_DADOS, or the machine-wide application data folder + Lansaro.</summary>
        public static string Pasta()
        {
            string pasta = Environment.GetEnvironmentVariable(VARIAVEL_PASTA);
            if (string.IsNullOrEmpty(pasta))
                pasta = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Lansaro");
            Directory.CreateDirectory(pasta);
            return pasta;
        }

        public static string Arquivo(string nome) => Path.Combine(Pasta(), nome + ".xml");

        /// <summary>The stored value, or default when the file does not exist.</summary>
        public static T Leia<T>(string nome)
        {
            lock (_Trava)
            {
                string arq = Arquivo(nome);
                if (!File.Exists(arq)) return default(T);
                using (var fs = File.OpenRead(arq))
                    return (T)new XmlSerializer(typeof(T)).Deserialize(fs);
            }
        }

        public static List<T> LeiaLista<T>(string nome) => Leia<List<T>>(nome) ?? new List<T>();

        public static void Grave<T>(string nome, T valor)
        {
            lock (_Trava)
            {
                string arq = Arquivo(nome);
                using (var fs = File.Create(arq + ".tmp"))
                    new XmlSerializer(typeof(T)).Serialize(fs, valor);
                File.Move(arq + ".tmp", arq, true);
            }
        }

        public static void Remova(string nome)
        {
            lock (_Trava) File.Delete(Arquivo(nome));
        }

        public static void AcrescenteLinha(string nome, string linha)
        {
            lock (_Trava) File.AppendAllText(Path.Combine(Pasta(), nome), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss ") + linha + Environment.NewLine);
        }
    }
}
