/*
 * Keeps the application's own settings under one registry key. SetDefaultValues seeds the base
 * class's integer and string tables. The base load then overwrites only those seeded keys with
 * what the key holds. The typed properties read the cached tables and write through the base
 * SetKeyValue to both the registry and the table. The key must be opened through the base
 * RegOpenSubKey or RegCreateSubKey before loading, writing or setting. Defaults must be seeded
 * before loading, because the load skips every registry value whose name is not already in a
 * table.
 */
namespace ADFinder.AppRegistry
{
    using ADFinder;
    using System;
    using System.Collections;
    using System.Windows.Forms;

    internal class Reg_Internal : Reg_Base
    {
        public Reg_Internal(bool bCurrentUser, string regPath, bool bWritable) : base(bCurrentUser, regPath, bWritable)
        {
        }

        /// <summary>
        /// Passes no wildcard to the base load, so registry values whose names are not already in
        /// hTableInt, hTableIntHidden or hTableStr are ignored rather than added.
        /// </summary>
        public override void LoadValuesFromRegistry()
        {
            base.LoadValuesFromRegistry();
        }

        /// <summary>
        /// With a null table, every key gets the literal default below, overwriting any value
        /// already present. With a non-null table, only keys that table contains are copied, as
        /// they are; keys it lacks are left out of the tables. Those missing keys cannot be filled
        /// by the later load, and their integer getters read 0 because Convert.ToInt32 of null is
        /// 0.
        /// </summary>
        public override void SetDefaultValues(Hashtable htCustomerParams)
        {
            base.AddHashTable(htCustomerParams, this.hTableStr, "TRI_USER_DETAILS", "Default");
            // 0x7d0 is 2000.
            base.AddHashTable(htCustomerParams, this.hTableInt, "DBS_AD_REMOTE_DB_TOTAL_ROWS_NUM", 0x7d0);
            // The default is the running application's version, but RegProductVersion reads the
            // registry key rather than this table, so it shows this value only after it has been
            // written out.
            base.AddHashTable(htCustomerParams, this.hTableStr, "REG_PRODUCT_VERSION", Application.ProductVersion);
            base.AddHashTable(htCustomerParams, this.hTableInt, "SYS_ADMIN", 1);
            base.AddHashTable(htCustomerParams, this.hTableInt, "SYS_PERSONAL_INFO_MENU", 1);
            base.AddHashTable(htCustomerParams, this.hTableInt, "AD_GET_ALL_USER_PERSONAL_INFO", 0);
            base.AddHashTable(htCustomerParams, this.hTableStr, "AD_USERNAME_CN", "");
            base.AddHashTable(htCustomerParams, this.hTableStr, "AD_USERNAME_SAMACCOUNTNAME", "");
            base.AddHashTable(htCustomerParams, this.hTableInt, "AD_LOGIN_REQUIRED", 0);
            base.AddHashTable(htCustomerParams, this.hTableInt, "DBS_AD_NUM_ROWS_TO_GET", 250);
            base.AddHashTable(htCustomerParams, this.hTableInt, "DBS_LOCAL_FOREGROUND_IDX", 0);
            base.AddHashTable(htCustomerParams, this.hTableInt, "DBS_USE_RAM_CACHED_DATA_TABLE", 1);
            base.AddHashTable(htCustomerParams, this.hTableInt, "TEXT_TYPING_START_SEARCH_TIMEOUT", 200);
            base.AddHashTable(htCustomerParams, this.hTableInt, "SYNC_PROGRESS_GUI_ANIMATOR", 0);
            base.AddHashTable(htCustomerParams, this.hTableInt, "SYNC_PROGRESS_GUI_BAR", 0);
            base.AddHashTable(htCustomerParams, this.hTableInt, "SYS_LAUNCH_VIA_DESKTOP_ICON", 0);
            base.AddHashTable(htCustomerParams, this.hTableInt, "SYS_FIRST_SEARCH_DONE_FLAG", 0);
            base.AddHashTable(htCustomerParams, this.hTableStr, "SYS_DEFAULT_SEARCH_STRING", "*");
        }

        /// <summary>
        /// Writes every value currently in the integer and string tables. Run after
        /// SetDefaultValues alone, it stores the defaults; run after a load, it writes the loaded
        /// values back unchanged.
        /// </summary>
        public override void WriteDefaultValuesToRegistry()
        {
            base.WriteDefaultValuesToRegistry();
        }

        public string AD_UserName_CN
        {
            get
            {
                // Reads the cached table, so the result is the seeded default or the last loaded
                // or set value, not a fresh registry read.
                return this.hTableStr["AD_USERNAME_CN"].ToString();
            }
            set
            {
                // The string overload of SetKeyValue raises ApplicationException when the registry
                // write fails, and the table then keeps its old value.
                base.SetKeyValue("AD_USERNAME_CN", value.ToString());
            }
        }

        /// <summary>
        /// Stored as 0 or 1. On reading, any non-zero integer counts as true, so a registry value
        /// of 5 reads true.
        /// </summary>
        public bool AD_IsLoginRequired
        {
            get
            {
                return Convert.ToBoolean(this.hTableInt["AD_LOGIN_REQUIRED"]);
            }
            set
            {
                // Convert.ToInt32 turns true into 1 and false into 0 before the integer overload
                // writes it.
                base.SetKeyValue("AD_LOGIN_REQUIRED", Convert.ToInt32(value));
            }
        }

