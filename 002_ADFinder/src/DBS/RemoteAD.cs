/*
 * Reads user and contact entries from Active Directory through the ADO directory provider and
 * hands them out in batches as DataTable rows. The constructor fixes the attribute list from the
 * column configuration and builds one shared table with those columns. Open resolves the domain,
 * runs a subtree query for those attributes and positions the recordset. Callers then alternate
 * IsEOF and GetRows, and in each batch the base class's ProcessRowRecord cleans and filters every
 * row before it is added. Abort and SimulateAbort set flags that end the loop, and Dispose closes
 * the connection.
 */
using System;
using System.Data;
using System.Drawing;
using ADODB;
using ADFinder;
using ADFinder.DBS;

using System.IO;

using System.Windows.Forms;
using System.DirectoryServices;
using ADFinder.Features;
using ADFinder.Properties;

namespace ADFinder.DBS
{
    class RemoteAD : RemoteDbIntfc
    {
        /// <summary>
        /// Bit values of the directory's userAccountControl attribute.
        /// </summary>
        const int SCRIPT = 0x0001;
        const int ACCOUNTDISABLE = 0x0002;
        const int HOMEDIR_REQUIRED = 0x0008;
        const int LOCKOUT = 0x0010;
        const int PASSWD_NOTREQD = 0x0020;
        const int PASSWD_CANT_CHANGE = 0x0040;
        const int ENCRYPTED_TEXT_PWD_ALLOWED = 0x0080;
        const int TEMP_DUPLICATE_ACCOUNT = 0x0100;
        const int NORMAL_ACCOUNT = 0x0200;
        const int INTERDOMAIN_TRUST_ACCOUNT = 0x0800;
        const int WORKSTATION_TRUST_ACCOUNT = 0x1000;
        const int SERVER_TRUST_ACCOUNT = 0x2000;
        const int DONT_EXPIRE_PASSWORD = 0x10000;
        const int MNS_LOGON_ACCOUNT = 0x20000;
        const int SMARTCARD_REQUIRED = 0x40000;
        const int TRUSTED_FOR_DELEGATION = 0x80000;
        const int NOT_DELEGATED = 0x100000;
        const int USE_DES_KEY_ONLY = 0x200000;
        const int DONT_REQ_PREAUTH = 0x400000;
        const int PASSWORD_EXPIRED = 0x800000;
        const int TRUSTED_TO_AUTH_FOR_DELEGATION = 0x1000000;
        const int PARTIAL_SECRETS_ACCOUNT = 0x04000000;

        /// <summary>
        /// LDAP path that Open builds from the resolved domain and uses as the query's FROM target.
        /// </summary>
        String _LDAPConnString = String.Empty;
        String m_dataSourceType = String.Empty;

        static private AppReg _AppReg = null;
        private ADODB.Connection m_conn;
        private ADODB.CommandClass m_cmd;
        private ADODB.Recordset m_rs;
        private DataTable m_oUsersTable = null;
        private object[] m_oUsersTableColumnsNames;

        private string m_dataSourceUrl = null;

        /// <summary>
        /// Stop flag that makes IsEOF report true; it is set by Abort, by SimulateAbort or by the
        /// 500000-row limit in GetRows.
        /// </summary>
        private bool m_bStopGet = false;
        /// <summary>
        /// Set only by Abort; unlike m_bStopGet it also makes GetRows return null.
        /// </summary>
        private bool m_bAbort = false;
        /// <summary>
        /// Counts consecutive failed GetRows calls; it is reset after an empty batch, after a
        /// non-empty batch, or when the limit is reached.
        /// </summary>
        private int m_getRowsFailureCounter = 0;

        public override string DataSourceUrl
        {
            get { return m_dataSourceUrl; }
            set { m_dataSourceUrl = value; }
        }
        public override string DataSourceType
        {
            get { return m_dataSourceType; }
            set { m_dataSourceType = value; }
        }
        public override bool SimulateAbort
        {
            get { return m_bStopGet; }
            set { m_bStopGet = value; }
        }

        public RemoteAD()
        {
            _AppReg = AppReg.Instance;
            // Attribute names come from the column configuration in list order, and that order is
            // both the query's SELECT order and the order GetRows reads fields in.
            RemoteDbConfig.TblColumnsConfig.TblColInfoItem[] myAttributesList = RemoteDbConfig.Inst.tblColumnsConfig.GetList();
            int myAttributesListSize = RemoteDbConfig.Inst.tblColumnsConfig.GetListSize();
            m_oUsersTableColumnsNames = new object[myAttributesListSize]; //Don´t Change
            for (int k = 0; k < myAttributesListSize; k++)
            {
                m_oUsersTableColumnsNames[k] = myAttributesList[k].ad_dbsColName;
            }
            // The template gets an auto-increment id column first and then one column per
            // attribute, so the table's column indexes are one higher than the attribute list's.
            m_oUsersTable = CreatDataTableTemplate("TBL_Users", m_oUsersTableColumnsNames, true);
        }

