/*
 * Abstract base for the remote directory sources used by the sync process. It declares the open,
 * batch-read and abort contract that subclasses implement, and it keeps two row counters that
 * subclasses advance and the logging reads. A subclass calls ProcessRowRecord for each fetched
 * row. That method rewrites values as trimmed text, shortens manager and directReports names,
 * saves settings carried by a special record, and decides from the registry filters whether the
 * row is kept. CreatDataTableTemplate builds the table the rows live in, and the trace level is
 * captured once at construction while the filter settings are read on each call.
 */
using System;
using System.Data;
using ADODB;
using ADFinder.DBS;
using System.Windows.Forms;
using ADFinder.Features;
namespace ADFinder.DBS
{
    abstract class RemoteDbIntfc
    {
        /// <summary>
        /// Advanced by subclasses after ProcessRowRecord, so it is still 0 while the first row is
        /// being processed.
        /// </summary>
        public int _TotalRowsCnt { get; set; }             //INFO LOG - Total Remote Rows
        public int _TotalAcceptedRowsCnt { get; set; }     //INFO LOG - Total Accepted Remote Rows (no error detection, just graduation)

        static private AppReg _AppReg;
        /// <summary>
        /// A value of 100 or more turns on per-row logging in ProcessRowRecord.
        /// </summary>
        private int _nLoggerTraceLevel = 0;

        public abstract void Dispose(bool disposing);
        public abstract bool Open();
        public abstract bool IsDataSourceMandatoryForSyncOperationAsWhole();
        public abstract bool Open(string szDataSourceName);
        public abstract string DataSourceUrl { get; set; }
        public abstract string DataSourceType { get; set; }
        public abstract bool IsEOF();
        public abstract void Abort();
        public abstract bool SimulateAbort
        {
            get;
            set;
        }
        public abstract DataTable GetRows(int numOfRows);

        /// <summary>
        /// userAccountControl bit values; ProcessRowRecord tests ACCOUNTDISABLE.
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

        public RemoteDbIntfc()
        {
            _AppReg = AppReg.Instance;
            _nLoggerTraceLevel = _AppReg.LoggerTraceLevel;
            _TotalRowsCnt = 0;
            _TotalAcceptedRowsCnt = 0;
        }

