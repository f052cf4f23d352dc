/*
 * Keeps a one-row TBL_SyncInfo table inside a given local database file, accessed through Jet OLE
 * DB. LocalDbsInfo reads the row's count and time. SetDbsSyncCompletionInfo creates the table when
 * needed and replaces the row.
 */
using System;
using System.Data;
using System.Data.OleDb;

namespace ADFinder.DBS
{
    /// <summary>
    /// The sync bookkeeping kept inside a local database file: how many rows the last completed
    /// sync wrote, and when.
    /// </summary>
    internal class LocalDbServices
    {
        public class dbsSyncInfoData
        {
            public int dbsTotalNumOfRecords;
            public string dbsLastUpdateTimeDate = string.Empty;
        }

        /// <summary>
        /// The file path; LocalDbHandling turns it into the connection string on every call.
        /// </summary>
        private readonly string m_szLocalDbsName;

        public LocalDbServices(string szLocalDbsName)
        {
            m_szLocalDbsName = szLocalDbsName;
        }

        /// <summary>A file that never completed a sync gives a count of 0.</summary>
        public dbsSyncInfoData LocalDbsInfo
        {
            get
            {
                dbsSyncInfoData info = new dbsSyncInfoData();
                using (OleDbConnection conn = new OleDbConnection(LocalDbHandling.GetConnectString(m_szLocalDbsName)))
                {
                    // The connection opens outside the try, so a missing or unopenable file throws
                    // out of the getter instead of giving a count of 0.
                    conn.Open();
                    OleDbCommand cmd = conn.CreateCommand();
                    cmd.CommandText = "SELECT TOP 1 total_records, last_update FROM TBL_SyncInfo";
                    try
                    {
                        using (OleDbDataReader reader = cmd.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                // When the table exists but has no row, Read is false and the
                                // defaults stand: 0 and an empty string.
                                info.dbsTotalNumOfRecords = Convert.ToInt32(reader.GetValue(0));
                                info.dbsLastUpdateTimeDate = reader.GetValue(1).ToString();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // No TBL_SyncInfo yet: the file never completed a sync.
                        AppLogger.LogMsgInfo3("LocalDbServices.cs: LocalDbsInfo: " + ex.Message);
                    }
                }
                return info;
            }
        }

        public bool SetDbsSyncCompletionInfo(int totalNumOfRecords)
        {
            try
            {
                using (OleDbConnection conn = new OleDbConnection(LocalDbHandling.GetConnectString(m_szLocalDbsName)))
                {
                    conn.Open();
                    OleDbCommand cmd = conn.CreateCommand();
                    try
                    {
                        // The CREATE fails when the table already exists. Any other CREATE failure
                        // is swallowed as well and surfaces only at the DELETE below.
                        cmd.CommandText = "CREATE TABLE TBL_SyncInfo (total_records INTEGER, last_update varchar(40))";
                        cmd.ExecuteNonQuery();
                    }
                    catch
                    {
                        // Already there.
                    }
                    // Clearing before the insert leaves exactly one row, so the reader's TOP 1
                    // gets this sync's values.
                    cmd.CommandText = "DELETE * FROM TBL_SyncInfo";
                    cmd.ExecuteNonQuery();
                    // OLE DB parameters are positional, so they must be added in the order of the
                    // question marks: count first, then time.
                    cmd.CommandText = "INSERT INTO TBL_SyncInfo (total_records, last_update) VALUES (?, ?)";
                    IDbDataParameter count = cmd.CreateParameter();
                    count.Value = totalNumOfRecords;
                    cmd.Parameters.Add(count);
                    IDbDataParameter time = cmd.CreateParameter();
                    // The time is stored as text in the current culture's format, and LocalDbsInfo
                    // returns that text without parsing it.
                    time.Value = DateTime.Now.ToString();
                    cmd.Parameters.Add(time);
                    cmd.ExecuteNonQuery();
                }
                // True only when the DELETE and the INSERT both ran without an exception.
                return true;
            }
            catch (Exception ex)
            {
                AppLogger.LogMsgErr0("LocalDbServices.cs: SetDbsSyncCompletionInfo(): Exception: " + ex.Message);
                // Any failure is logged and reported as false; the file may then hold no row.
                return false;
            }
        }
    }
}
