/*
 * Parses the local column configuration string from AppReg once into an array of items, or parses
 * the built-in default when that gives null. Callers look columns up by name, list the searchable
 * ones and take per-column LIKE wildcards. Save turns the items back into the same string through
 * ToString. One shared instance is created on first use under a lock.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace ADFinder.DBS
{
    /// <summary>
    /// The columns of the local TBL_Users table and how the search window uses them. Kept in
    /// AppReg.LocalDbsTableColumnsInfo as one group a column:
    /// [dbsColName,uiColName,uiColOrder,show,searchable,searchMethod,showInSetting], where the
    /// flags are 0 or 1 and searchMethod is one of FinderRegistry.SiSearchMethod_LookFor_*.
    /// </summary>
    public class LocalDbConfig
    {
        /// <summary>
        /// Fourteen groups of seven fields. For example, "[Phone,Phone,2,1,1,2,1]" parses to
        /// uiColOrder 2, shown, searchable, searchMethod 2 and shown in the settings.
        /// </summary>
        public const string defaultTblColsInfoString =
              "[FirstName,First Name,0,1,1,1,1]"
            + "[LastName,Last Name,1,1,1,1,1]"
            + "[Phone,Phone,2,1,1,2,1]"
            + "[Mobile,Mobile,3,1,1,2,1]"
            + "[Email,Email,4,1,0,1,1]"
            + "[Office,Office,5,1,0,2,1]"
            + "[Department,Department,6,1,0,2,1]"
            + "[Title,Title,7,1,0,2,1]"
            + "[Fax,Fax,8,0,0,2,1]"
            + "[Notes,Notes,9,0,0,2,1]"
            + "[CoreID,Core ID,10,0,0,1,1]"
            + "[EmployeeID,Employee ID,11,0,0,1,1]"
            + "[FirstMidName,First Middle Name,12,0,1,1,0]"
            + "[LastMidName,Last Middle Name,13,0,1,1,0]";

        private static LocalDbConfig m_inst;
        private static readonly object m_lock = new object();

        public TblColumnsConfig tblColumnsConfig;

        /// <summary>Read from AppReg on first use.</summary>
        public static LocalDbConfig Inst
        {
            get
            {
                lock (m_lock)
                {
                    // The check runs inside the lock, so racing threads still get one instance.
                    // Once made, the instance is kept, so later changes to AppReg are not read
                    // again.
                    if (m_inst == null)
                        m_inst = new LocalDbConfig();
                    return m_inst;
                }
            }
        }

        private LocalDbConfig()
        {
            tblColumnsConfig = new TblColumnsConfig(AppReg.Instance.LocalDbsTableColumnsInfo);
        }

        public class TblColumnsConfig
        {
            public class TblColInfoItem
            {
                /// <summary>
                /// Must equal the number of fields in each group, because it is passed to the
                /// parser.
                /// </summary>
                public const int argNumPerElement = 7;
                public string dbsColName;
                public string uiColName;
                public int uiColOrder;
                public bool bShow;
                public bool bSearchable;
                public int searchMethod;
                public bool bShowInSetting;

                /// <summary>The LIKE prefix and suffix of the column's search method.</summary>
                public string preSearchMethod
                {
                    // Contains gives "%" on both sides, so x becomes %x%. Exact gives nothing on
                    // either side. Any other method gives only a trailing "%", so x becomes x%.
                    get { return (searchMethod == FinderRegistry.SiSearchMethod_LookFor_Contains) ? "%" : ""; }
                }

                public string postSearchMethod
                {
                    get { return (searchMethod == FinderRegistry.SiSearchMethod_LookFor_Exact) ? "" : "%"; }
                }
            }

            private readonly TblColInfoItem[] m_items;

            public TblColumnsConfig(string tblColsInfoString)
            {
                string[][] parsed = Reg_Base.ParseString(tblColsInfoString, TblColInfoItem.argNumPerElement);
                // The default string is used only when parsing the stored string gives null.
                if (parsed == null)
                    parsed = Reg_Base.ParseString(defaultTblColsInfoString, TblColInfoItem.argNumPerElement);
                m_items = new TblColInfoItem[parsed.Length];
                for (int i = 0; i < parsed.Length; i++)
                {
                    m_items[i] = new TblColInfoItem();
                    m_items[i].dbsColName = parsed[i][0].Trim();
                    m_items[i].uiColName = parsed[i][1].Trim();
                    // A non-numeric order or method makes Convert.ToInt32 throw. Each flag is true
                    // only for a trimmed "1", and anything else reads as false.
                    m_items[i].uiColOrder = Convert.ToInt32(parsed[i][2]);
                    m_items[i].bShow = parsed[i][3].Trim() == "1";
                    m_items[i].bSearchable = parsed[i][4].Trim() == "1";
                    m_items[i].searchMethod = Convert.ToInt32(parsed[i][5]);
                    m_items[i].bShowInSetting = parsed[i][6].Trim() == "1";
                }
            }

            public TblColInfoItem[] GetList()
            {
                return m_items;
            }

            public int GetListSize()
            {
                return m_items.Length;
            }

            public TblColInfoItem ColItem(string dbsColName)
            {
                // Matches ignoring case and returns the first match, or null when no column has
                // that name.
                foreach (TblColInfoItem item in m_items)
                    if (item.dbsColName.Equals(dbsColName, StringComparison.OrdinalIgnoreCase))
                        return item;
                return null;
            }

            /// <summary>
            /// Keeps the configured order and sets numOfCols to the length of the returned array.
            /// </summary>
            public TblColInfoItem[] GetSearchableColsList(ref int numOfCols)
            {
                List<TblColInfoItem> list = new List<TblColInfoItem>();
                foreach (TblColInfoItem item in m_items)
                    if (item.bSearchable)
                        list.Add(item);
                numOfCols = list.Count;
                return list.ToArray();
            }

            /// <summary>The items in the format the constructor parses.</summary>
            public override string ToString()
            {
                StringBuilder sb = new StringBuilder();
                // Writes flags back as 1 or 0, so a saved string parses back to the same items.
                foreach (TblColInfoItem item in m_items)
                    sb.Append("[" + item.dbsColName + "," + item.uiColName + "," + item.uiColOrder + ","
                        + (item.bShow ? 1 : 0) + "," + (item.bSearchable ? 1 : 0) + "," + item.searchMethod + ","
                        + (item.bShowInSetting ? 1 : 0) + "]");
                return sb.ToString();
            }

            /// <summary>Writes the items back to AppReg.LocalDbsTableColumnsInfo.</summary>
            public void Save()
            {
                // Only AppReg is written; the items already held here are what callers keep using.
                AppReg.Instance.LocalDbsTableColumnsInfo = ToString();
            }
        }
    }
}
