/*
 * Shows the column settings from Inst.tblColumnsConfig in a grid with one row per column: its
 * name, whether it is displayable and whether it is searchable. A borderless, topmost form holding
 * a Yes/No combo box is moved over whichever editable cell the pointer enters. When a choice is
 * committed, the form's screen position is mapped back to a cell and the choice is written there.
 * OK, Apply and IsSettingChanged all return true, and nothing is written back to the
 * configuration.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using static ADFinder.DBS.LocalDbConfig;

namespace ADFinder
{
    public partial class GeneralConfig : BaseFormPage
    {
        DataGridViewTextBoxColumn[] colBoxList;

        /// <summary>
        /// -1 means no cell; set on mouse enter and reset on mouse leave.
        /// </summary>
        int m_dgvCurrentColIdx = -1;
        int m_dgvCurrentRowIdx = -1;
        ComboBox m_comboBoxCell;

        Form m_comboBoxForm;

        public GeneralConfig(String szFormName)
            : base(szFormName)
        {
            InitializeComponent();

            //create a new custom combobox and validate event with the selectedindexchanged event
            m_comboBoxCell = new System.Windows.Forms.ComboBox();
            // Rows load True/False text from the configuration, so committing a choice puts Yes or
            // No in place of that text.
            m_comboBoxCell.Items.AddRange(new object[] { "Yes", "No" });
            m_comboBoxCell.Dock = System.Windows.Forms.DockStyle.Fill;
            m_comboBoxCell.SelectedIndexChanged += new System.EventHandler(comboBoxCell_SelectedIndexChanged);
            m_comboBoxCell.SelectionChangeCommitted += new System.EventHandler(comboBoxCell_SelectionChangeCommitted);
            // The key handler swallows every key, so the value can only change by picking from the
            // list.
            m_comboBoxCell.KeyPress += new System.Windows.Forms.KeyPressEventHandler(comboBoxCell_KeyPress);

            // The combo box lives in its own form so it can sit at a cell's screen coordinates
            // above the grid.
            m_comboBoxForm = new System.Windows.Forms.Form();
            m_comboBoxForm.Controls.Add(m_comboBoxCell);
            // Manual start position makes the Location set in SetFormLocationInRectangle take
            // effect.
            m_comboBoxForm.StartPosition = FormStartPosition.Manual;
            m_comboBoxForm.TopMost = true;
            m_comboBoxForm.ControlBox = false;
            m_comboBoxForm.ShowIcon = false;
            // Without a border the form's client area matches the cell rectangle, so
            // dgv_RectangleToCell can match its corner exactly.
            m_comboBoxForm.FormBorderStyle = FormBorderStyle.None;
        }

        public override bool ProcessButtonOK()
        {
            return true;
        }

        public override bool ProcessButtonApply()
        {
            return true;
        }

        public override bool IsSettingChanged()
        {
            // Always reports a change.
            return true;
        }

        private void GeneralConfig_Load(object sender, System.EventArgs e)
        {
            string[] colList =
            {
                "Column Name",
                "Displayable",
                "Searchable"
            };

            // Dgv_AddColumns clears the grid first, so the repeated call still ends with the same
            // three columns, and the designer's Column1 to Column3 are removed.
            Dgv_AddColumns(colList);
            Dgv_AddColumns(colList);
            Dgv_AddRows();

            // Fits the grid to its content; for example, a 25-pixel header and 4 rows of 24 give
            // 121.
            dgv1General.Height = 
                dgv1General.ColumnHeadersHeight +
                dgv1General.RowCount * dgv1General.RowTemplate.Height;

            // This mode requires every column to be NotSortable, which Dgv_AddColumns sets; the
            // selection mode is then switched to whole rows.
            dgv1General.SelectionMode = DataGridViewSelectionMode.ColumnHeaderSelect;
            dgv1General.Columns[1].Selected = false;

            // The name column is read-only, and the mouse-enter handler skips column 0.
            dgv1General.Columns[0].ReadOnly = true;
            dgv1General.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            dgv1General.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.YellowGreen;
        }

        private void Dgv_AddColumns(string []columnsList)
        {
            try
            {
                // If adding a column fails, the grid keeps the columns added so far.
                dgv1General.Columns.Clear();
                foreach (string nextColumnName in columnsList)
                {
                    DataGridViewTextBoxColumn col
                        = new DataGridViewTextBoxColumn();
                    col.Name = nextColumnName;
                    // Needed for ColumnHeaderSelect in the load handler; setting that mode throws
                    // InvalidOperationException while any column can be sorted automatically.
                    col.SortMode = DataGridViewColumnSortMode.NotSortable;
                    dgv1General.Columns.Add(col);
                }
            }
            catch
            {
            }
        }

        private void Dgv_AddRows()
        {
            dgv1General.Rows.Clear();

            // One row per configuration item in list order, with the booleans shown as True or
            // False.
            TblColumnsConfig.TblColInfoItem[] colInfoList = Inst.tblColumnsConfig.GetList();
            foreach (TblColumnsConfig.TblColInfoItem item in colInfoList)
            {
                string[] row =
                {
                    item.uiColName,
                    item.bShow.ToString(),
                    item.bSearchable.ToString()
                };
                dgv1General.Rows.Add(row);
            }
        }

        /// <summary>
        /// Moves the floating picker over the cell under the pointer and preloads it with that
        /// cell's text. Header cells (index -1) and the read-only name column (0) are ignored.
        /// </summary>
        private void dgv1General_CellMouseEnter(object sender, DataGridViewCellEventArgs e)
        {
            int curRowIdx = e.RowIndex;
            int curColIdx = e.ColumnIndex;
            if (curRowIdx <= -1 || curColIdx <= 0) return;

            Object val = dgv1General.Rows[curRowIdx].Cells[curColIdx].Value;
            string strVal = string.Empty;
            if (val != null)
                strVal = val.ToString();
            // Text is set rather than SelectedItem, so the combo shows the cell's raw text even
            // when it is neither Yes nor No.
            m_comboBoxCell.Text = strVal;
            m_dgvCurrentColIdx = curColIdx;
            m_dgvCurrentRowIdx = curRowIdx;

            //show combo-box over the cell in the dataGridView
             Rectangle colRect = dgv_CellToRectangle(dgv1General, curRowIdx, curColIdx);
            SetFormLocationInRectangle(colRect, m_comboBoxForm);
        }

        private void dgv1General_CellMouseLeave(object sender, DataGridViewCellEventArgs e)
        {
            // Cleared on every leave, including when the pointer moves from the grid onto the
            // floating form.
            m_dgvCurrentColIdx = -1;
            m_dgvCurrentRowIdx = -1;
            int curRowIdx = e.RowIndex;
            int curColIdx = e.ColumnIndex;
            if (curRowIdx <= -1 || curColIdx <= -1) return;

            Object val = dgv1General.Rows[curRowIdx].Cells[curColIdx].Value;
            string strVal = string.Empty;
            if (val != null)
                strVal = val.ToString();
        }

        /// <summary>
        /// The origin is the grid's top-left corner in screen coordinates, moved past any visible
        /// row and column headers. The widths of the cells to the left in the same row and the
        /// heights of the cells above in the same column are then added. Example: grid at screen
        /// (100,200), a 41-pixel row header, a 25-pixel column header, 100-pixel columns and
        /// 24-pixel rows put row 2, column 1 at (241,273) with size 100×24.
        /// </summary>
        private Rectangle dgv_CellToRectangle(DataGridView dgv, int rowIdx, int colIdx) 
        {
            //--> grid in screen Cordinates
            Rectangle rectScreen = dgv.RectangleToScreen(new Rectangle(0, 0, 10, 10));
            int rectScreenX = rectScreen.X;
            int rectSCreenY = rectScreen.Y;

            if (dgv.RowHeadersVisible)
                rectScreenX += dgv.RowHeadersWidth;
            if (dgv.ColumnHeadersVisible)
                rectSCreenY += dgv.ColumnHeadersHeight;
            //<--

            int posX = rectScreenX;
            int posY = rectSCreenY;
            for (int i = 0; i < colIdx; i++)
                posX += dgv1General.Rows[rowIdx].Cells[i].Size.Width;
            for (int i = 0; i < rowIdx; i++)
                posY += dgv1General.Rows[i].Cells[colIdx].Size.Height;
            Size cellSize = dgv1General.Rows[rowIdx].Cells[colIdx].Size;
            return new Rectangle(posX, posY, cellSize.Width, cellSize.Height);
        }

        /// <summary>
        /// Reverses dgv_CellToRectangle by stepping through column offsets, then row offsets, until
        /// one equals the rectangle's X or Y. Column widths are taken from row 0 and row heights
        /// from column 0. Both indexes come back as -1 when no column offset matches, and the row
        /// index stays -1 when no row offset matches.
        /// </summary>
        private void dgv_RectangleToCell(DataGridView dgv, Rectangle rectScreen, 
                                    ref int dgvRowIdx, ref int dgvColIdx)
        {
            // convert dgv native cordinates to screen cordinates
            Rectangle dgvScreenRectanle = dgv.RectangleToScreen(new Rectangle(0, 0, 10, 10));
            int dgvScreenX = dgvScreenRectanle.X;
            int dgvScreenY = dgvScreenRectanle.Y;

            if (dgv.RowHeadersVisible)
                dgvScreenX += dgv.RowHeadersWidth;
            if (dgv.ColumnHeadersVisible)
                dgvScreenY += dgv.ColumnHeadersHeight;
            
            // calc limits for loop
            int posX = dgvScreenX;
            int posY = dgvScreenY;
            int colCount = dgv.Columns.Count - 1;
            int rowCount = dgv.Rows.Count - 1;

            // find col
            int dgvCol = -1, dgvRow = -1;
            for (int i = 0; i <= colCount; i++)
            {
                // Needs an exact match, so only a corner placed by dgv_CellToRectangle is found.
                if (posX == rectScreen.X)
                {
                    dgvCol = i;
                    break;
                }
                posX += dgv1General.Rows[0].Cells[i].Size.Width;
            }
            if (dgvCol != -1)
            {
                // find row
                for (int i = 0; i <= rowCount; i++)
                {
                    if (posY == rectScreen.Y)
                    {
                        dgvRow = i;
                        break;
                    }
                    posY += dgv1General.Rows[i].Cells[0].Size.Height;
                }
            }

            dgvRowIdx = dgvRow;
            dgvColIdx = dgvCol;
        }

        private void SetFormLocationInRectangle(Rectangle cellRect, Form form)
        {
            form.Location = new Point(cellRect.X, cellRect.Y);
            form.Size = new System.Drawing.Size(cellRect.Width, cellRect.Height);
            form.BringToFront();
            form.Visible = true;
            form.Show();
        }
        private void comboBoxCell_SelectionChangeCommitted(object sender, EventArgs e)
        {
            // The stored indexes are reset when the pointer leaves the grid for the floating form,
            // so the cell is found from the form's position instead. The borderless client area
            // converted to screen coordinates starts at the form's location.
            Rectangle compRect = m_comboBoxForm.ClientRectangle;
            Rectangle compScreenRect = m_comboBoxForm.RectangleToScreen(compRect);
            int cellRowIdx = -1, cellColIdx = -1;
            dgv_RectangleToCell(dgv1General, compScreenRect, ref cellRowIdx, ref cellColIdx);
            if (cellRowIdx != -1 && cellColIdx != -1)
            {
                dgv1General.Rows[cellRowIdx].Cells[cellColIdx].Value =
                    m_comboBoxCell.SelectedItem;
                // Repaints the cell so the new value shows at once.
                dgv1General.InvalidateCell(cellColIdx, cellRowIdx); 
            }
        }

        private void comboBoxCell_SelectedIndexChanged(object sender, EventArgs e)
        {
        }


        private void comboBoxCell_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Cancels every typed character.
            e.Handled = true; 
        }

        private void dgv1General_CellEnter(object sender, DataGridViewCellEventArgs e)
        {
        }

        private void dgv1General_CellLeave(object sender, DataGridViewCellEventArgs e)
        {
        }
    }
}
