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
        /// empty table returns before any file is created or overwritten.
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
                // A header line is written only when szColumnsNames is null; names passed in are
                // never written.
                if (szColumnsNames == null)
                {
                    string szHeader = string.Empty;
                    for (int i = 0; i < dt.Columns.Count; i++)
                    {
                        szHeader += dt.Columns[i].ToString() + ",";
                    }
                    sw.WriteLine(szHeader);
                }
                szRow = String.Empty;
                int iRow = 0;
                foreach (DataRow row in dt.Rows)
                {
                    szRow = String.Empty;
                    foreach (Object val in row.ItemArray)
                    {
                        // DBNull values come out as empty fields.
                        szRow += val.ToString() + ",";
                        iRow++;
                    }
                    sw.WriteLine(szRow);
                }
            }
            catch (Exception e)
            {
                // Failures are logged, not thrown, so the caller cannot tell the export failed and
                // a partial file may remain.
                string szErr = " Failed to Export File1:\n\r" + szFilePathName + "\n\rException: \n\r" + e.Message.ToString() + "\n\r szRow:" + szRow;
                AppLogger.LogMsgInfo1(szErr);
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
