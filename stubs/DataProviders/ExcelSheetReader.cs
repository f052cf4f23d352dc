// One sheet of an ExcelDataReader reader as a DataTable whose first row gives the column names,
// the table that ExcelDataReader 2.x built with IsFirstRowAsColumnNames and AsDataSet. Version 3
// moved AsDataSet into a separate package; this reads the rows itself. Used by the Jet Excel
// stand-in (FileSources.cs) and by the program's own ExcelDataReader path.
using System;
using System.Data;
using System.Globalization;
using ExcelDataReader;

namespace ADFinder
{
    public static class ExcelSheetReader
    {
        /// <summary>
        /// Reads the reader's current sheet, from where the reader stands to the sheet's end, into a
        /// new table named after the sheet. Empty rows before the header are skipped, and so are
        /// empty rows after the last row that has a value. Each header cell names its column; an
        /// empty header cell gives "F1", "F2", ... by column position (as the Jet driver names
        /// them), and a repeated name gets "_1", "_2", ... appended. Columns are of type object
        /// and hold the values as the reader gives them (string, double, bool, DateTime, ...),
        /// DBNull for an empty cell. The reader is not advanced to another sheet.
        /// </summary>
        public static DataTable ReadFirstRowAsHeader(IExcelDataReader reader)
        {
            if (reader == null)
                throw new ArgumentNullException("reader");

            var table = new DataTable(reader.Name ?? string.Empty);
            table.Locale = CultureInfo.InvariantCulture;

            // The header: the first row with any value in it.
            bool haveHeader = false;
            while (!haveHeader && reader.Read())
            {
                object[] cells = Values(reader);
                if (IsEmpty(cells))
                    continue;
                for (int i = 0; i < cells.Length; i++)
                    table.Columns.Add(UniqueColumnName(table, HeaderText(cells[i]), i), typeof(object));
                haveHeader = true;
            }
            if (!haveHeader)
                return table;

            // Empty rows are held back until a row with a value follows them, so that the empty
            // rows at the end of a sheet (formatted but unused cells) give no rows.
            int pendingEmpty = 0;
            table.BeginLoadData();
            while (reader.Read())
            {
                object[] cells = Values(reader);
                if (IsEmpty(cells))
                {
                    pendingEmpty++;
                    continue;
                }
                for (; pendingEmpty > 0; pendingEmpty--)
                    table.Rows.Add(table.NewRow());

                // A value to the right of the last header cell gets a column of its own.
                for (int i = table.Columns.Count; i < cells.Length; i++)
                {
                    if (cells[i] != DBNull.Value)
                    {
                        while (table.Columns.Count <= i)
                            table.Columns.Add(UniqueColumnName(table, null, table.Columns.Count), typeof(object));
                    }
                }
                DataRow row = table.NewRow();
                int n = Math.Min(cells.Length, table.Columns.Count);
                for (int i = 0; i < n; i++)
                    row[i] = cells[i];
                table.Rows.Add(row);
            }
            table.EndLoadData();
            table.AcceptChanges();
            return table;
        }

        /// <summary>
        /// A column name not yet in the table (compared as DataTable compares them, ignoring case):
        /// the header text itself, "F" and the 1-based position when the text is empty, and the
        /// name with "_1", "_2", ... when it is taken.
        /// </summary>
        internal static string UniqueColumnName(DataTable table, string header, int ordinal)
        {
            string name = string.IsNullOrWhiteSpace(header)
                ? "F" + (ordinal + 1).ToString(CultureInfo.InvariantCulture)
                : header;
            string candidate = name;
            for (int k = 1; table.Columns.Contains(candidate); k++)
                candidate = name + "_" + k.ToString(CultureInfo.InvariantCulture);
            return candidate;
        }

        private static object[] Values(IExcelDataReader reader)
        {
            var cells = new object[reader.FieldCount];
            for (int i = 0; i < cells.Length; i++)
            {
                object value = reader.GetValue(i);
                var text = value as string;
                cells[i] = value == null || (text != null && text.Length == 0) ? DBNull.Value : value;
            }
            return cells;
        }

        private static bool IsEmpty(object[] cells)
        {
            foreach (object cell in cells)
            {
                if (cell != DBNull.Value)
                    return false;
            }
            return true;
        }

        private static string HeaderText(object cell)
        {
            if (cell == DBNull.Value)
                return null;
            if (cell is DateTime)
                return ((DateTime)cell).ToString(((DateTime)cell).TimeOfDay == TimeSpan.Zero ? "yyyy-MM-dd" : "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            return Convert.ToString(cell, CultureInfo.InvariantCulture);
        }
    }
}
