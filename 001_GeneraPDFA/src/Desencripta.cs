/*
 * Reverses a per-character shift: each character code is lowered by 10, then raised by its 1-based
 * position modulo 3, cycling +1, +2, +0. For example, code 80 at position 2 becomes 72. Empty
 * input returns an empty string.
 */
using Microsoft.VisualBasic;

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
            string psDecrypt = "";
            for (i = 1; i <= Strings.Len(UserPassword); i++)
            {
                j = i % 3;
                k = Strings.Asc(Strings.Mid(UserPassword, i, 1));

                psDecrypt = psDecrypt + Strings.Chr(k - 10 + j);
            }
            return psDecrypt;
        }
    }
}