        public string AD_UserName_SAMACCOUNTNAME
        {
            get
            {
                return this.hTableStr["AD_USERNAME_SAMACCOUNTNAME"].ToString();
            }
            set
            {
                base.SetKeyValue("AD_USERNAME_SAMACCOUNTNAME", value.ToString());
            }
        }

        public int DbsAD_NumOfRowsToGet
        {
            get
            {
                return Convert.ToInt32(this.hTableInt["DBS_AD_NUM_ROWS_TO_GET"]);
            }
            set
            {
                // As with every integer setter here, a failed registry write is swallowed and the
                // cached value stays as it was.
                base.SetKeyValue("DBS_AD_NUM_ROWS_TO_GET", value);
            }
        }

        public int DbsAD_RemoteDbTotalRows
        {
            get
            {
                return Convert.ToInt32(this.hTableInt["DBS_AD_REMOTE_DB_TOTAL_ROWS_NUM"]);
            }
            set
            {
                base.SetKeyValue("DBS_AD_REMOTE_DB_TOTAL_ROWS_NUM", value);
            }
        }

        public int DbsUseRamCachedDataTable
        {
            get
            {
                return Convert.ToInt32(this.hTableInt["DBS_USE_RAM_CACHED_DATA_TABLE"]);
            }
            set
            {
                base.SetKeyValue("DBS_USE_RAM_CACHED_DATA_TABLE", value);
            }
        }

        public int IsAdmin
        {
            get
            {
                return Convert.ToInt32(this.hTableInt["SYS_ADMIN"]);
            }
            set
            {
                base.SetKeyValue("SYS_ADMIN", value);
            }
        }

        public int IsGetAllUserInfoFields
        {
            get
            {
                return Convert.ToInt32(this.hTableInt["AD_GET_ALL_USER_PERSONAL_INFO"]);
            }
            set
            {
                base.SetKeyValue("AD_GET_ALL_USER_PERSONAL_INFO", value);
            }
        }

        public int IsPersonalInfoUpdate
        {
            get
            {
                return Convert.ToInt32(this.hTableInt["SYS_PERSONAL_INFO_MENU"]);
            }
            set
            {
                base.SetKeyValue("SYS_PERSONAL_INFO_MENU", value);
            }
        }

        public int LocalDbsForegroundIndex
        {
            get
            {
                // Only 0 and 1 are accepted on reading: a stored 2 or -1 reads as 0.
                int foregroundIndex = Convert.ToInt32(this.hTableInt["DBS_LOCAL_FOREGROUND_IDX"]);
                if ((foregroundIndex < 0) || (foregroundIndex > 1))
                {
                    foregroundIndex = 0;
                }
                return foregroundIndex;
            }
            set
            {
                // The setter does not clamp, so setting 3 stores 3 while the getter still returns
                // 0.
                base.SetKeyValue("DBS_LOCAL_FOREGROUND_IDX", value);
            }
        }

        public string RegProductVersion
        {
            get
            {
                // Unlike the other getters, this reads straight from the open registry key, so it
                // needs m_regKey open and reflects what is stored, not the seeded default.
                return this.m_regKey.GetValue("REG_PRODUCT_VERSION").ToString();
            }
            set
            {
                base.SetKeyValue("REG_PRODUCT_VERSION", value);
            }
        }

        public int SyncProgressGuiAnimator
        {
            get
            {
                return Convert.ToInt32(this.hTableInt["SYNC_PROGRESS_GUI_ANIMATOR"]);
            }
            set
            {
                base.SetKeyValue("SYNC_PROGRESS_GUI_ANIMATOR", value);
            }
        }

        public int SyncProgressGuiBar
        {
            get
            {
                return Convert.ToInt32(this.hTableInt["SYNC_PROGRESS_GUI_BAR"]);
            }
            set
            {
                base.SetKeyValue("SYNC_PROGRESS_GUI_BAR", value);
            }
        }

        public string Sys_DefaultSearchString
        {
            get
            {
                return this.hTableStr["SYS_DEFAULT_SEARCH_STRING"].ToString();
            }
            set
            {
                base.SetKeyValue("SYS_DEFAULT_SEARCH_STRING", value.ToString());
            }
        }

        public bool Sys_IsUserFirstSearchDone
        {
            get
            {
                // Same 0/1 flag scheme as AD_IsLoginRequired: any non-zero stored integer reads as
                // true.
                return Convert.ToBoolean(this.hTableInt["SYS_FIRST_SEARCH_DONE_FLAG"]);
            }
            set
            {
                base.SetKeyValue("SYS_FIRST_SEARCH_DONE_FLAG", Convert.ToInt32(value));
            }
        }

        public int SysLaunchViaDesktopIcon
        {
            get
            {
                return Convert.ToInt32(this.hTableInt["SYS_LAUNCH_VIA_DESKTOP_ICON"]);
            }
            set
            {
                base.SetKeyValue("SYS_LAUNCH_VIA_DESKTOP_ICON", value);
            }
        }

        public int TextTypingStartSearchTimeout
        {
            get
            {
                return Convert.ToInt32(this.hTableInt["TEXT_TYPING_START_SEARCH_TIMEOUT"]);
            }
            set
            {
                base.SetKeyValue("TEXT_TYPING_START_SEARCH_TIMEOUT", value);
            }
        }

        public string TrialUserDetails
        {
            get
            {
                return this.hTableStr["TRI_USER_DETAILS"].ToString();
            }
            set
            {
                // The string overload raises ApplicationException on a failed write, unlike the
                // integer setters above.
                base.SetKeyValue("TRI_USER_DETAILS", value);
            }
        }
    }
}
