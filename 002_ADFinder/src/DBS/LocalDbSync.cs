/*
 * Copies a DataTable of directory records into the local TBL_Users table. The constructor reads
 * from AppReg which naming source rule variables use, then maps each remote AD column name to its
 * variable name. PutRows first passes each row to ProcessRow, where customer rules may reject it
 * or rewrite its values in place. It then builds a positional-parameter INSERT covering every
 * local column, with values truncated to a maximum length. A failed insert is logged and the loop
 * moves on; any other failure rolls the transaction back and returns false.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.DirectoryServices;
using System.Windows.Forms;

using ADFinder.AppRegistry;
using ADFinder.Features;
using ADFinder.Utils;
using Microsoft.Win32;

namespace ADFinder.DBS
{
    internal class LocalDbSync : LocalDb
    {
        /// <summary>
        /// Values match the integer stored in AppReg.Instance.RegExpVarsSource.
        /// </summary>
        enum RegExpVarsSource
        {
            UseLocalDbsColList = 0,
            UseRemoteAdColList = 1
        };

        private RegExpVarsSource m_regExpVarsSource;
        private Dictionary<string, string> m_RemoteLocalColNamesList;

        public LocalDbSync()
        {
            // Only 0 selects local names; any other registry value selects remote AD names.
            if (AppReg.Instance.RegExpVarsSource == (int)RegExpVarsSource.UseLocalDbsColList) m_regExpVarsSource = RegExpVarsSource.UseLocalDbsColList;
            else m_regExpVarsSource = RegExpVarsSource.UseRemoteAdColList;
            // Must run after m_regExpVarsSource is set, because the map values depend on it.
            UpdateRemoteLocalColNamesList();
        }

        //
        // For example: "revision" remote_colName is equal to "revision" local col name.
        // But in AD it may be called differently, so we need different reg-exp for both.
        // This function is to initialize the list of AD names vs. local names.
        // 
        private void UpdateRemoteLocalColNamesList()
        {
            if (m_RemoteLocalColNamesList != null) {
                return;
            }
            m_RemoteLocalColNamesList = new Dictionary<string, string>();
            RemoteDbConfig.TblColumnsConfig.TblColInfoItem[] remoteTblColInfoList = RemoteDbConfig.Inst.tblColumnsConfig.GetList();
            string sAdName;
            string sLocalDbsName;
            for (int j = 0; j < remoteTblColInfoList.Length; j++)
            {
                sAdName = remoteTblColInfoList[j].ad_dbsColName;
                if (m_regExpVarsSource == RegExpVarsSource.UseRemoteAdColList)
                    sLocalDbsName = sAdName;
                else sLocalDbsName = remoteTblColInfoList[j].local_dbsColName;
                // For an AD column "sn" whose local name is "LastName", remote mode maps sn to sn
                // and local mode maps sn to LastName. A repeated AD name keeps the last entry.
                m_RemoteLocalColNamesList[sAdName] = sLocalDbsName;
            }
        }
        /// <summary>
        /// Only disposing set to true does anything; false returns without closing.
        /// </summary>
        public void Close(bool disposing)
        {
            if (disposing)
            {
                Dispose(disposing);
                return;
            }
            return;
        }

        public bool Open()
        {
            // A null database name short-circuits to false before the base Open is called.
            return ((null != m_szLocalDbsName) && Open(m_szLocalDbsName, true, true, true));
        }

        public bool PutRows(DataTable dataTable)
        {
            bool bRetVal = true;

            try
            {
                // An empty table returns false without touching the database.
                if (dataTable.Rows.Count == 0) return false;

                RemoteDbConfig.TblColumnsConfig remoteTblColInfo = RemoteDbConfig.Inst.tblColumnsConfig;
                RemoteDbConfig.TblColumnsConfig.TblColInfoItem[] remoteTblColInfoList = remoteTblColInfo.GetList();
                LocalDbConfig.TblColumnsConfig.TblColInfoItem[] localTblColInfoList = LocalDbConfig.Inst.tblColumnsConfig.GetList();

                DbsHelper.PrintDataTable(dataTable, 1, 25);

                string szLocalCol = String.Empty, szData = String.Empty;
                AppLogger.LogMsgInfo3("LocalDbSync:PutRows() *** seq #1");
                for (int r = 0; r < dataTable.Rows.Count; r++)
                {
                    // ProcessRow may rewrite this row in place before its values are read, and
                    // rows it rejects get no INSERT.
                    if (!ProcessRow(ref dataTable, r, remoteTblColInfoList, m_regExpVarsSource))
                        continue;

                    m_cmd.Parameters.Clear();
                    string szSql = "INSERT into TBL_Users (";
                    string szVals = ") values(";
                    // Every local column adds one "?" marker and one parameter in the same order,
                    // since the markers are matched by position.
                    for (int i = 0; i < localTblColInfoList.Length; i++)
                    {
                        szLocalCol = localTblColInfoList[i].dbsColName;
                        // Stays 255 unless the value comes through the AD-name lookup and that
                        // column has a configured colMaxwidth.
                        int FieldMaxLen = 255;
                        szData = "";
                        // Lookup order: a column with the local name first, then the mapped AD
                        // name. If neither exists, an empty string is inserted.
                        if (dataTable.Columns.Contains(szLocalCol))
                        {
                            szData = dataTable.Rows[r][szLocalCol].ToString();
                        }
                        else
                        {
                            string szColName = remoteTblColInfo.RemoteAdDbsColName(szLocalCol);
                            if ((szColName != null) && (dataTable.Columns.Contains(szColName)))
                            {
                                szData = dataTable.Rows[r][szColName].ToString();
                                if (remoteTblColInfo.ColItem(szColName) != null)
                                    FieldMaxLen = remoteTblColInfo.ColItem(szColName).colMaxwidth;
                            }
                        }
                        // These two columns are overwritten with the second word of the first or
                        // last name. For example "Mary Ann" gives "Ann", and a single word gives
                        // "". If no name column exists, the value from the earlier lookup stays.
                        if (szLocalCol.Equals("FirstMidName"))
                        {
                            if (dataTable.Columns.Contains("FirstName")) szData = GetArg(dataTable.Rows[r]["FirstName"].ToString(), 2);
                            else if (dataTable.Columns.Contains("givenName")) szData = GetArg(dataTable.Rows[r]["givenName"].ToString(), 2);
                        }
                        else if (szLocalCol.Equals("LastMidName"))
                        {
                            if (dataTable.Columns.Contains("LastName")) szData = GetArg(dataTable.Rows[r]["LastName"].ToString(), 2);
                            else if (dataTable.Columns.Contains("sn")) szData = GetArg(dataTable.Rows[r]["sn"].ToString(), 2);
                        }
                        szSql += szLocalCol + ",";
                        szVals += "?,";
                        IDbDataParameter param = m_cmd.CreateParameter();
                        param.Value = ValidateRowValue(FieldMaxLen, szData);
                        m_cmd.Parameters.Add(param);
                    }
                    // Drops the trailing commas, giving for example "INSERT into TBL_Users (A,B)
                    // values(?,?)".
                    szSql = szSql.TrimEnd(new char[] { ',' });
                    szVals = szVals.Remove(szVals.Length - 1);
                    m_cmd.CommandText = szSql + szVals + ")";

                    // A failing row is logged with its SQL and the loop continues; parameters are
                    // cleared either way.
                    try
                    {
                        m_cmd.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        AppLogger.LogMsgErr1("LocalDbSync PutDataTable failed.\r\n" + "m_cmd.CommandText:" + m_cmd.CommandText + "\r\n" + ex.ToString());
                    }
                    finally
                    {
                        m_cmd.Parameters.Clear();
                    }
                }
                AppLogger.LogMsgInfo3("LocalDbSync:PutRows() *** seq #2");
            }
            catch (Exception ex)
            {
                // Reached for failures outside the per-row insert, including a null table.
                TransRollback();
                bRetVal = false;
                AppLogger.LogMsgErr0("LocalDbSync PutRows DataTable failed-111.\r\n" + ex.ToString());
            }

            return bRetVal;
        }

        //
        // Should return false if row needs to be avoided from table
        //
        private bool ProcessRow(ref DataTable dt, int r, RemoteDbConfig.TblColumnsConfig.TblColInfoItem[] colInfoList, RegExpVarsSource regExpSource)
        {
            // Keeps every row when no rule processing is required. Any exception while applying
            // rules drops the row, logged, instead of stopping the sync.
            bool bRetVal = true;

            if (AppRegExpression.IsRegExpProcessRequired)
            {
                Dictionary<string, string> hashVars = new Dictionary<string, string>();
                string szKeyName = String.Empty;

                // First, add an initial set of variables to vars-hash, and only then call ApplyCustomerRules
                try
                {
                    {
                        // Seeds the variables with this row's values, keyed by the mapped names
                        // and only for columns present in the table.
                        foreach (string szAdName in m_RemoteLocalColNamesList.Keys)
                        {
                            szKeyName = m_RemoteLocalColNamesList[szAdName];
                            if (dt.Columns.Contains(szAdName))
                                hashVars[szKeyName] = dt.Rows[r][szAdName].ToString();
                        }
                    }

                    RegExpression.eRegExpCommand cmd = RegExpression.eRegExpCommand.CMD_NONE;
                    // The rules may edit hashVars and set cmd; the return value tells whether
                    // values were replaced.
                    bool bReplaceVars = AppRegExpression.ApplyCustomerRulesOnRow(ref hashVars, ref cmd);
                    // CMD_REJECT_RECORD drops the row even when the rules also replaced values.
                    if (cmd == RegExpression.eRegExpCommand.CMD_REJECT_RECORD)
                    {
                        bRetVal = false;
                    }
                    else if (bReplaceVars)
                    {
                        // Update the data-table row
                        foreach (string szAdName in m_RemoteLocalColNamesList.Keys)
                        {
                            szKeyName = m_RemoteLocalColNamesList[szAdName];
                            // As in the read loop, mapped columns missing from the table are left
                            // out.
                            if (dt.Columns.Contains(szAdName))
                                dt.Rows[r][szAdName] = hashVars[szKeyName];
                        }
                        // Marks the edits as accepted, so the row's state returns to Unchanged.
                        dt.Rows[r].AcceptChanges();
                    }
                }
                catch (Exception ex)
                {
                    bRetVal = false;
                    AppLogger.LogMsgErr0("LocalDbSync.cs: ProcessRow() row " + r + " left out: " + ex.Message);
                }
            }
            return bRetVal;
        }

        /// <summary>
        /// Returns the 1-based argNum-th word after splitting on spaces and hyphens with empty
        /// pieces dropped. For example " Anne-Marie Lee", 2 gives "Marie"; too few words give "".
        /// </summary>
        private string GetArg(string str, int argNum)
        {
            // delimiter
            string[] splitList = new string[2];
            splitList[0] = " ";
            splitList[1] = "-";

            string[] resList = str.Trim().Split(splitList, StringSplitOptions.RemoveEmptyEntries);
            if (resList.Length >= argNum)
                return resList[argNum-1];
            return "";
        }

        /// <summary>
        /// Longer values are cut to their first FieldMaxLen characters, so 300 characters with the
        /// default limit keep 255.
        /// </summary>
        private string ValidateRowValue(int FieldMaxLen, string szValue)
        {
            if (szValue.Length > FieldMaxLen)
            {
                szValue = szValue.Remove(FieldMaxLen);
            }
            return szValue;
        }
    }
}
