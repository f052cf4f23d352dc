using System;

using System.IO;


using System.Data;

using System.Windows.Forms;


namespace ADFinder.DBS
{
    class ExportDbs : IDisposable
    {
        public ExportDbs()
        {

        }
        /// <summary>
        /// Writes each row as comma-joined values, each followed by a trailing comma. A null or
        /// empty table returns before any file is created or overwritten; a failed write is
        /// logged and thrown on to the caller.
        /// </summary>
        public void ExportTableToFile_CVS(DataTable dt, string szFilePathName, string[] szColumnsNames)
        {
            if (dt == null || dt.Rows.Count == 0)
                return;

            // Declared outside the try so the finally can close a half-written file and the catch
            // can log the row being built.
            StreamWriter sw=null;
            string szRow = string.Empty;
            try
            {
                sw = File.CreateText(szFilePathName);
                // The header is the names passed in, or the table's column names when none are.
                if (szColumnsNames != null)
                    sw.WriteLine(String.Join(",", szColumnsNames) + ",");
                else
                {
                    string szHeader = string.Empty;
                    for (int i = 0; i < dt.Columns.Count; i++)
                    {
                        szHeader += dt.Columns[i].ToString() + ",";
                    }
                    sw.WriteLine(szHeader);
                }
                szRow = String.Empty;
                int nValues = 0;
                foreach (DataRow row in dt.Rows)
                {
                    szRow = String.Empty;
                    foreach (Object val in row.ItemArray)
                    {
                        szRow += DbsHelper.CsvField(val) + ",";
                        nValues++;
                    }
                    sw.WriteLine(szRow);
                }
            }
            catch (Exception e)
            {
                // A partial file may remain; the caller learns of the failure.
                string szErr = " Failed to Export File1:\n\r" + szFilePathName + "\n\rException: \n\r" + e.Message.ToString() + "\n\r szRow:" + szRow;
                AppLogger.LogMsgInfo1(szErr);
                throw;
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

        #region IDisposable Members

        public void Dispose()
        {
        }

        #endregion
    }
}
