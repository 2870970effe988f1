/*
 * Builds a SQL Server connection string on every read by taking the encoded "Cs" value from the
 * APSICs section of Conexion.INI, decoding it with Desencripta.DecryptedPassword and slicing
 * fixed-width fields out of the result. Fields are taken at fixed 1-based positions, so the
 * decoded text must keep that layout. A text too short for a field gives an empty value rather
 * than an error.
 */
using Microsoft.VisualBasic;
using System;

namespace GeneraPDFA
{
    /// <summary>
    /// clase para poder manejar las cadenas de conexion
    /// </summary>
    public class Configuration
    {
        protected internal static string ConnectionString
        {
            get
            {
                string encryptedconnectionstring = "";
                string connectionstringattributes = "";
                string servername = "";
                string userid = "";
                string database = "";
                string trustedconnection = "";
                string password = "";

                encryptedconnectionstring = cIniArray.IniGet(".\\Conexion.INI", "APSICs", "Cs", "").Trim();
                connectionstringattributes = Strings.Trim(Desencripta.DecryptedPassword(encryptedconnectionstring));

                servername = Strings.Trim(Strings.Mid(connectionstringattributes, 10, 100));
                userid = Strings.Trim(Strings.Mid(connectionstringattributes, 137, 100));
                password = Strings.Trim(Strings.Mid(connectionstringattributes, 247, 100));
                database = Strings.Trim(Strings.Mid(connectionstringattributes, 356, 100));
                trustedconnection = Strings.Trim(Strings.Mid(connectionstringattributes, 125, 3));

                // Only an exact, case-sensitive ".T." in the three characters from position 125
                // selects Windows authentication. Any other value, including empty, builds a user
                // and password login.
                if (string.CompareOrdinal(trustedconnection, ".T.") == 0)
                {

                    return $"Server={servername};Database={database};Trusted_Connection=True;";
                }
                else
                {
                    return $"Data Source={servername};Initial Catalog={database};User Id={userid};Password={password};";
                }
            }
        }
    }
}
