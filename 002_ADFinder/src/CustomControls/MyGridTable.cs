/*
 * A DataGridView with helpers that set row height, adjust default cell padding one side at a time,
 * rebuild all columns as unsortable text columns from a list of names, and add rows either as
 * prepared rows or as string arrays.
 */
using System.ComponentModel;
using System.Windows.Forms;

namespace ADFinder.CustomControls
{
    public class MyGridTable : System.Windows.Forms.DataGridView 
    {
        private System.ComponentModel.IContainer components;

        public MyGridTable()
        {
            InitializeComponent();
        }
        protected override void OnPaint(PaintEventArgs pe)
        {
            base.OnPaint(pe);
        }

        /// <summary>
        /// This works through the row template, so it sets the height of rows created after the
        /// change.
        /// </summary>
        public int MyRowHeight
        {
            get
            {
                return RowTemplate.Height;
            }
            set
            {
                RowTemplate.Height = value;
            }
        }

        /// <summary>
        /// Passing -1 for a side keeps that side's current padding; for example, (5, -1, 5, -1)
        /// changes only left and right to 5.
        /// </summary>
        public void MyRowCellSytle_Padding(int left, int top,int right,int bottom)
        {
            left = left == -1 ? RowsDefaultCellStyle.Padding.Left : left;
            top = top == -1 ? RowsDefaultCellStyle.Padding.Top : top;
            right = right == -1 ? RowsDefaultCellStyle.Padding.Right : right;
            bottom = bottom == -1 ? RowsDefaultCellStyle.Padding.Bottom : bottom;

            DataGridViewCellStyle padding = new DataGridViewCellStyle();

            padding.Padding = new System.Windows.Forms.Padding(left, top, right, bottom);

            RowsDefaultCellStyle.Padding = padding.Padding;
        }
        /// <summary>
        /// Existing columns are cleared first, so each call replaces the whole column set. An
        /// exception during the rebuild is swallowed, which can leave only the columns added before
        /// it.
        /// </summary>
        public void AddColumns(string []columnsList)
        {
            try
            {
                Columns.Clear();
                
                foreach(string colName in columnsList)
                {
                    DataGridViewTextBoxColumn dataCol = new DataGridViewTextBoxColumn();
                    dataCol.Name = colName;
                    dataCol.SortMode = DataGridViewColumnSortMode.NotSortable;
                    Columns.Add(dataCol);
                }
            }
            catch
            {
            }
        }

        public void AddRow(DataGridViewRow dataGridViewRow)
        {
            Rows.Add(dataGridViewRow);
        }

        /// <summary>
        /// Values fill cells in column order, so the columns from AddColumns must exist before this
        /// is called.
        /// </summary>
        public void AddRow(string []szColItems)
        {
            Rows.Add(szColItems);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
        }
    }
}
