using System;
using System.Linq;
using System.Data;
using System.DirectoryServices;

using ADODB;					// 'ADODB' ActiveX Data Object (ADO) object
using System.Runtime.InteropServices;

namespace ADFinder.DBS
{
    internal class RemoteDb
    {
        /// <summary>
        /// These stay null until Open succeeds. IsEOF reads m_rs without a null check, so Open must
        /// come first.
        /// </summary>
        private ADODB.Connection m_conn = null;
        private ADODB.CommandClass m_cmd = null;
        private ADODB.Recordset m_rs = null;

        private DataTable m_oUsersTable;
        private object[] m_oUsersTableColumnsNames;	// This user table columns names
        private object[] m_RowVals;					// Table row container

        private string m_DomainName = null;
        public bool m_bStopGet = false;		// Stop building this user Table for displaying purpose
        private bool m_bAbort = false;             // Stop building this user Table for displaying purpose

        private int TotalRowsCnt = 0;                  // Total of rows retrieved from the Remote DB
        private int TotalAcceptedRowsCnt = 0;          // Total of accepted rows
        private int m_getRowsFailureCounter = 0;        // The # of continued GetRows failures
        private string _LDAPConnString = String.Empty;

        public RemoteDb()
        {
            RemoteDbConfig.TblColumnsConfig.TblColInfoItem[] pTblColInfo;
            pTblColInfo = RemoteDbConfig.Inst.tblColumnsConfig.GetList();
            int nTotalColumns = RemoteDbConfig.Inst.tblColumnsConfig.GetListSize();
            // Get the User Table columns names
            m_oUsersTableColumnsNames = new object[nTotalColumns];
            for (int i = 0; i < nTotalColumns; i++)
                m_oUsersTableColumnsNames[i] = pTblColInfo[i].ad_dbsColName;

            // Create the Table template
            m_oUsersTable = new DataTable("TBL_Users");
            CreateUserTableTemplate(ref m_oUsersTable);
            // One slot per table column, including "id" at index 0. That slot stays null, so
            // LoadDataRow lets AutoIncrement number the row; every other value goes to the slot
            // found by Columns.IndexOf on its field name.
            m_RowVals = new object[m_oUsersTable.Columns.Count];
        }

        public string DomainName
        {
            get { return m_DomainName; }
            set { m_DomainName = value; }
        }

