using System;
using System.Collections;

namespace GeneraPDFA
{
    public static class Program
    {
        /// <summary>
        /// Imprime las filas de sueldos y comprobantes de un empleado: GeneraPDFA companyId employeeId
        /// </summary>
        public static void Main(string[] args)
        {
            foreach (Hashtable row in Data.GetPortalEmployeeInformationOtherReport(int.Parse(args[0]), int.Parse(args[1])))
            {
                foreach (DictionaryEntry column in row)
                    Console.WriteLine("{0}: {1}", column.Key, column.Value);
                Console.WriteLine();
            }
        }
    }
}
