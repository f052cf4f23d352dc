using ADFinder.DBS;
using System.Data;


namespace ADFinder.DBS
{
    /// <summary>
    /// Both overloads have empty bodies and print nothing.
    /// </summary>
    public static class DbsHelper
    {
        public static void PrintDataTable(DataTable dt)
        {
        }

        public static void PrintDataTable(DataTable dt, int startRowIdx, int lastRowIdx)
        {
        }

    }
}
