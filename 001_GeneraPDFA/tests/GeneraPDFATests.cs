/*
 * Tests the INI reader, the password decoding and the connection string built from Conexion.INI,
 * and runs Program.Main end to end with the Conexion.INI of the build output folder. Tests that
 * need another INI write it to a new temporary folder and make that the current directory. Dispose
 * puts the current directory back after each test.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace GeneraPDFA.Tests
{
    // Every test here reads .\Conexion.INI from the working folder, so they share one class and
    // run one after another. MONO_IOMAP=all lets Mono find the file under that path.
    public class GeneraPDFATests : IDisposable
    {
        /// <summary>
        /// The build output folder, which Dispose and the Main test return to.
        /// </summary>
        private readonly string folder = AppDomain.CurrentDomain.BaseDirectory;

        /// <summary>
        /// xUnit disposes each test's instance after that test, so a temporary folder set as
        /// current directory does not carry over into the next test.
        /// </summary>
        public void Dispose() => Environment.CurrentDirectory = folder;

        // The inverse of Desencripta.DecryptedPassword, to write the INI files of the tests.
        private static string Encrypt(string text) =>
            new string(text.Select((c, i) => (char)(c + 10 - (i + 1) % 3)).ToArray());

        /// <summary>
        /// Lays the connection fields into one fixed-width record, each starting at its fixed
        /// 1-based position; the tests encrypt this record as the Cs value.
        /// </summary>
        private static string Attributes(string server, string userFlag, string login, string password, string database)
        {
            // Spaces fill every gap, so the server given at position 10 lands at index 9, and the
            // record stays 455 characters long while each value fits.
            var text = new string(' ', 455).ToCharArray();
            foreach (var (at, value) in new[] { (1, "SQLSERVER"), (10, server), (125, userFlag), (137, login), (247, password), (356, database) })
                value.CopyTo(0, text, at - 1, value.Length);
            return new string(text);
        }

        private string WriteIni(string content)
        {
            // The GUID in N format gives a new folder on each call, so one test's INI is never
            // read by another.
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "Conexion.INI"), content);
            return dir;
        }

        [Fact]
        public void DecryptedPasswordShiftsEachCharacterByItsPosition()
        {
            Assert.Equal("Portal2026", Desencripta.DecryptedPassword("Yw|}iv;8<?"));
            Assert.Equal("", Desencripta.DecryptedPassword(""));
        }

        [Fact]
        public void IniGetReadsAKeyOfASectionOrGivesTheDefault()
        {
            // Covers a comment line, the same key in another section, section and key names in
            // other case, trimming, and a value that keeps the '=' and ';' that follow the first
            // '='.
            string file = Path.Combine(WriteIni("; comment\r\n[Other]\r\nCs=wrong\r\n[APSICs]\r\n cs = a=b;c \r\n"), "Conexion.INI");
            Assert.Equal("a=b;c", cIniArray.IniGet(file, "apsics", "Cs", "none"));
            Assert.Equal("none", cIniArray.IniGet(file, "APSICs", "Missing", "none"));
            Assert.Equal("none", cIniArray.IniGet(file, "Missing", "Cs", "none"));
            Assert.Equal("none", cIniArray.IniGet(file + ".missing", "APSICs", "Cs", "none"));
        }

        [Fact]
        public void ConnectionStringUsesTheSqlLoginOrTheTrustedFlag()
        {
            // With the flag .F. the login and password are expected in the connection string, and
            // the password is expected as is, even with '=' and ';'.
            Environment.CurrentDirectory = WriteIni("[APSICs]\r\nCs=" + Encrypt(Attributes("db01,1433", ".F.", "portal", "Pa=ss;", "apsic")) + "\r\n");
            Assert.Equal("Data Source=db01,1433;Initial Catalog=apsic;User Id=portal;Password=Pa=ss;;", Configuration.ConnectionString);

            Environment.CurrentDirectory = WriteIni("[APSICs]\r\nCs=" + Encrypt(Attributes("db01", ".T.", "portal", "secret", "apsic")) + "\r\n");
            Assert.Equal("Server=db01;Database=apsic;Trusted_Connection=True;", Configuration.ConnectionString);
        }

        [Fact]
        public void StartPrintsTheRowsOfTheEmployeeAskedFor()
        {
            // Main must read the INI of the build output folder.
            Environment.CurrentDirectory = folder;
            var output = new StringWriter();
            Console.SetOut(output);
            try
            {
                Program.Main(new[] { "1", "2" });
            }
            finally
            {
                // Console keeps the StringWriter otherwise; AutoFlush sends later output straight
                // to standard output.
                Console.SetOut(new StreamWriter(Console.OpenStandardOutput()) { AutoFlush = true });
            }
            Assert.Contains("concept: Sueldo primera quincena", output.ToString());
            Assert.Contains("concept: Sueldo segunda quincena", output.ToString());
            Assert.Contains("salary: 15250.50", output.ToString());
            Assert.DoesNotContain("Honorarios", output.ToString());
            // An employee with no rows is expected to give an empty result.
            Assert.Empty(Data.GetPortalEmployeeInformationOtherReport(1, 99));
        }
    }
}
