/*
 * Parses the sync's attribute list from AppReg once into an array of items, or parses the built-in
 * default when that gives null. Each item links a directory attribute to a local column. Callers
 * look an item up by attribute name, or the attribute by local column name. One shared instance is
 * created on first use under a lock.
 */
using System;
using System.Collections.Generic;

namespace ADFinder.DBS
{
    /// <summary>
    /// The directory attributes a sync reads, and the local column each goes to. Kept in
    /// AppReg.RemoteDbsTableColumnsInfo as one group an attribute: [adName,localName,maxWidth,flag];
    /// a local name of '' marks an attribute read only by the sync's row filters.
    /// </summary>
    public class RemoteDbConfig
    {
        /// <summary>
        /// Fifteen groups. For example, "[sn,LastName,70,0]" gives attribute sn, local column
        /// LastName, width 70 and flag false. The last three groups have the local name '' and so
        /// fill no column.
        /// </summary>
        public const string defaultSyncTblColsInfoString =
              "[givenName,FirstName,70,0]"
            + "[sn,LastName,70,0]"
            + "[telephoneNumber,Phone,40,0]"
            + "[mobile,Mobile,40,0]"
            + "[facsimileTelephoneNumber,Fax,40,0]"
            + "[mail,Email,80,0]"
            + "[physicalDeliveryOfficeName,Office,140,0]"
            + "[department,Department,50,0]"
            + "[title,Title,50,0]"
            + "[info,Notes,255,0]"
            + "[cn,CoreID,64,0]"
            + "[employeeID,EmployeeID,20,0]"
            + "[manager,'',255,0]"
            + "[directReports,'',255,0]"
            + "[userAccountControl,'',20,0]";

        private static RemoteDbConfig m_inst;
        private static readonly object m_lock = new object();

        public TblColumnsConfig tblColumnsConfig;

        public static RemoteDbConfig Inst
        {
            get
            {
                // The check runs inside the lock, so racing threads still get one instance. AppReg
                // is read only by the first call.
                lock (m_lock)
                {
                    if (m_inst == null)
                        m_inst = new RemoteDbConfig();
                    return m_inst;
                }
            }
        }

        private RemoteDbConfig()
        {
            tblColumnsConfig = new TblColumnsConfig(AppReg.Instance.RemoteDbsTableColumnsInfo);
        }

        public class TblColumnsConfig
        {
            public class TblColInfoItem
            {
                /// <summary>
                /// Must equal the number of fields in each group, because it is passed to the
                /// parser.
                /// </summary>
                public const int argNumPerElement = 4;
                public string ad_dbsColName;
                public string local_dbsColName;
                public int colMaxwidth;
                public bool flag;
            }

            private readonly TblColInfoItem[] m_items;

            public TblColumnsConfig(string tblColsInfoString)
            {
                string[][] parsed = Reg_Base.ParseString(tblColsInfoString, TblColInfoItem.argNumPerElement);
                if (parsed == null)
                    parsed = Reg_Base.ParseString(defaultSyncTblColsInfoString, TblColInfoItem.argNumPerElement);
                m_items = new TblColInfoItem[parsed.Length];
                for (int i = 0; i < parsed.Length; i++)
                {
                    m_items[i] = new TblColInfoItem();
                    m_items[i].ad_dbsColName = parsed[i][0].Trim();
                    // The two quote characters are kept as they are, so callers test for the
                    // literal "''".
                    m_items[i].local_dbsColName = parsed[i][1].Trim();
                    // A non-numeric width makes Convert.ToInt32 throw, which ends the parse.
                    m_items[i].colMaxwidth = Convert.ToInt32(parsed[i][2]);
                    // True only for a trimmed "1"; anything else is false.
                    m_items[i].flag = parsed[i][3].Trim() == "1";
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

            /// <summary>The item of a directory attribute, null when none.</summary>
            public TblColInfoItem ColItem(string adDbsColName)
            {
                // Matches ignoring case and returns the first match.
                foreach (TblColInfoItem item in m_items)
                    if (item.ad_dbsColName.Equals(adDbsColName, StringComparison.OrdinalIgnoreCase))
                        return item;
                return null;
            }

            /// <summary>The directory attribute behind a local column, null when none.</summary>
            public string RemoteAdDbsColName(string localDbsColName)
            {
                // The reverse of ColItem. "LastName" gives "sn" under the default list. Asking for
                // "''" gives the first attribute that fills no column, manager in the default
                // list.
                foreach (TblColInfoItem item in m_items)
                    if (item.local_dbsColName.Equals(localDbsColName, StringComparison.OrdinalIgnoreCase))
                        return item.ad_dbsColName;
                return null;
            }
        }
    }
}
