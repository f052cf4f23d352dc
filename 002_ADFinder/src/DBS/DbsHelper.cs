using ADFinder.DBS;
using System.Data;


namespace ADFinder.DBS
{
    /// <summary>
    /// Both PrintDataTable overloads have empty bodies and print nothing.
    /// </summary>
    public static class DbsHelper
    {
        /// <summary>
        /// A value as one CSV field: one holding a comma, a quote or a line break is quoted, its
        /// quotes doubled; DBNull gives an empty field.
        /// </summary>
        public static string CsvField(object value)
        {
            string szValue = value.ToString();
            if (szValue.IndexOfAny(new char[] { ',', '"', '\r', '\n' }) >= 0)
                szValue = "\"" + szValue.Replace("\"", "\"\"") + "\"";
            return szValue;
        }

        public static void PrintDataTable(DataTable dt)
        {
        }

        public static void PrintDataTable(DataTable dt, int startRowIdx, int lastRowIdx)
        {
        }

    }
}