        /// <summary>
        /// Walks every column of the row and writes back each value as its trimmed string, so a
        /// DBNull becomes an empty string, then returns whether the row passes the filters. An
        /// exception in one column is swallowed and leaves that column as it was.
        /// </summary>
        protected bool ProcessRowRecord(ref DataRow rowRecord)
        {
            int nPhotoField = -1;
            int nSiteField = -1;
            int nTelephoneNumberIdx = -1;
            int nMobileNumberIdx = -1;

            int nNumOfPhoneNumbers = 0;
            bool bPhoneBookSettingsFound = false;
            // Set when sn or givenName is non-empty after trimming.
            bool bHasNames = false; //avoid users WITHOUT names records
            bool bAccept = true;

            String szDebugRowItems = String.Empty;
            int numOfColumns = rowRecord.ItemArray.Length;
            for (int i = 0; i < numOfColumns; i++)
            {
                try
                {
                    String szColumnName = rowRecord.Table.Columns[i].ToString().Trim();
                    // Read from ItemArray before this column is written back, so each column sees
                    // the value as fetched.
                    String szNewValue = rowRecord.ItemArray.GetValue(i).ToString().Trim();
                    object objNewValue = szNewValue;

                    if (_nLoggerTraceLevel >= 100)
                        szDebugRowItems += objNewValue.ToString() + ",";

                    switch (szColumnName)
                    {
                        case "sn":                  //userAttribute.adDbsColName: "sn"
                            bHasNames |= (szNewValue.Equals("") == false);
                            break;
                        case "givenName":           //userAttribute.adDbsColName: "givenName"
                            bHasNames |= (szNewValue.Equals("") == false);
                            // Plain assignment: the marker is a givenName exactly equal to
                            // "PhoneBook-Settings".
                            bPhoneBookSettingsFound = (szNewValue.CompareTo("PhoneBook-Settings") == 0);
                            break;
                        case "info":                //userAttribute.adDbsColName: "info": Employee Photo Url
                            nPhotoField = i;
                            break;
                        case "physicalDeliveryOfficeName": //userAttribute.adDbsColName: "physicalDeliveryOfficeName"): Employee Site Url
                            nSiteField = i;
                            break;
                        case "manager":     //userAttribute.adDbsColName: "manager"
                            if (objNewValue.ToString().Length > 0)
                            {
                                // Splits the CN part of a distinguished name on "CN=" and spaces
                                // and keeps the first one or two pieces, so "CN=John
                                // Smith,OU=Sales,DC=corp" becomes "John Smith" and
                                // "CN=Madonna,OU=Sales" "Madonna".
                                string[] separator = { "CN=", " ", "," };
                                String[] results = objNewValue.ToString().Trim().Split(',')[0].Split(separator, StringSplitOptions.RemoveEmptyEntries);
                                if (results.Length > 0)
                                {
                                    if (results.Length == 1)
                                        objNewValue = results[0];
                                    else if (results.Length >= 2)
                                        objNewValue = results[0] + " " + results[1];
                                    szNewValue = objNewValue.ToString();
                                    if (_nLoggerTraceLevel >= 100)
                                        AppLogger.LogMsgInfo5("RemoteDb.cs: ProcessRowRecord: AD row: " + szDebugRowItems);
                                }
                            }
                            break;
                        case "directReports":
                            // The length check sees the value's text form, but the value itself is
                            // cast from the row and must be an object array; otherwise the cast
                            // throws and the column is left unchanged.
                            if (objNewValue.ToString().Length >= 1)
                            {
                                // The directory gives an object array; only its first entry is
                                // used, cut down to the first piece, so "CN=Ann Lee,OU=IT" gives
                                // "Ann".
                                object[] objNewDirectValue = (Object[])rowRecord[i];
                                if (objNewDirectValue.Length >= 1)
                                {
                                    string[] separator = { "CN=", " ", "," };
                                    String[] results = objNewDirectValue[0].ToString().Trim().Split(separator, StringSplitOptions.RemoveEmptyEntries);
                                    if (results.Length >= 1)
                                    {
                                        objNewValue = results[0];
                                        szNewValue = objNewValue.ToString();
                                        if (_nLoggerTraceLevel >= 100)
                                            AppLogger.LogMsgInfo5("RemoteDb.cs: ProcessRowRecord: directReports=" + szNewValue);
                                    }
                                }
                            }
                            break;
                        case "userAccountControl":
                            // Example: 514 (0x202) has the disabled bit and is rejected, while 512
                            // (0x200) is kept. A non-numeric value throws before write-back and
                            // leaves acceptance unchanged.
                            if ((_AppReg.DbsAD_AvoidInactiveAccountRecord == 1) && (szNewValue.Length > 0))
                            {
                                int nAccountControlFlags = Convert.ToInt32(szNewValue);
                                if ((nAccountControlFlags & ACCOUNTDISABLE) > 0)
                                    bAccept = false; //disabled account
                            }
                            break;
                        case "telephoneNumber": //userAttribute.adDbsColName: "telephoneNumber"           
                            nTelephoneNumberIdx = i;
                            break;
                        case "mobile":         //userAttribute.adDbsColName: "mobile"               
                            nMobileNumberIdx = i;
                            break;
                        default:
                            break;
                    }
                    // Written by column name; for manager and directReports this stores the
                    // shortened name instead of the raw value.
                    rowRecord[szColumnName] = objNewValue;
                }
                catch
                {
                }
            }

            // By this way, when photo is updated, Custom Image server will download it on the next Sync Process
            if (bPhoneBookSettingsFound && (nPhotoField != -1))
            {
                // Read after write-back, so the trimmed value is saved, and it is saved whether or
                // not the record is later accepted.
                String szCurrentPhotoUrl = rowRecord[nPhotoField].ToString();
                EmployeeInfo.EmpPhotoUrl_SaveInRegistry(szCurrentPhotoUrl);
            }

            // By this way, when site is updated, Site content will be reloaded automatically
            if (bPhoneBookSettingsFound && (nSiteField != -1))
            {
                String szActiveSite = rowRecord[nSiteField].ToString();
                EmployeeInfo.EmpSiteUrl_SaveInRegistry(szActiveSite);
            }

            // Avoid records  which don't have any-phone    
            if (_AppReg.DbsAD_AvoidNoPhoneRecord == 1) // It might have be avoided
            {
                // Phone fields are checked after trimming; if neither column is configured the
                // count stays 0 and the record is rejected.
                if ((nTelephoneNumberIdx != -1) && rowRecord[nTelephoneNumberIdx].ToString().Length > 0)
                    nNumOfPhoneNumbers++;
                if ((nMobileNumberIdx != -1) && rowRecord[nMobileNumberIdx].ToString().Length > 0)
                    nNumOfPhoneNumbers++;
                // Can only narrow acceptance, so a disabled account stays rejected.
                if (bAccept)
                    bAccept = (nNumOfPhoneNumbers > 0);
            }

            // Avoid "Names" which don't have neither "fisrtName" nor "LastName" 
            if ((_AppReg.DbsAD_AvoidNoNamesRecord == 1) && (bHasNames == false))  //Don´t analyze the row because it has not fisrt and last name
                bAccept = false;

            if (_nLoggerTraceLevel >= 100)
            {
                // The header with the source type, the URL and the column names is logged only
                // while no row has been counted yet.
                if (_TotalRowsCnt == 0)
                {
                    String szUrlSource = "Remote DBS: Type: " + DataSourceType + " Url: " + DataSourceUrl;
                    AppLogger.LogMsgInfo4(new String('-', szUrlSource.Length));
                    AppLogger.LogMsgInfo4(szUrlSource);
                    AppLogger.LogMsgInfo4(new String('-', szUrlSource.Length));
                    
                    String szColumnsNameList = String.Empty;
                    for (int i = 0; i < rowRecord.Table.Columns.Count; i++)
                        szColumnsNameList += rowRecord.Table.Columns[i].ToString() + ",";
                    AppLogger.LogMsgInfo4(szColumnsNameList);
                }
                // Each row then logs the running row and accepted counters, followed by its
                // values.
                AppLogger.LogMsgInfo4("AD Row:" + _TotalRowsCnt.ToString() + " " + _TotalAcceptedRowsCnt.ToString() + " " + szDebugRowItems);
            }

            return (bAccept);
        }