        public override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (m_conn != null)
                {
                    // The connection is closed only if it is not already closed, and then all ADO
                    // references are dropped.
                    if (m_conn.State != (int)ObjectStateEnum.adStateClosed)
                        m_conn.Close();
                    m_conn = null;
                }
                m_cmd = null;
                m_rs = null;
            }
        }

        public override bool Open()
        {
            return (Open(this.m_dataSourceUrl));
        }
        public override bool Open(string szDataSourceUrl)
        {
            try
            {
                // Cleared first so that a failed default-domain lookup leaves null rather than an
                // earlier URL.
                this.m_dataSourceUrl = null; //force creation
                // Null or "Default" (in any case) asks the directory for the domain the machine
                // belongs to.
                if ((szDataSourceUrl == null) || (szDataSourceUrl.Equals("Default", StringComparison.OrdinalIgnoreCase)))
                {
                    if (GetDefaultDomainName(ref szDataSourceUrl) == false)
                    {
                        this.m_dataSourceUrl = szDataSourceUrl;
                        return (false);
                    }
                }

                this.m_dataSourceUrl = szDataSourceUrl;
                _LDAPConnString = GetLDAPConnString(szDataSourceUrl);
                m_conn = new ADODB.Connection();
                m_conn.Provider = "ADsDSOObject";
                m_conn.Open("Active Directory Provider", "", "", 0);

                m_cmd = new ADODB.CommandClass();
                m_cmd.ActiveConnection = m_conn;
                // Joins the attribute names with commas, as in "sn,givenName,mail", and filters to
                // user or contact objects; the list needs at least one attribute.
                String szItemsNameList = m_oUsersTableColumnsNames[0].ToString();
                for (int i = 1; i < m_oUsersTableColumnsNames.Length; i++)
                    szItemsNameList += "," + m_oUsersTableColumnsNames[i];
                m_cmd.CommandText = "SELECT " + szItemsNameList
                                  + " FROM '" + _LDAPConnString + "' WHERE  objectClass='user' or objectClass='contact'";

                // Searchscope 2 searches the whole subtree. Timeout and paging are set on the
                // command before Execute; results are not cached. A page of 1000 objects (the
                // directory's usual maximum) keeps the round trips few.
                m_cmd.Properties["Page Size"].Value = 1000;
                m_cmd.Properties["Timeout"].Value = 12000;
                m_cmd.Properties["Searchscope"].Value = 2;
                m_cmd.Properties["Cache Results"].Value = false;

                object recordsAffected = Type.Missing;
                object parameters = Type.Missing;
                m_rs = m_cmd.Execute(out recordsAffected, ref parameters, 0);
                // Any failure, from connecting to positioning the cursor, is caught and reported
                // as false.
                m_rs.MoveFirst();
            }
            catch
            {
                return (false);
            }
            return (true);
        }

        public override bool IsEOF()
        {
            // Requires a successful Open, since m_rs is only set there.
            return ((m_bStopGet == true) || (m_rs.EOF));
        }

        public override void Abort()
        {
            this.m_bStopGet = true;
            this.m_bAbort = true;
        }

        public override bool IsDataSourceMandatoryForSyncOperationAsWhole()
        {
            // An empty URL counts as a local workgroup source; null or any other value counts as
            // LDAP.
            if ((this.m_dataSourceUrl != null) && (this.m_dataSourceUrl.Equals("")))
            {
                return (false); //Data Source is Local-Workgroup
            }
            return (true);  //Data Source  is LDAP
        }

        public override DataTable GetRows(int numOfRows)
        {
            // Checked before and after the blocking fetch, so an Abort during the fetch still
            // returns null.
            if (m_bAbort == true)
                return (null);
            
            try
            {
                // The shared table is cleared here, so the rows of the previous batch must be
                // consumed before the next call.
                m_oUsersTable.Clear();

                // ADO GetRows returns a [field, record] array, so dimension 1 is the record count
                // and dimension 0 the field count.
                var rows = (object[,])m_rs.GetRows(numOfRows, BookmarkEnum.adBookmarkCurrent, m_oUsersTableColumnsNames);
                if (m_bAbort == true)
                    return (null);

                int numOfRecords = rows.GetLength(1);
                int numOfFields = rows.GetLength(0);
                if (numOfRecords == 0)
                {
                    AppLogger.LogMsgInfo3("Sync Process: RemoteDb.cs::GetRows[1]: return due to (numOfRetrievedRows==0), m_oUsersTable=" + m_oUsersTable.ToString());
                    m_getRowsFailureCounter = 0;
                    return (m_oUsersTable);
                }

                // Fields are copied by name in SELECT order, leaving the id column to
                // auto-increment; a row that throws is logged and skipped, and the rest of the
                // batch continues.
                for (int j = 0; j < numOfRecords; j++)
                {
                    try
                    {
                        DataRow userRow = m_oUsersTable.NewRow();
                        for (int k = 0; k < numOfFields; k++)
                        {
                            String columnName = m_oUsersTableColumnsNames.GetValue(k).ToString();
                            userRow[columnName] = rows.GetValue(k, j);
                        }

                        // Rejected rows are not added, but they still count toward _TotalRowsCnt.
                        if (ProcessRowRecord(ref userRow) == true)
                        {
                            m_oUsersTable.Rows.Add(userRow);
                            _TotalAcceptedRowsCnt++;
                        }
                        _TotalRowsCnt++; //no in the function due to simplicity

                        if (_TotalAcceptedRowsCnt >= 500000) // CORP-400: Avoid infinite "Sync process"
                        {
                            // Setting the stop flag makes IsEOF true, so the caller's loop ends
                            // after this batch.
                            m_bStopGet = true;
                            break;
                        }
                    }
                    catch (Exception e)
                    {
                        AppLogger.LogMsgInfo3("Sync Process: RemoteDb.cs::GetRows[2]: Exception: " + e.Message.ToString());
                    }
                }

                // Marks the added rows as unchanged before the table is handed out.
                if (m_oUsersTable.Rows.Count > 0)
                    m_oUsersTable.AcceptChanges();
            }
            catch (Exception excep)
            {
                AppLogger.LogMsgErr3("Sync Process: ERROR: RemoteDb.cs::GetRows[3]: Exception: " + excep.Message.ToString());
                // Post-increment: the first and second consecutive failures (counter 0 and 1)
                // return the cleared table, while the third (counter 2) returns null and resets
                // the count.
                if (m_getRowsFailureCounter++ >= 2)
                {
                    AppLogger.LogMsgErr1("Sync Process: ERROR: RemoteDb.cs::GetRows[3]: Exception: " + excep.Message.ToString());
                    AppLogger.LogMsgErr1("Sync Process: Failed to communicate with Remote Active Directory Server");
                    m_getRowsFailureCounter = 0;
                    return (null);
                }
                return (m_oUsersTable);
            }

            if (m_oUsersTable.Rows.Count > 0)
                m_getRowsFailureCounter = 0;
            
            return (m_oUsersTable);
        }

        static public bool GetDefaultDomainName(ref String szDomainName)
        {
            try
            {
                szDomainName = null;
                AppLogger.LogMsgInfo3("RemoteDb.cs: GetDefaultDomainName: Request");
                // Binds to rootDSE under the current security context and reads its default naming
                // context.
                System.DirectoryServices.DirectoryEntry root = new System.DirectoryServices.DirectoryEntry("LDAP://rootDSE"); //Don´t use domain user and password
                szDomainName = root.Properties["defaultNamingContext"].Value.ToString();
                root.Dispose();
                // A blank result counts as a failed lookup; an unreachable domain also returns
                // false, and szDomainName is null on every false return.
                if (szDomainName.Trim() == String.Empty)
                {
                    AppLogger.LogMsgInfo3("RemoteDb.cs: GetDefaultDomainName: Failed");
                    szDomainName = null;
                    return (false);
                }
                else
                {
                    AppLogger.LogMsgInfo3("RemoteDb.cs: GetDefaultDomainName: " + szDomainName);
                }
            }
            catch (Exception excep)
            {
                String tmpErrMsg = excep.Message.ToString(); //("The specified domain either does not exist or could not be contacted.");
                AppLogger.LogMsgInfo3("Sync Process: The specified domain either does not exist or could not be contacted");
                szDomainName = null;
                return (false);
            }
            return (true);
        }

        static public String GetLDAPConnString(String szDomainName)
        {
            return ("LDAP://" + szDomainName);
        }
    }
}
