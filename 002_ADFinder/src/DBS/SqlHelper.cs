/*
 * Builds a CREATE TABLE statement from column descriptions and runs it through OleDb or SqlClient,
 * whichever provider was fixed in the constructor. Every column is created as varchar of its
 * width, and the optional identity id column comes first. An exception while building or running
 * the statement is logged and reported as 0.
 */
using System;

using System.Data.OleDb;

namespace ADFinder.DBS
{
    class SqlHelper
    {
        public enum eDbsProvider { OleDbClient, SqlClient };

        public enum eColtype { Text,Int};
        public struct TableColInfo
        {
            public string colName;
            public eColtype colType;
            public int colWidth;
            public bool primaryKey;
        }

        private eDbsProvider m_dbsProvider;

        public SqlHelper(eDbsProvider dbsProvider)
        {
            m_dbsProvider = dbsProvider;
        }

        /// <summary>
        /// The result is ExecuteNonQuery's value, or 0 after a logged exception or when the
        /// provider matches neither branch.
        /// </summary>
        public int CreateTable(string dbsConnString,string szSqlTableName, TableColInfo[] dtColsInfoList,bool bIsAutoIncColumn)
        {
            int iReturn = 0;
            try
            {
                string SQL = SQL_CreateTable(szSqlTableName, dtColsInfoList,bIsAutoIncColumn);
                if (m_dbsProvider == eDbsProvider.OleDbClient)
                {
                    using (OleDbConnection con = new OleDbConnection(dbsConnString))
                    {
                        con.Open();
                        OleDbCommand cmd = new OleDbCommand(SQL, con);
                        iReturn = cmd.ExecuteNonQuery();
                        con.Close();
                    }
                }
                else if (m_dbsProvider == eDbsProvider.SqlClient)
                {
                    using (System.Data.SqlClient.SqlConnection con = new System.Data.SqlClient.SqlConnection(dbsConnString))
                    {
                        con.Open();
                        System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand(SQL, con);
                        iReturn = cmd.ExecuteNonQuery();
                        con.Close();
                    }
                }
            }
            catch (Exception e)
            {
                AppLogger.LogMsgErr0("SqlHelper.cs: CreateTable(): Exception: " + e.Message);
                iReturn = 0;
            }
            return iReturn;
        }
        public string SQL_CreateTable(string tableName, TableColInfo[] dtColsInfoList, bool bIsAutoIncreament)
        {
            string SQL = "CREATE TABLE " + QuoteIdentifier(tableName) + " (\n";

            if (bIsAutoIncreament)
                SQL += "id INT IDENTITY(1,1) NOT NULL,\n";

            foreach (TableColInfo dc in dtColsInfoList)
                SQL += QuoteIdentifier(dc.colName) + " varchar(" + dc.colWidth + "),\n";

            // This trims the last column's trailing comma and newline. For example, table T with
            // column Name of width 50 becomes "CREATE TABLE [T] (\n[Name] varchar(50)\n)".
            SQL = SQL.TrimEnd(new char[] { ',', '\n' }) + "\n";
            SQL += ")";
            return SQL;
        }

        /// <summary>
        /// Wraps a name in brackets and doubles any ] inside it, so a]b becomes [a]]b]. Null,
        /// empty, or already bracketed names pass through unchanged.
        /// </summary>
        private static string QuoteIdentifier(string name)
        {
            if (string.IsNullOrEmpty(name) || (name.StartsWith("[") && name.EndsWith("]")))
                return name;
            return "[" + name.Replace("]", "]]") + "]";
        }
    }
}
