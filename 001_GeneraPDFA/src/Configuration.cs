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
                string connectionstringtype = "";
                string connectionstringattributes = "";
                string servername = "";
                string instancename = "";
                string database = "";
                string user = "";
                string password = "";

                connectionstringtype = cIniArray.IniGet(".\\Conexion.INI", "APSICs", "Cs", "").Trim();
                connectionstringattributes = Strings.Trim(Desencripta.DecryptedPassword(connectionstringtype));

                servername = Strings.Trim(Strings.Mid(connectionstringattributes, 10, 100));
                instancename = Strings.Trim(Strings.Mid(connectionstringattributes, 137, 100));
                password = Strings.Trim(Strings.Mid(connectionstringattributes, 247, 100));
                database = Strings.Trim(Strings.Mid(connectionstringattributes, 356, 100));
                user = Strings.Trim(Strings.Mid(connectionstringattributes, 125, 3));

                if ((string.CompareOrdinal(user, ".T.") == 0))
                {

                    return $"Server={servername};Database={database};Trusted_Connection=True;";
                }
                else
                {
                    return $"Data Source={servername};Initial Catalog={database};User Id={instancename};Password={password};";
                }
            }
        }
    }
}