        /// <summary>
        /// Columns are added only when bIsAutoIncID is true: a 0-based Int64 "id" followed by one
        /// column per name, holding each value as the source gives it (a multi-valued directory
        /// attribute stays an array). With false the table has no columns. Any failure is logged and
        /// null is returned.
        /// </summary>
        public DataTable CreatDataTableTemplate(String szTableName, Object[] dtColumunsNames, Boolean bIsAutoIncID)
        {
            DataTable dtUsers = null;
            try
            {
                dtUsers = new DataTable(szTableName);
                if (bIsAutoIncID)
                {
                    DataColumn id = dtUsers.Columns.Add("id", typeof(Int64));
                    id.AutoIncrement = true;
                    id.AutoIncrementSeed = 0;
                    id.AutoIncrementStep = 1;
                    // A duplicate name, a name equal to "id" or a null entry makes the add throw,
                    // which ends in the logged null return.
                    for (int i = 0; i < dtColumunsNames.Length; i++)
                    {
                        String szColName = dtColumunsNames[i].ToString();
                        dtUsers.Columns.Add(szColName, typeof(System.Object));
                    }
                }
                dtUsers.AcceptChanges();
            }
            catch (System.Exception e)
            {
                AppLogger.LogMsgErr0("Fail to create DataTable: " + szTableName + " Exception: " + e.Message.ToString());
                dtUsers = null;
            }

            return (dtUsers);
        }
    }
}
