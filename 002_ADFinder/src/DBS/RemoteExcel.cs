/*
 * Reads user records from a CSV or Excel file and returns them as rows of an internal table whose
 * columns follow an external-to-internal column mapping. The constructor parses the mapping and
 * builds two table templates. A caller sets DataSourceUrl, checks Open, then calls GetRows, which
 * reads the whole file once, copies the mapped columns into new rows, keeps the rows
 * ProcessRowRecord accepts, and leaves IsEOF reporting true. CSV files go through the OLE DB text
 * driver. Other files go through OLE DB or ExcelDataReader depending on
 * AppReg.Instance.IsExcelUseOledbFlag, and the OLE DB Excel path changes driver registry values
 * and restores them afterwards. Static helpers read and write the registry, and two methods export
 * a DataTable to a comma-separated file.
 */
using System;
using System.Data;
using System.Data.OleDb;

using System.IO;
using System.Xml;
using System.Windows.Forms;

using ExcelDataReader;

namespace ADFinder.DBS
{
    class RemoteExcel : RemoteDbIntfc
    {
        private   string m_dataSourceType = String.Empty;
        /// <summary>
        /// Each bracketed group lists an external column name, an internal column name and two
        /// numbers, in the form the constructor hands to
        /// ExternalInternalInfo.GetExternalToInternalColInfoList.
        /// </summary>
        private const string _szDefaultDbsExt2IntColumnsInfo = "[First Name,givenName,70,1][Last Name,sn,70,1][Mobile,mobile,40,1][Phone,telephoneNumber,40,1][Fax,facsimileTelephoneNumber,40,1][Office,physicalDeliveryOfficeName,140,1][Department,department,50,0][Email,mail,80,0][Manager,manager,75,0][Title,title,50,0][Notes,info,255,0][Core ID,cn,70,0][UserAccountControl,userAccountControl,70,0][Employee ID,employeeid,70,0][Display Name,displayname,75,1][Home Phone,homePhone,40,1]";

        /// <summary>
        /// The parsed mapping. GetRows walks it for every row to copy external columns into
        /// internal ones.
        /// </summary>
        private ExternalInternalInfo.TblColInfoItem[] _extIntColInfoList;

        /// <summary>
        /// Parallel arrays: index i holds the external and internal names of the same mapping
        /// entry, in mapping order.
        /// </summary>
        private Object[] _externalColNames;
        private Object[] _InternalColNames;

        /// <summary>
        /// The external table receives the raw file rows. The internal table is the one GetRows
        /// returns, and it is reused and cleared on each call.
        /// </summary>
        private DataTable _externalDataTable;
        private DataTable _internalDataTable;

        /// <summary>
        /// Remembers the registry key OledbReadFileConnString changed, so the restore call writes
        /// back to the same key.
        /// </summary>
        private string _szConnectParamsRegPath = String.Empty;

        /// <summary>
        /// Exposes the built-in mapping so callers can pass it to the constructor when no other
        /// mapping is configured.
        /// </summary>
        public static string DefaulColumnsInfo
        {
            get { return _szDefaultDbsExt2IntColumnsInfo; }
        }
        public RemoteExcel(string szExcel2AdColumnsNames)
        {
            // _AppReg is static, so every new instance reassigns the shared field to
            // AppReg.Instance.
            _AppReg = AppReg.Instance;

            // For example, the group "[First Name,givenName,...]" makes a file column "First Name"
            // feed the internal column givenName.
            _extIntColInfoList = ExternalInternalInfo.GetExternalToInternalColInfoList(szExcel2AdColumnsNames);
            int nColsCnt = _extIntColInfoList.Length;

            _externalColNames = new Object[nColsCnt];
            _InternalColNames = new Object[nColsCnt]; 

            int idx = 0;
            foreach (ExternalInternalInfo.TblColInfoItem rec in _extIntColInfoList)
            {
                _externalColNames[idx] = rec.rdbExternal_tblColName;
                _InternalColNames[idx] = rec.rdbInternal_dbsColName;
                idx++;
            }
            // The template columns are built from the name arrays, so the internal table always
            // has every mapped internal column even when the file lacks some of them.
            _externalDataTable = CreatDataTableTemplate("Excel_Records", _externalColNames, true);
            _internalDataTable = CreatDataTableTemplate("TBL_Users", _InternalColNames, true);
        }

