using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace GeneraPDFA
{
    public class Desencripta
    {
        /// <summary>
        /// Desencripta la clave de conexion
        /// </summary>
        /// <param name="UserPassword"></param>
        /// <returns></returns>
        public static string DecryptedPassword(string UserPassword)
        {
            int i, j, k;
            string psDecrypt;
            string psPassword = "";
            psDecrypt = "";
            psPassword = UserPassword;
            psDecrypt = "";
            int NCon_10 = 1;
            int NCon_11 = Strings.Len(psPassword);
            for (i = NCon_10; i <= NCon_11; i++)
            {
                j = i % 3;
                k = Strings.Asc(Strings.Mid(psPassword, i, 1));

                psDecrypt = psDecrypt + Conversions.ToString(Strings.Chr(checked(k - 10 + j)));
            }
            return psDecrypt;
        }
    }
}
