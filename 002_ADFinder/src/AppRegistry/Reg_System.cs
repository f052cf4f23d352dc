/*
 * Gives typed access to three system settings kept in the base registry class's string and integer
 * tables. SetDefaultValues registers each key with its default, the properties read the table
 * entries, and the setters write through SetKeyValue.
 */
using System;
using System.Collections;
using Microsoft.Win32;

namespace ADFinder.AppRegistry
{
    class Reg_System:Reg_Base 
    {
        public Reg_System(bool bCurrentUser,string regPath, bool bWritable)
            : base(bCurrentUser,regPath, bWritable)
        { 
        }
        public override void SetDefaultValues(Hashtable htCustomerParams)
        {
            AddHashTable(htCustomerParams, hTableStr, "DBS_LOCAL_TBL_COLUMNS_INFO", DBS.LocalDbConfig.defaultTblColsInfoString);
            AddHashTable(htCustomerParams, hTableStr, "DBS_REMOTE_TBL_COLUMNS_INFO", DBS.RemoteDbConfig.defaultSyncTblColsInfoString);

            // The trace level goes into the integer table with default 1, while the two
            // column-info keys take their defaults from the database config classes.
            AddHashTable(htCustomerParams, hTableInt, "LOGGER_TRACE_LEVEL", 1);
        }
        public override void WriteDefaultValuesToRegistry()
        {
            base  .WriteDefaultValuesToRegistry ();                
        }
        public override void LoadValuesFromRegistry()
        {
            base.LoadValuesFromRegistry();
        }
        #region Properties

        public string RemoteDbsTableColumnsInfo
        {
            get { return hTableStr["DBS_REMOTE_TBL_COLUMNS_INFO"].ToString(); }
            set { SetKeyValue("DBS_REMOTE_TBL_COLUMNS_INFO", value); }
        }
        public string LocalDbsTableColumnsInfo
        {
            get { return hTableStr["DBS_LOCAL_TBL_COLUMNS_INFO"].ToString(); }
            set { SetKeyValue("DBS_LOCAL_TBL_COLUMNS_INFO", value); }
        }
        public int LoggerTraceLevel
        { 
            // Convert.ToInt32 turns a missing (null) entry into 0. The string getters above call
            // ToString on the entry, so they need the key present.
            get { return Convert.ToInt32 (hTableInt["LOGGER_TRACE_LEVEL"]); }
            set { SetKeyValue("LOGGER_TRACE_LEVEL", value); }
        }
        #endregion
 
    }
}