        #region RemoteExcel local members

        /// <summary>
        /// -1 means no TypeGuessRows value has been captured from the registry, so the restore step
        /// skips writing it.
        /// </summary>
        private int _TypeGuessRows = -1;
        #endregion RemoteExcel
        #region RemoteDbIntfc_Opts
        /// <summary>
        /// There is nothing to release: readers, connections and streams are opened and disposed
        /// inside each read method.
        /// </summary>
        public override void Dispose(bool disposing)
        {
            ;
        }
        /// <summary>
        /// Relies on DataSourceUrl having been set first; the overload below does not store the
        /// name it is given.
        /// </summary>
        public override bool Open()
        {
            return Open(m_dataSourceUrl);
        }
        /// <summary>
        /// Open only checks that the file exists and keeps no handle; reading happens later, in
        /// GetRows.
        /// </summary>
        public override bool Open(String szExcelFileName)
        {
            bool bRetVal = false;
            try
            {
                if (File.Exists(szExcelFileName))
                {
                    bRetVal = true;
                }
                else
                {
                    AppLogger.LogMsgErr1("RemoteExcel.cs: " + DataSourceType + ": Failed to open file: " + szExcelFileName);
                }
            }
            catch
            {
                bRetVal = false;
            }
            return bRetVal;
        }
        /// <summary>
        /// m_bStopGet is set after the single full read in ReadFileRows, and also by Abort or
        /// SimulateAbort, so any of these ends the caller's read loop.
        /// </summary>
        public override bool IsEOF()
        {
            if (m_bStopGet)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Both flags are set, but only m_bStopGet is read in this class, through IsEOF and
        /// SimulateAbort.
        /// </summary>
        public override void Abort() { m_bStopGet = true; m_bAbort = true; }

        public override bool SimulateAbort { get { return m_bStopGet; } set { m_bStopGet = value; } }
        
        #endregion RemoteDB_Base

        #region RemoteDbIntfc_Externals
        //---------------------
        public override String DataSourceUrl
        {
            get { return m_dataSourceUrl; }
            set { m_dataSourceUrl = value; }
        }
        public override String DataSourceType
        {
            get { return m_dataSourceType; }
            set { m_dataSourceType = value; }
        }
        /// <summary>
        /// Returns false: this source is not mandatory for the sync operation as a whole.
        /// </summary>
        public override bool IsDataSourceMandatoryForSyncOperationAsWhole() { return false; }
        #endregion RemoteDbIntfc_Externals
        //----------------------------------
        #region RemoteExcel LocalFunctions
        public override DataTable GetRows(int numOfRows)
        {
            // Clears the previous batch first, because the same internal table instance is
            // returned on every call.
            _internalDataTable.Clear();
            
            // ReadFileRows reads the entire file, so one GetRows call returns all rows.
            ReadFileRows(numOfRows, ref _externalDataTable);

            // An empty file or a failed read gives back the empty internal table, and the counters
            // stay unchanged.
            if (_externalDataTable.Rows.Count == 0)
            {
                AppLogger.LogMsgInfo3("Sync Process: RemoteExcelOledb.cs::GetRows[1]: return due to (numOfRetrievedRows==0), dt=" + _externalDataTable.ToString());
                return _internalDataTable;
            }

            for (int idx = 0; idx < _externalDataTable.Rows.Count; idx++)
            {
                try
                {
                    DataRow dataRow = _internalDataTable.NewRow();
                    foreach (ExternalInternalInfo.TblColInfoItem recInfo in _extIntColInfoList)
                    {
                        // The external table takes its columns from the file header, or is
                        // replaced outright on the ExcelDataReader path. A mapped column absent
                        // from the file is skipped, and the internal cell keeps its default.
                        if (_externalDataTable.Columns.Contains(recInfo.rdbExternal_tblColName) == true)
                        {
                            dataRow[recInfo.rdbInternal_dbsColName] = _externalDataTable.Rows[idx][recInfo.rdbExternal_tblColName];
                        }
                    }

                    // Only rows ProcessRowRecord accepts are added and counted as accepted; every
                    // row that gets this far increments _TotalRowsCnt.
                    if (ProcessRowRecord(ref dataRow) == true)
                    {
                        _internalDataTable.Rows.Add(dataRow);
                        _TotalAcceptedRowsCnt++;
                    }
                    _TotalRowsCnt++;
                }
                catch (Exception x)
                {
                    // An exception in one row is logged and that row is skipped. If the exception
                    // comes before the counter line, that row is not counted in _TotalRowsCnt.
                    AppLogger.LogMsgInfo3("Sync Process: RemoteDb.cs::GetRows[2]: Exception: " + x.Message.ToString());
                }
            }
            return _internalDataTable;
        }
        private void ReadFileRows(int numOfRows, ref DataTable dt)
        {
            // The extension is lowercased, so ".CSV" also takes the text-driver path; every other
            // extension goes to the Excel reader.
            string extName = Path.GetExtension(DataSourceUrl).ToLower();
            if (extName.Equals(".csv"))
            {
                Oledb_ReadFileCSV(DataSourceUrl, ref dt);
            }
            else
            {
                ReadFileExcel(DataSourceUrl, ref dt);
            }
            DbsHelper.PrintDataTable(dt, 1, 20);
            // Marks the source as exhausted after one read, which is what makes IsEOF true after
            // the first GetRows.
            m_bStopGet = true;
        }

        /// <summary>
        /// Reads the first sheet with ExcelDataReader and replaces the caller's table reference
        /// with the result, so columns come from the file rather than the template.
        /// </summary>
        private void GenProvider_ReadFileExcel(string DataSourceUrl, ref DataTable dt)
        {
            FileStream stream = null;
            IExcelDataReader excelReader = null;
            try
            {
                stream = File.Open(DataSourceUrl, FileMode.Open, FileAccess.Read);
                string extName = System.IO.Path.GetExtension(DataSourceUrl).ToLower();
                // Only .xls and .xlsx get a reader. Any other extension leaves excelReader null,
                // and the method returns with dt untouched; the finally block still closes the
                // stream.
                switch (extName)
                {
                    case ".xls":
                        //Reading from a binary Excel file ('97-2003 format; *.xls)
                        excelReader = ExcelReaderFactory.CreateBinaryReader(stream);
                        break;
                    case ".xlsx":
                        //Reading from a OpenXml Excel file (2007 format; *.xlsx)
                        excelReader = ExcelReaderFactory.CreateOpenXmlReader(stream);
                        break;
                }
                if (excelReader == null)
                {
                    return;
                }
                // The header row becomes the column names, which is what lets GetRows match them
                // against the mapping's external names.
                DataTable result = ExcelSheetReader.ReadFirstRowAsHeader(excelReader);

                dt = result;
                excelReader.Close();
                stream.Close();
            }

            catch (Exception ex)
            {
                // On failure the error is logged and dt keeps whatever it held before.
                AppLogger.LogMsgErr1("GenProvider_ReadFileExcel Exception: " + ex.ToString());
            }
            finally
            {
                if (excelReader != null)
                {
                    excelReader.Close();
                    excelReader.Dispose();
                    excelReader = null;
                }
                if (stream != null)
                {
                    stream.Close();
                    stream.Dispose();
                    stream = null;
                }
            }
        }
      /// <summary>
      /// Returns null when the file is missing, otherwise the same dTable it was given, filled by
      /// the adapter.
      /// </summary>
      public DataTable Oledb_ReadFileCSV(string path, ref DataTable dTable)
        {
            if (!File.Exists(path))
            {
                return null;
            }

            string fullPath = Path.GetFullPath(path);
            string file = Path.GetFileName(fullPath);
            string dir = Path.GetDirectoryName(fullPath);

            //create the "database" connection string
            string connString = "Provider=Microsoft.Jet.OLEDB.4.0;" + "Data Source=\"" + dir + "\\\";" + "Extended Properties=\"text;HDR=Yes;FMT=Delimited\"";
            //create the database query
            string query = "SELECT * FROM [" + file + "]";

            //create an OleDbDataAdapter to execute the query
            OleDbDataAdapter dAdapter = null;
            // The Jet text driver treats the directory as the database and the file name as the
            // table. HDR=Yes takes the first line as column names, and FMT=Delimited sets a
            // delimited text format.
            try
            {
                dAdapter = new OleDbDataAdapter(query, connString);
                // Fill adds the file rows into the existing table, whose template columns are
                // already present.
                dAdapter.Fill(dTable);
            }
            catch (InvalidOperationException x)
            {
                // Only InvalidOperationException is caught here; any other exception from Fill
                // passes to the caller.
                AppLogger.LogMsgErr1("Oledb_ReadFileCSV Using OLEDB Exception: " + x.ToString() );
            }
            finally
            {
                if (dAdapter != null) { dAdapter.Dispose(); }
                dAdapter = null;
            }
            return dTable;
        }
      private void ReadFileExcel(String szExcelFilePathName, ref DataTable dt)
      {
          // A flag value of exactly 1 selects OLE DB; any other value uses ExcelDataReader.
          if (AppReg.Instance.IsExcelUseOledbFlag == 1)
          {
              Oledb_ReadExcelFileToTable(szExcelFilePathName, ref dt);
          }
          else
          {
              GenProvider_ReadFileExcel(DataSourceUrl, ref dt);
          }
      }
        private void Oledb_ReadExcelFileToTable(String szExcelFilePathName, ref DataTable dt)    // http://www.connectionstrings.com/excel
        {                                                                                         // http://developer.spikesource.com/wiki/index.php/Cookbook:Oledb 
            // The OLE DB path clears the table itself before filling, unlike the text path.
            dt.Clear();

            OleDbConnection excelConnection = null;
            OleDbCommand excelCommand = null;
            OleDbDataAdapter excelDataAdapter = null;

            try
            {
                // Passing true also rewrites the driver's registry settings; the finally block
                // passes false to restore them.
                string szOledbConnectionString = OledbReadFileConnString(szExcelFilePathName, true);

                excelConnection = new OleDbConnection(szOledbConnectionString);
                excelConnection.Open();

                // This name is used when GetExcelSheetNames returns null or an empty list.
                string szFirstSheetName = "sheet1$";

                // The connection is already open, so GetExcelSheetNames leaves it open for the
                // query below.
                string[] excelSheets = GetExcelSheetNames(excelConnection);
                if (excelSheets != null && excelSheets.Length > 0)
                {
                    // The first name in the provider's schema table is used, in whatever order the
                    // provider returns the sheets.
                    szFirstSheetName = excelSheets[0];
                }

                excelCommand = new OleDbCommand("SELECT * FROM [" + szFirstSheetName + "]", excelConnection);

                excelDataAdapter = new OleDbDataAdapter();
                excelDataAdapter.SelectCommand = excelCommand;

                DbsHelper.PrintDataTable(dt);
                excelDataAdapter.Fill(dt);

                excelConnection.Close();

                // At trace level 100 or higher, each row is logged as its cell values joined with
                // "|".
                if (_AppReg.LoggerTraceLevel >= 100)
                {
                    int rcnt = 0;
                    int ccnt = 0;
                    String szRow = String.Empty;
                    foreach (DataRow row in dt.Rows)
                    {
                        szRow = String.Empty;
                        foreach (var value in row.ItemArray)
                        {
                            szRow = szRow + value.ToString() + "|";
                            ccnt++;
                        }
                        AppLogger.LogMsgInfo4("R[" + rcnt.ToString() + "]=" + szRow);
                        rcnt++;
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogger.LogMsgErr1("ReadExcelFileToTable Using OLEDB Exception: " + ex.ToString());
            }
            finally
            {
                // Runs even when reading fails, so the registry values changed at the start are
                // written back.
                OledbReadFileConnString(szExcelFilePathName, false);
                if (excelConnection != null) { excelConnection.Dispose(); }
                excelConnection = null;
                if (excelCommand != null) { excelCommand.Dispose(); }
                excelCommand = null;
                if (excelDataAdapter != null) { excelDataAdapter.Dispose(); }
                excelDataAdapter = null;
            }
        }
        private string OledbReadFileConnString(string filePathName, bool bSetRegistry)
        {
            // Returns null for a missing file; the registry is then neither changed nor restored.
            if (!File.Exists(filePathName))
            {
                return null;
            }

            String szConnectionString = String.Empty;

            string fullPath = Path.GetFullPath(filePathName);
            string file = Path.GetFileName(fullPath);
            string dir = Path.GetDirectoryName(fullPath);
            string extName = System.IO.Path.GetExtension(filePathName).ToLower();

            // With true, the method picks the connection string and forces the driver settings.
            // With false, it returns an empty string and only writes back the saved values.
            if (bSetRegistry == true)
            {
                string regPath = String.Empty;
                switch (extName)
                {
                    // A CSV file gets an empty connection string and no registry change;
                    // ReadFileRows never sends .csv files down this path.
                    case ".csv":
                        break;
                    case ".xlsx":
                        // .xlsx files use the ACE 12.0 provider with IMEX=1 and HDR=YES.
                        szConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;" + "Data Source=" + filePathName + ";Extended Properties=\"Excel 12.0 Xml;IMEX=1;HDR=YES\"";
                        regPath ="HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\Office\\12.0\\Access Connectivity Engine\\Engines\\Excel";
                        break;
                    default:
                        // Every other extension, including .xls, uses Jet 4.0 with Excel 8.0 and
                        // asks for mixed-type columns to be read as text.
                        szConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" + "Data Source=" + filePathName + ";Extended Properties=\"Excel 8.0;IMEX=1;HDR=Yes;TypeGuessRows=0;ImportMixedTypes=Text\"";
                        regPath = "HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\Jet\\4.0\\Engines\\Excel";    // http://www.connectionstrings.com/excel
                        break;
                }
                if (!regPath.Equals(String.Empty))
                {
                    _szConnectParamsRegPath = regPath;
                    // The ref overloads save the current registry value into the field before
                    // overwriting it, so the restore branch can put it back.
                    SetRegKeyValue (_szConnectParamsRegPath, "ImportMixedTypes", "Text", ref _szImportMixedTypesVal);
                    SetRegKeyValue (_szConnectParamsRegPath, "TypeGuessRows", 0, ref _TypeGuessRows);
                }
            }
            else
            {
                // Writes back only values that were actually captured: a non-empty string, or a
                // TypeGuessRows that is not -1.
                if (!String.IsNullOrEmpty(_szImportMixedTypesVal))
                {
                    SetRegKeyValue (_szConnectParamsRegPath, "ImportMixedTypes", _szImportMixedTypesVal);
                }
                if (_TypeGuessRows != -1)
                {
                    SetRegKeyValue (_szConnectParamsRegPath, "TypeGuessRows", _TypeGuessRows);
                }
            }
            
            return szConnectionString;
        }
        /// <summary>
        /// Holds the ImportMixedTypes value read before it was changed; null or empty means nothing
        /// is restored.
        /// </summary>
        private String _szImportMixedTypesVal;
        /// <summary>
        /// Reads the current value into valueToGet, then writes valueToSet. If the read fails,
        /// nothing is written and true is still returned; false comes only from a failed write or
        /// an exception.
        /// </summary>
        public static bool SetRegKeyValue(string szRegPathKeyName, string valueName, Int32 valueToSet, ref Int32 valueToGet)
        {
            bool bRetVal = true;
            try
            {
                if (GetRegKeyValue(szRegPathKeyName, valueName, ref valueToGet) == true)
                {
                    if (SetRegKeyValue(szRegPathKeyName, valueName, valueToSet) == false)
                    {
                        bRetVal = false;
                    }
                }
            }
            catch
            {
                bRetVal = false;
            }
            return bRetVal;
        }
        public static bool SetRegKeyValue(string szRegPathKeyName, string valueName, string valueToSet, ref String valueToGet)
        {
            bool bRetVal = true;
            try
            {
                if (GetRegKeyValue(szRegPathKeyName, valueName, ref valueToGet) == true)
                {
                    if (SetRegKeyValue(szRegPathKeyName, valueName, valueToSet) == false)
                    {
                        bRetVal = false;
                    }
                }
            }
            catch
            {
                bRetVal = false;
            }
            return bRetVal;
        }
        /// <summary>
        /// Any exception from Registry.SetValue, such as missing access rights to the key, is
        /// swallowed and reported as false.
        /// </summary>
        public static bool SetRegKeyValue(string szRegPathKeyName, string valueName, Int32 value)
        {
            bool bRetVal = true;
            try
            {
                // The int overload writes a DWord value and the string overload writes a String
                // value.
                Microsoft.Win32.Registry.SetValue(szRegPathKeyName, valueName, value, Microsoft.Win32.RegistryValueKind.DWord);
            }
            catch
            {
                bRetVal = false;
            }
            return bRetVal;
        }

        public static bool SetRegKeyValue(string szRegPathKeyName, string valueName, string value)
        {
            bool bRetVal = true;
            try
            {
                Microsoft.Win32.Registry.SetValue(szRegPathKeyName, valueName, value, Microsoft.Win32.RegistryValueKind.String);
            }
            catch
            {
                bRetVal = false;
            }
            return bRetVal;
        }
        public static bool GetRegKeyValue (string szRegPathKeyName, string valueName, ref Int32 value)
        {
            bool bRetVal = true;
            try
            {
                // A missing key or value name makes GetValue return null, and unboxing null to
                // Int32 throws, so the method returns false and leaves value unchanged.
                value = (Int32)(Microsoft.Win32.Registry.GetValue(szRegPathKeyName, valueName, null));
            }
            catch
            {
                bRetVal = false;
            }
            return bRetVal;
        }
        public static bool GetRegKeyValue(string szRegPathKeyName, string valueName, ref String value)
        {
            bool bRetVal = true;
            try
            {
                // If the value name is absent, GetValue returns the boxed RegistryValueKind
                // default, whose cast to String throws, so false is returned.
                value = (String)(Microsoft.Win32.Registry.GetValue(szRegPathKeyName, valueName, Microsoft.Win32.RegistryValueKind.String));
            }
            catch
            {
                bRetVal = false;
            }
            return bRetVal;
        }
        private Boolean m_bAbort;
        private String m_dataSourceUrl;
        /// <summary>
        /// m_bStopGet is the flag behind IsEOF and SimulateAbort.
        /// </summary>
        private Boolean m_bStopGet;
        private static AppReg _AppReg;
        /// <summary>
        /// Lists table names from the connection's schema, or returns null when the schema is null
        /// or any exception occurs.
        /// </summary>
        private string[] GetExcelSheetNames(OleDbConnection objConn)
        {
            DataTable dt = null;
            bool bOpenedForSchemaInfoOnly = false;
            String[] excelSheets = null;

           // Connect to the Excel Spreadsheet
            try
            {
                // Get the data table containing the schema
                if (objConn.State != ConnectionState.Open)
                {
                    // The connection is opened here only if the caller left it closed, and then
                    // closed again in finally; an open connection is left open.
                    objConn.Open();
                    bOpenedForSchemaInfoOnly = true;
                }
                dt = objConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null);
                if (dt == null)
                {
                    return null;
                }
                excelSheets = new String[dt.Rows.Count];
                
                int i = 0;

                foreach (DataRow row in dt.Rows)
                {
                    excelSheets[i] = row["TABLE_NAME"].ToString();
                    i++;
                }
            }
            catch (Exception)
            {
                return null;
            }

            finally
            {
                // Clean up
                if (objConn != null)
                {
                    if (bOpenedForSchemaInfoOnly == true)
                    { 
                        objConn.Close();
                    }
                }
                if (dt != null)
                {
                    // Only the schema table is disposed; the returned array holds copies of the
                    // name strings.
                    dt.Dispose();
                }
            }
            return excelSheets;
        }

        /// <summary>
        /// This overload changes the caller's table: it drops the "id", "FirstMidName" and
        /// "LastMidName" columns, ignoring any that are absent, before exporting.
        /// </summary>
        public void ExportTableToFile_CVS(DataTable dt, string szFilePathName)
        {
            if (dt == null || dt.Rows.Count == 0)
            {
                return;
            }

            try { dt.Columns.Remove("id"); }
            catch { ;}
            try { dt.Columns.Remove("FirstMidName"); }
            catch { ;}
            try { dt.Columns.Remove("LastMidName"); }
            catch { ;}

            String[] szColumnsList = new string[dt.Columns.Count];
            for (int c = 0; c < dt.Columns.Count; c++)
            {

                string szColName = dt.Columns[c].ToString();
                try
                {
                    // Each column name is replaced by its UI name from LocalDbConfig. If that
                    // lookup throws, the raw column name is used instead.
                    szColumnsList[c] = LocalDbConfig.Inst.tblColumnsConfig.ColItem(szColName).uiColName;
                }
                catch
                {
                    szColumnsList[c] = szColName;
                }
            }
            ExportTableToFile_CVS(dt, szFilePathName, szColumnsList);
        }
        /// <summary>
        /// A null or empty table writes no file at all, not even a header.
        /// </summary>
        public void ExportTableToFile_CVS(DataTable dt, string szFilePathName, String[] szColumnsNamesList)
        {
            if (dt == null || dt.Rows.Count == 0)
            {
                return;
            }

            StreamWriter sw = null;
            String szRow = String.Empty;
            try
            {
                // File.CreateText overwrites any existing file at that path.
                sw = File.CreateText(szFilePathName);

                //--
                string szColumnNames = String.Empty;
                // The supplied header names are used when given; otherwise the table's own column
                // names are used. Null entries are skipped.
                if (szColumnsNamesList != null)
                {
                    foreach (string colname in szColumnsNamesList)
                    {
                        if (colname != null)
                        {
                            // Every name is followed by a comma, so the header ends with a
                            // trailing comma; for example, columns A and B give "A,B,".
                            szColumnNames += colname.ToString() + ",";
                        }
                    }
                }
                else
                {
                    for (int i = 0; i < dt.Columns.Count; i++)
                    {
                        if (dt.Columns[i] != null)
                        {
                            szColumnNames += dt.Columns[i].ToString() + ",";
                        }
                    }
                }
                sw.WriteLine(szColumnNames);

                //--
                szRow = String.Empty;
                int ccnt = 0;
                foreach (DataRow row in dt.Rows)
                {
                    szRow = String.Empty;
                    foreach (var value in row.ItemArray)
                    {
                        // Each cell passes through DbsHelper.CsvField and is followed by a comma,
                        // so data lines also end with a trailing comma.
                        szRow = szRow + DbsHelper.CsvField(value) + ",";
                        ccnt++;
                    }
                    sw.WriteLine(szRow);
                }
            }
            catch (Exception x)
            {
                // The log includes the partly built row. Lines already written stay in the file,
                // because the writer is closed in finally.
                AppLogger.LogMsgInfo1(" Failed to Export File1:\n\r" + szFilePathName + "\n\rException: \n\r" + x.Message.ToString() + "\n\r szRow:" + szRow);
            }
            finally
            {
                if (sw != null)
                {
                    sw.Close();
                    sw.Dispose();
                    sw = null;
                }
            }
        }
        #endregion RemoteExcel_LocalFunctions
    }
}
