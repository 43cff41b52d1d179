/*
 * Holds shared constants: two colour strings, an executable name, a tracking port, a recorder
 * address and a recordings folder.
 */
using System;

namespace ElleBex.Contantes
{
    class Constantes
    {
        public const string COR_CINZA = "#FF6D6D6D";
        public const string COR_AZUL = "#FF006699";
        public const string NOME_EXE_TALTALIA = "TALTALIA.exe";

        public const Int32 PORTA_RASTREIO_INBOX = 2000;

        public const String IP_GRAVADOR_EVO_INBOX = "128.0.0.2";
        public const String CAMINHO_GRAVACAO_INBOX = "Gravacoes";
    }
}
