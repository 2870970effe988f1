using System.Collections;

namespace GeneraPDFA
{
    public class Data
    {
        /// <summary>
        /// Obtiene la información de sueldos y comprobantes
        /// </summary>
        /// <param name="companyId"></param>
        /// <param name="employeeId"></param>
        /// <returns></returns>
        public static Hashtable[] GetPortalEmployeeInformationOtherReport(int companyId, int employeeId)
        {
            Hashtable[] sqlHt = null;
            string strSql = string.Format("EXECUTE GetPortalEmployeeInformationOtherReport '{0}', '{1}'", companyId, employeeId);
            quarimex.Core.Sql.MsSql.ExecuteQuery(strSql, ref sqlHt, Configuration.ConnectionString);
            return sqlHt;
        }


    }
}