        public void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (m_conn != null)
                {
                    // The connection is closed only if it is open. The command and recordset
                    // references are just dropped.
                    if (m_conn.State != (int)ADODB.ObjectStateEnum.adStateClosed)
                        m_conn.Close();
                    m_conn = null;
                }
                m_cmd = null;
                m_rs = null;
            }
        }

        public bool Open()
        {
            return Open(m_DomainName);
        }

        public bool Open(string szDomainName)
        {
            try
            {
                // Try to get the default domain name
                if ((szDomainName == null) && (RemoteDb.GetDefaultDomainName(ref szDomainName) == false))
                    return false;
                DomainName = szDomainName;                  // Set the current Domain name
                _LDAPConnString = GetLDAPConnString(szDomainName);	//	Get the connection string, e.g. "LDAP://DC=corp,DC=example"

                // Open the Ole Db connection
                m_conn = new ADODB.ConnectionClass();
                m_conn.Provider = "ADsDSOObject";
                m_conn.Open("Active Directory Provider", "", "", 0);

                m_cmd = new ADODB.CommandClass();
                m_cmd.ActiveConnection = m_conn;

                // Build the names string array
                string szSELECTStatement = m_oUsersTableColumnsNames[0].ToString();
                // Requires at least one configured column. Otherwise index 0 throws, and Open
                // returns false.
                for (int i = 1; i < m_oUsersTableColumnsNames.Length; i++)
                    szSELECTStatement += ("," + m_oUsersTableColumnsNames[i]);

                // Prepare the SQL statement and execute it
                m_cmd.CommandText = ("SELECT " + szSELECTStatement + " FROM '" + _LDAPConnString + "' WHERE  objectClass='user' or objectClass='contact'");
                m_cmd.Properties["Page Size"].Value = 1;             // Maximum number of objects per page. it is important, because we do not want
                                                                     // to retrieve a consolidated table which takes a lot of RAM memory at once
                m_cmd.Properties["Timeout"].Value = 12000;          // 12 Seconds
                m_cmd.Properties["Searchscope"].Value = 2;          // Search the subtree for object(s); meaning Search all sub-containers too.
                m_cmd.Properties["Cache Results"].Value = false;    // Do not cache a local copy if the returned records

                // Type.Missing fills the unused RecordsAffected and Parameters arguments.
                object o = System.Type.Missing;
                m_rs = m_cmd.Execute(out o, ref o, 0);

                // Move to the firts row
                m_rs.MoveFirst();

                // Reset all counters
                TotalRowsCnt = 0;
                TotalAcceptedRowsCnt = 0;
            }
            catch (Exception) {
                return false;
            }

            return true;
        }

        public bool IsEOF()
        {
            // The stop flag takes priority over the recordset position.
            if (m_bStopGet)
                return true;

            return m_rs.EOF;
        }

        /// <summary>
        /// m_bStopGet ends the caller's loop through IsEOF, and m_bAbort makes GetRows return null.
        /// </summary>
        public void Abort()
        {
            m_bStopGet = true;
            m_bAbort = true;
        }
        // Builds a user Table and retrieve up to a specified number of Rows from remote AD
        // The retrieved rows will be accumulated at the user table m_oUsersTable
        public DataTable GetRows(int numOfRows)
        {
            if (m_bAbort)
                return null;

            try
            {
                // Clear the Table for further accumulating Rows
                m_oUsersTable.Clear();

                // Retrieve rows from AD
                object[,] recordsArray = (object[,])m_rs.GetRows(numOfRows, ADODB.BookmarkEnum.adBookmarkCurrent, m_oUsersTableColumnsNames);
                // Checked again after the blocking fetch, so an Abort raised during the fetch
                // discards that batch.
                if (m_bAbort)
                    return null;

                // ADO GetRows returns an array indexed [field, record], so numOfRecords holds the
                // number of records in this batch and numOfFields the number of fields.
                int numOfRecords = recordsArray.GetLength(1);
                int numOfFields = recordsArray.GetLength(0);

                // Check if no rows retrieved
                if (numOfRecords == 0)
                {
                    AppLogger.LogMsgInfo3("Sync Process: RemoteDb.cs::GetRows[1]: return due to (numOfRetrievedRows==0), m_oUsersTable=" + m_oUsersTable.ToString());
                    m_getRowsFailureCounter = 0;
                    return m_oUsersTable;
                }

                for (int nIdxRow = 0; nIdxRow < numOfRecords; nIdxRow++)	// In-batch row record identifier
                {
                    // A failing record is logged and skipped without being counted in
                    // TotalRowsCnt. This includes a non-numeric userAccountControl, which throws
                    // from Convert.ToInt32.
                    try
                    {
                        // Clear the values
                        for (int i = 0; i < m_RowVals.Length; i++)
                            m_RowVals[i] = null;

                        // Process the row record
                        if (ProcessRowRecord(recordsArray, nIdxRow, numOfFields, ref m_RowVals))
                        {
                            // Accept the row and Load it into the user Table; ready for quering
                            m_oUsersTable.LoadDataRow(m_RowVals, true);
                            TotalAcceptedRowsCnt++;
                        }

                        TotalRowsCnt++;
                        // Once 500000 rows have been accepted in total, m_bStopGet makes IsEOF
                        // report true and ends the caller's loop.
                        if (TotalAcceptedRowsCnt >= 500000)
                        {
                            m_bStopGet = true;
                            break;      // break inner loop
                        }
                    }
                    catch (Exception e)
                    {
                        AppLogger.LogMsgInfo3("Sync Process: RemoteDb.cs::GetRows[2]: Exception: " + e.Message.ToString());
                    }
                }

                // Update the row item count
                if (m_oUsersTable.Rows.Count > 0)
                    m_oUsersTable.AcceptChanges();   // Signal no more changes, Otherwise Infinity Loop
            }
            catch (Exception e)
            {
                AppLogger.LogMsgErr3("Sync Process: ERROR: RemoteDb.cs::GetRows[3]: Exception: " + e.Message.ToString());

                m_getRowsFailureCounter ++;
                // Failures are counted across calls. The first two return the table so the caller
                // can retry, and the third in a row returns null and resets the count.
                if (m_getRowsFailureCounter > 2)
                {
                    AppLogger.LogMsgErr1("Sync Process: ERROR: RemoteDb.cs::GetRows[3]: Exception: " + e.Message.ToString());
                    AppLogger.LogMsgErr1("Sync Process: Failed to communicate with Remote Active Directory Server");
                    m_getRowsFailureCounter = 0;
                    return null;
                }

                return m_oUsersTable;
            }

            // The failure count is reset only by a batch that yields accepted rows or by an empty
            // batch. A batch whose rows were all rejected leaves it as it is.
            if (m_oUsersTable.Rows.Count > 0)
                m_getRowsFailureCounter = 0;

            return m_oUsersTable;
        }

        // Returns value indicating reconization of the field and its return value into RowVals, indicating that the record can be included in final user table
        private bool ProcessRowRecord(object[,] recordsArray, int rowIdx, int nMaxCol, ref object[] RowVals)
        {
            bool bAccept = true;    // By default, it is good to accept

            int nPictIdx = -1;
            int nOfficeLocationIdx = -1;

            int nPhoneInfoFound = 0, nPhoneInfoIdx = -1, nMobileInfoIdx = -1;
            bool bFullNameIsEmpty = true;
            bool bPhoneBookSettingsFound = false;

            string szRow = String.Empty;
            int loggerTraceLevel = AppReg.Instance.LoggerTraceLevel;

            for (int colIdx = 0; colIdx < nMaxCol; colIdx++)	// In-record columns indicator
            {
                // Take the corresponding field from Recordset table and put it into the users table
                string szField = m_oUsersTableColumnsNames[colIdx].ToString();           // Get the field name; e.g. userAccountControl, telephoneNumber ..etc
                object oVal = recordsArray.GetValue(colIdx, rowIdx);
                string szVal = oVal.ToString();                                          // Get the row/column value

                // In case of trace, put the retrieve row into this buffer
                if (loggerTraceLevel >= 4)
                    szRow = szRow + oVal.ToString() + " | ";

                // Examine the field and its value, whether to need to keep this record or not
                switch (szField)
                {
                    case "sn":
                        // sn and givenName both overwrite this flag, so whichever comes later in
                        // the column list decides whether the name counts as empty.
                        bFullNameIsEmpty = (szVal.CompareTo("") == 0);
                        break;

                    case "givenName":
                        bFullNameIsEmpty = (szVal.CompareTo("") == 0);
                        bPhoneBookSettingsFound = (szVal.CompareTo("PhoneBook-Settings") == 0);
                        break;

                    case "info":
                        nPictIdx = colIdx;
                        break;

                    case "physicalDeliveryOfficeName":
                        nOfficeLocationIdx = colIdx;
                        break;

                    case "manager":
                        // Examine manager field; take out the CN part only, found into this format:
                        //		CN=First Last,OU=...,DC=corp,DC=example
                        if (oVal.ToString().Length <= 0)
                            break;

                        // Split the format string into 
                        string[] split = { "CN=", " ", "," };
                        // Only the CN part is split: with "CN=First Last,OU=Staff" the split
                        // gives {"First", "Last"}, and the stored value becomes "First Last"; a
                        // one-word name stays one word.
                        string[] result = szVal.Trim().Split(',')[0].Split(split, StringSplitOptions.RemoveEmptyEntries);
                        if (result.Length < 1)
                            break;

                        // Concatenate the first and last name to make it simple for end user
                        oVal = result.Length > 1 ? result[0] + " " + result[1] : result[0];
                        szVal = oVal.ToString();

                        AppLogger.LogMsgInfo5("RemoteDb.cs: ProcessRowRecord: AD row: " + szRow);
                        break;

                    case "directReports":
                        // Examine directReports field; take out the CN part only
                        if (oVal.ToString().Length < 1)
                            break;

                        // Get the the first pART
                        object[] dirReportsVals = (object[])oVal;
                        if (dirReportsVals.Length < 1)
                            break;

                        // Split the format string into 
                        string[] swrdSplit = { "CN=", " ", "," };
                        // Only the first report is kept, and only its first token: "CN=First
                        // Last,OU=Staff" becomes "First".
                        string[] rez = dirReportsVals[0].ToString().Trim().Split(swrdSplit, StringSplitOptions.RemoveEmptyEntries);
                        if (rez.Length < 1)
                            break;

                        // Concatenate the first and last name to make it simple for end user
                        oVal = rez[0];
                        szVal = oVal.ToString();

                        AppLogger.LogMsgInfo5("RemoteDb.cs: ProcessRowRecord: directReports=" + szVal);
                        break;

                    case "userAccountControl":
                        // userAccountControl having the 0x0002 bit set reflects a "disabled" account
                        // so we should not accept this row at all
                        // imp: do not produce depyg message there since generates alot of messagess
                        if (AppReg.Instance.DbsAD_AvoidInactiveAccountRecord != 1)    // Used to turn on/off
                            break;
                        else if (szVal.Length <= 0)
                            break;

                        int nAccVal = Convert.ToInt32(szVal);   // Get the account flags from the field
                        // Worked example: 514 (0x202) has bit 0x0002 set and is rejected, while
                        // 512 is accepted.
                        if ((nAccVal & 0x0002) > 0)             // Is the account disabled?
                        {
                            bAccept = false;                // ignore the account at all
                        }

                        break;

                    case "telephoneNumber":
                        nPhoneInfoIdx = colIdx;
                        break;

                    case "mobile":
                        nMobileInfoIdx = colIdx;
                        break;
                }// Switch

                // Store the value into its column
                int nColIndx = m_oUsersTable.Columns.IndexOf(szField);
                // The value stored is the reduced one for manager and directReports, and the raw
                // value for every other field.
                RowVals.SetValue(oVal, nColIndx);

            }	// for loop

            // If this is a user's PhoneBook-Settings, then save the Photo Url
            if (bPhoneBookSettingsFound && nPictIdx != -1)
            {
                string PhotoURL = recordsArray.GetValue(nPictIdx, rowIdx).ToString();

                // Store the photo URL string in the local registry
                Features.EmployeeInfo.EmpPhotoUrl_SaveInRegistry(PhotoURL);
            }

            if (bPhoneBookSettingsFound && nOfficeLocationIdx != -1)
            {
                string OfficeSite = recordsArray.GetValue(nOfficeLocationIdx, rowIdx).ToString();

                // Store the office site string in the local registry
                Features.EmployeeInfo.EmpSiteUrl_SaveInRegistry(OfficeSite);
            }

            // If required, validate the record based upon some phone numbers
            if (AppReg.Instance.DbsAD_AvoidNoPhoneRecord == 1)
            {
                // If telephoneNumber or mobile is not in the column list, its index stays -1 and
                // it never counts. With neither configured and this setting on, every record is
                // rejected.
                if ((nPhoneInfoIdx != -1) && (recordsArray.GetValue(nPhoneInfoIdx, rowIdx).ToString().Length > 0))
                    nPhoneInfoFound++;

                if ((nMobileInfoIdx != -1) && (recordsArray.GetValue(nMobileInfoIdx, rowIdx).ToString().Length > 0))
                    nPhoneInfoFound++;

                // A record already rejected stays rejected; otherwise one non-empty phone or
                // mobile is enough.
                if (bAccept)
                    bAccept = (nPhoneInfoFound > 0);  // Its a at least one information
            }

            // If required, Ignore the full name empty row
            if (AppReg.Instance.DbsAD_AvoidNoNamesRecord == 1 && bFullNameIsEmpty)
                    bAccept = false;

            // Print log messages
            if (loggerTraceLevel >= 4)
            {
                string szIdentifiableLog = "AD Row:" +
                                            TotalRowsCnt.ToString() + " " +
                                            TotalAcceptedRowsCnt.ToString() + " " +
                                            szRow;
                AppLogger.LogMsgInfo4(szIdentifiableLog);
            }
            return bAccept;
        }

        /// <summary>
        /// This applies the same rules one field at a time. Only telephoneNumber is checked here,
        /// so a mobile number alone does not keep a record.
        /// </summary>
        public bool IsAcceptRow(string szFieldName, string szFieldVal)
        {
            bool bAccept = true;
            switch (szFieldName)
            {
                case "userAccountControl":
                    // userAccountControl having the 0x0002 bit set reflects a "disabled" account
                    // so we should not accept this row at all
                    // imp: do not produce depyg message there since generates alot of messagess
                    if (AppReg.Instance.DbsAD_AvoidInactiveAccountRecord != 1)    // Used to turn on/off
                        break;
                    else if (szFieldVal.Length <= 0)
                        break;

                    int nAccVal = Convert.ToInt32(szFieldVal);   // Get the account flags from the field
                    if ((nAccVal & 0x0002) > 0)             // Is the account disabled?
                    {
                        bAccept = false;                // ignore the account at all
                    }

                    break;

                case "telephoneNumber":
                    // If required, Ignore the no phone records
                    if ((AppReg.Instance.DbsAD_AvoidNoPhoneRecord == 1) && (szFieldVal.Length == 0))
                    {
                        bAccept = false;
                    }

                    break;

                default:
                    break;
            }
            return bAccept;
        }

        // This method is called in the class constructor to set what columns should be in the user table
        private void CreateUserTableTemplate(ref DataTable oUsersTable )
        {
            // Add the Id column and make special configuration to it
            DataColumn oColID = oUsersTable.Columns.Add("id", typeof(System.Int64));
            oColID.AutoIncrement = true;
            oColID.AutoIncrementSeed = 0;
            oColID.AutoIncrementStep = 1;

            // Create the table by new columns
            for (int i = 0; i < m_oUsersTableColumnsNames.Length; i++)
                oUsersTable.Columns.Add(m_oUsersTableColumnsNames[i].ToString(), typeof(System.String));

            oUsersTable.AcceptChanges();  // Signal no more changes, Otherwise Infinity Loop
        }

        // Gets the current domain name
        public static bool GetDefaultDomainName(ref string szDomainName)
        {
            // Reset first, so any false return leaves the name null.
            szDomainName = null;
            try
            {
                AppLogger.LogMsgInfo3("RemoteDb.cs: GetDefaultDomainName: Request");

                // Gets a friendly name of the current logged-on domain
                DirectoryEntry objAD = new DirectoryEntry("LDAP://rootDSE");
                szDomainName = objAD.Properties["defaultNamingContext"].Value.ToString();

                if (szDomainName.Trim() == String.Empty)
                {
                    AppLogger.LogMsgInfo3("RemoteDb.cs: GetDefaultDomainName: Failed");
                    return false;
                }

                AppLogger.LogMsgInfo3("RemoteDb.cs: GetDefaultDomainName: " + szDomainName);

            }
            catch (Exception e) {
                String szErrMsg = e.Message.ToString();
                AppLogger.LogMsgInfo3("Sync Process: The specified domain either does not exist or could not be contacted");
                return false;
            }

            return true;
        }

        // Returns a string, such as "LDAP://DC=corp,DC=example"
        private string GetLDAPConnString(string szDomainName)
        {
            return "LDAP://" + szDomainName;
        }
    }
}
