using System;
using System.IO;

namespace GeneraPDFA
{
    /// <summary>
    /// lectura de valores de archivos INI
    /// </summary>
    public static class cIniArray
    {
        /// <summary>
        /// Devuelve el valor de la clave en la seccion, o defaultValue si el archivo, la seccion o la clave no existen
        /// </summary>
        public static string IniGet(string fileName, string section, string key, string defaultValue)
        {
            if (!File.Exists(fileName))
                return defaultValue;
            bool inSection = false;
            foreach (string line in File.ReadAllLines(fileName))
            {
                string text = line.Trim();
                int equals = text.IndexOf('=');
                if (text.StartsWith("[") && text.EndsWith("]"))
                    inSection = string.Equals(text.Substring(1, text.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase);
                else if (inSection && equals > 0 && !text.StartsWith(";")
                         && string.Equals(text.Substring(0, equals).Trim(), key, StringComparison.OrdinalIgnoreCase))
                    return text.Substring(equals + 1).Trim();
            }
            return defaultValue;
        }
    }
}
