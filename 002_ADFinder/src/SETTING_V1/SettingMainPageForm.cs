/*
 * Settings dialog that lists the configured result columns in a grid with Displayable and
 * Searchable boxes, plus a phone-row option and a fade timeout in seconds. Load reads the column
 * config and AppReg into the controls. Every change keeps the rule that a hidden column is never
 * searchable. OK copies the grid and the other values back to the config items and AppReg, then
 * closes with DialogResult.OK.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using ADFinder.CustomControls;

using System.Net.Sockets;

using System.Data.SqlClient;


namespace ADFinder.SETTING_V1
{
    public class SettingMainPageForm : BaseFormPage
    {
        private System.Windows.Forms.Button butOk;
        private System.Windows.Forms.Button butCancel;
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Panel panelGrid;
        private ExControls.RoundCornerPanel roundCornerPanel1;
        private ADFinder.CustomControls.MyGridTable myGridTable1;
        private System.Windows.Forms.Panel panelParams;
        private ExControls.RoundCornerPanel roundCornerPanel2;
        private System.Windows.Forms.DataGridViewTextBoxColumn FieldName;
        private System.Windows.Forms.DataGridViewCheckBoxColumn Displayable;
        private System.Windows.Forms.DataGridViewCheckBoxColumn Searchable;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.NumericUpDown numericUpDown1;
        private System.Windows.Forms.CheckBox chkBox_OnlyPhoneRow;

        /// <summary>
        /// Set to true only at the very end of frmSettings_Load, once every control has been
        /// filled.
        /// </summary>
        private bool m_bOnLoadDone = false;

        public SettingMainPageForm()
        {
            Init();
        }

        /// <summary>
        /// With a form name, the form's own OK and Cancel buttons are hidden; the grid and the
        /// other controls are built the same way.
        /// </summary>
        public SettingMainPageForm(string szFormName)
            : base(szFormName)
        {
            Init();

            butOk.Visible = false;
            butCancel.Visible = false;
        }

        /// <summary>
        /// Shared by both constructors; InitializeComponent must run first, because the handlers
        /// below use myGridTable1.
        /// </summary>
        private void Init()
        {
            InitializeComponent();

            // Header resizing stays off while the form is built; frmSettings_Load switches it to
            // AutoSize.
            myGridTable1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;        

            // A ticked box is committed at once, so that the show/search rule runs on each change.
            myGridTable1.CurrentCellDirtyStateChanged += delegate { myGridTable1.CommitEdit(DataGridViewDataErrorContexts.Commit); };
            myGridTable1.CellValueChanged += delegate(object sender, DataGridViewCellEventArgs e)
            {
                // Only a column made hidden or made searchable needs the rule; the rule's own
                // clearing of Searchable does not run it again.
                string szColumn = myGridTable1.Columns[e.ColumnIndex].Name;
                // true.Equals counts a null or non-bool cell as unchecked rather than throwing.
                bool bChecked = true.Equals(myGridTable1[e.ColumnIndex, e.RowIndex].Value);
                if ((szColumn == "Displayable" && !bChecked) || (szColumn == "Searchable" && bChecked))
                    ChkBox_ShowOrSearch_CheckedChanged(sender, e);
            };
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }


        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();

            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SettingMainPageForm));
            ExControls.Helper.RadiusSetting roundCornerPanel2_Radiuses = new ExControls.Helper.RadiusSetting();
            ExControls.Helper.RadiusSetting roundCornerPanel1_Radiuses = new ExControls.Helper.RadiusSetting();
            DataGridViewCellStyle dataGridViewCellStyle1 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle2 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle3 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle4 = new DataGridViewCellStyle();
            this.butOk = new System.Windows.Forms.Button();
            this.butCancel = new System.Windows.Forms.Button();
            this.panelGrid = new System.Windows.Forms.Panel();
            this.panelParams = new System.Windows.Forms.Panel();
            this.roundCornerPanel2 = new ExControls.RoundCornerPanel(this.components);
            this.label2 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.numericUpDown1 = new System.Windows.Forms.NumericUpDown();
            this.chkBox_OnlyPhoneRow = new System.Windows.Forms.CheckBox();
            this.roundCornerPanel1 = new ExControls.RoundCornerPanel(this.components);
            this.myGridTable1 = new ADFinder.CustomControls.MyGridTable();
            this.FieldName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Displayable = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.Searchable = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.panelGrid.SuspendLayout();
            this.panelParams.SuspendLayout();
            this.roundCornerPanel2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown1)).BeginInit();
            this.roundCornerPanel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.myGridTable1)).BeginInit();
            this.SuspendLayout();
            // 
            // butOk
            // 
            this.butOk.BackColor = System.Drawing.Color.White;
            resources.ApplyResources(this.butOk, "butOk");
            this.butOk.Name = "butOk";
            this.butOk.UseVisualStyleBackColor = false;
            this.butOk.Click += new System.EventHandler(this.butOk_Click);
            // 
            // butCancel
            // 
            this.butCancel.BackColor = System.Drawing.Color.White;
            resources.ApplyResources(this.butCancel, "butCancel");
            this.butCancel.Name = "butCancel";
            this.butCancel.UseVisualStyleBackColor = false;
            this.butCancel.Click += new System.EventHandler(this.butCancel_Click);
            // 
            // panelGrid
            // 
            this.panelGrid.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(236)))), ((int)(((byte)(233)))), ((int)(((byte)(216)))));
            this.panelGrid.Controls.Add(this.roundCornerPanel1);
            resources.ApplyResources(this.panelGrid, "panelGrid");
            this.panelGrid.Name = "panelGrid";
            // 
            // panelParams
            // 
            this.panelParams.Controls.Add(this.roundCornerPanel2);
            resources.ApplyResources(this.panelParams, "panelParams");
            this.panelParams.Name = "panelParams";
            // 
            // roundCornerPanel2
            // 
            resources.ApplyResources(this.roundCornerPanel2, "roundCornerPanel2");
            this.roundCornerPanel2.BackColor = System.Drawing.Color.White;
            this.roundCornerPanel2.Controls.Add(this.label2);
            this.roundCornerPanel2.Controls.Add(this.label1);
            this.roundCornerPanel2.Controls.Add(this.numericUpDown1);
            this.roundCornerPanel2.Controls.Add(this.chkBox_OnlyPhoneRow);
            this.roundCornerPanel2.InnerBorderColor = System.Drawing.Color.Gray;
            this.roundCornerPanel2.InnerBorderEnabled = false;
            this.roundCornerPanel2.InnerBorderGap = 1F;
            this.roundCornerPanel2.InnerBorderRadius = 8F;
            this.roundCornerPanel2.Name = "roundCornerPanel2";
            this.roundCornerPanel2.OuterBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(160)))), ((int)(((byte)(200)))), ((int)(((byte)(200)))));
            this.roundCornerPanel2.OuterBorderEnabled = true;
            this.roundCornerPanel2.OuterBorderGap = 1F;
            this.roundCornerPanel2.OuterBorderRadius = 8F;
            roundCornerPanel2_Radiuses.BotLeft = 8F;
            roundCornerPanel2_Radiuses.BotRight = 8F;
            roundCornerPanel2_Radiuses.TopLeft = 8F;
            roundCornerPanel2_Radiuses.TopRight = 8F;
            this.roundCornerPanel2.Radiuses = roundCornerPanel2_Radiuses;
            this.roundCornerPanel2.Raduis = 8F;
            // 
            // label2
            // 
            resources.ApplyResources(this.label2, "label2");
            this.label2.Name = "label2";
            // 
            // label1
            // 
            resources.ApplyResources(this.label1, "label1");
            this.label1.Name = "label1";
            // 
            // numericUpDown1
            // 
            resources.ApplyResources(this.numericUpDown1, "numericUpDown1");
            this.numericUpDown1.Maximum = new decimal(new int[] {
            30,
            0,
            0,
            0});
            this.numericUpDown1.Minimum = new decimal(new int[] {
            5,
            0,
            0,
            0});
            this.numericUpDown1.Name = "numericUpDown1";
            this.numericUpDown1.Value = new decimal(new int[] {
            20,
            0,
            0,
            0});
            // 
            // chkBox_OnlyPhoneRow
            // 
            resources.ApplyResources(this.chkBox_OnlyPhoneRow, "chkBox_OnlyPhoneRow");
            this.chkBox_OnlyPhoneRow.Name = "chkBox_OnlyPhoneRow";
            // 
            // roundCornerPanel1
            // 
            resources.ApplyResources(this.roundCornerPanel1, "roundCornerPanel1");
            this.roundCornerPanel1.BackColor = System.Drawing.Color.White;
            this.roundCornerPanel1.Controls.Add(this.myGridTable1);
            this.roundCornerPanel1.InnerBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(160)))), ((int)(((byte)(200)))), ((int)(((byte)(200)))));
            this.roundCornerPanel1.InnerBorderEnabled = false;
            this.roundCornerPanel1.InnerBorderGap = 6F;
            this.roundCornerPanel1.InnerBorderRadius = 8F;
            this.roundCornerPanel1.Name = "roundCornerPanel1";
            this.roundCornerPanel1.OuterBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(160)))), ((int)(((byte)(200)))), ((int)(((byte)(200)))));
            this.roundCornerPanel1.OuterBorderEnabled = true;
            this.roundCornerPanel1.OuterBorderGap = 1F;
            this.roundCornerPanel1.OuterBorderRadius = 8F;
            roundCornerPanel1_Radiuses.BotLeft = 8F;
            roundCornerPanel1_Radiuses.BotRight = 8F;
            roundCornerPanel1_Radiuses.TopLeft = 8F;
            roundCornerPanel1_Radiuses.TopRight = 8F;
            this.roundCornerPanel1.Radiuses = roundCornerPanel1_Radiuses;
            this.roundCornerPanel1.Raduis = 8F;
            // 
            // myGridTable1
            // 
            this.myGridTable1.AllowUserToAddRows = false;
            this.myGridTable1.AllowUserToDeleteRows = false;
            resources.ApplyResources(this.myGridTable1, "myGridTable1");
            this.myGridTable1.BackgroundColor = System.Drawing.Color.White;
            this.myGridTable1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.myGridTable1.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.LightGray;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.064F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle1.Padding = new System.Windows.Forms.Padding(0, 6, 0, 6);
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.myGridTable1.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.myGridTable1.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.FieldName,
            this.Displayable,
            this.Searchable});
            this.myGridTable1.MyRowHeight = 35;
            this.myGridTable1.Name = "myGridTable1";
            this.myGridTable1.RowTemplate.Height = 35;
            this.myGridTable1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.myGridTable1.CellMouseEnter += new System.Windows.Forms.DataGridViewCellEventHandler(this.myGridTable1_CellMouseEnter);
            // 
            // FieldName
            // 
            this.FieldName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(180)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.Black;
            this.FieldName.DefaultCellStyle = dataGridViewCellStyle2;
            resources.ApplyResources(this.FieldName, "FieldName");
            this.FieldName.Name = "FieldName";
            this.FieldName.ReadOnly = true;
            // 
            // Displayable
            // 
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle3.NullValue = false;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(180)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black;
            this.Displayable.DefaultCellStyle = dataGridViewCellStyle3;
            this.Displayable.FillWeight = 120F;
            resources.ApplyResources(this.Displayable, "Displayable");
            this.Displayable.Name = "Displayable";
            this.Displayable.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.Displayable.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            // 
            // Searchable
            // 
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle4.NullValue = false;
            dataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(180)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            dataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.Black;
            this.Searchable.DefaultCellStyle = dataGridViewCellStyle4;
            this.Searchable.FillWeight = 120F;
            resources.ApplyResources(this.Searchable, "Searchable");
            this.Searchable.Name = "Searchable";
            this.Searchable.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.Searchable.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            // 
            // SettingMainPageForm
            // 
            resources.ApplyResources(this, "$this");
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(236)))), ((int)(((byte)(233)))), ((int)(((byte)(216)))));
            this.Controls.Add(this.panelParams);
            this.Controls.Add(this.panelGrid);
            this.Controls.Add(this.butCancel);
            this.Controls.Add(this.butOk);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.HelpButton = true;
            this.Name = "SettingMainPageForm";
            this.ShowInTaskbar = false;
            this.TopMost = true;
            this.Load += new System.EventHandler(this.frmSettings_Load);
            this.panelGrid.ResumeLayout(false);
            this.panelParams.ResumeLayout(false);
            this.roundCornerPanel2.ResumeLayout(false);
            this.roundCornerPanel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown1)).EndInit();
            this.roundCornerPanel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.myGridTable1)).EndInit();
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Styles the grid, adds one row per column in config order, then sets the phone box,
        /// applies the show/search rule and loads the timeout.
        /// </summary>
        private void frmSettings_Load(object sender, EventArgs e)
        {
            myGridTable1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            myGridTable1.EnableHeadersVisualStyles = false;
            DataGridViewCellStyle colHeaderStyle = myGridTable1.ColumnHeadersDefaultCellStyle;
            myGridTable1.RowHeadersVisible = false;
            myGridTable1.ColumnHeadersVisible = true;

            myGridTable1.MyRowCellSytle_Padding(3, 3, -1, 3);
            myGridTable1.MyRowHeight = 30;

            Color gridLineColor = Color.FromArgb(255, 250, 250, 250);
            colHeaderStyle.BackColor = Color.FromArgb(255, Color.Cyan);
            colHeaderStyle.Font = new Font(colHeaderStyle.Font.FontFamily, colHeaderStyle.Font.Size, FontStyle.Bold);
            myGridTable1.GridColor = gridLineColor;
            colHeaderStyle.ForeColor = Color.FromArgb(255, 24, 102, 139);


            //
            // init the form according to the columns config
            //
            DBS.LocalDbConfig.Inst.tblColumnsConfig.GetList();

            ADFinder.DBS.LocalDbConfig.TblColumnsConfig.TblColInfoItem[] ColInfos =
                ADFinder.DBS.LocalDbConfig.Inst.tblColumnsConfig.GetList();

            // For each position i, adds the items whose uiColOrder equals i, so rows come out
            // sorted: orders {2,0,1} give rows 0, 1, 2. An item whose order is at or above the
            // item count is never added, and two items with the same order both are.
            for (int i = 0; i < ColInfos.Length; i++)
            {
                foreach (ADFinder.DBS.LocalDbConfig.TblColumnsConfig.TblColInfoItem colInfo in ColInfos)
                {
                    if (i == colInfo.uiColOrder)
                    {
                        SetGui(null, colInfo.uiColOrder, colInfo.dbsColName);
                    }
                }
            }

            // Any nonzero stored value ticks the box.
            chkBox_OnlyPhoneRow.Checked = AppReg.Instance.SiSearchResultIncludePhone == 0 ? false : true;
            SyncShowAndSearchFieldsCheckBoxes();

            {
                // The timeout is stored in milliseconds but shown in whole seconds and clamped to
                // the control's 5–30 range: 45000 gives 30, and 2500 gives 2 and then 5.
                int HideFormFadingTimeoutSeconds = AppReg.Instance.HideFormFadingTimeout / 1000;
                HideFormFadingTimeoutSeconds = Math.Min(HideFormFadingTimeoutSeconds, (int)numericUpDown1.Maximum);
                HideFormFadingTimeoutSeconds = Math.Max(HideFormFadingTimeoutSeconds, (int)numericUpDown1.Minimum);
                numericUpDown1.Value = HideFormFadingTimeoutSeconds;
                m_bOnLoadDone = true;
            }
        }

        /// <summary>
        /// Matches each grid row to a config item through the display name in the first cell and
        /// copies both boxes into it. Rows with no name are skipped. If a cell holds no bool, the
        /// cast throws and is swallowed, and the search goes on to the remaining items.
        /// </summary>
        public bool ProcessButtonOK()
        {
            ADFinder.DBS.LocalDbConfig.TblColumnsConfig.TblColInfoItem[] ColInfos =
                ADFinder.DBS.LocalDbConfig.Inst.tblColumnsConfig.GetList();

            for (int gridRow = 0; gridRow < myGridTable1.Rows.Count; gridRow++)
            {
                if (myGridTable1.Rows[gridRow].Cells[0].Value != null)
                {
                    string checkRow = myGridTable1.Rows[gridRow].Cells[0].Value.ToString();

                    for (int i = 0; i < ColInfos.Length; i++)
                    {
                        string szColName = ColInfos[i].uiColName;
                        try
                        {
                            if (checkRow.Equals(szColName))
                            {
                                ColInfos[i].bShow = (System.Boolean)myGridTable1.Rows[gridRow].Cells["Displayable"].Value;
                                ColInfos[i].bSearchable = (System.Boolean)myGridTable1.Rows[gridRow].Cells["Searchable"].Value;
                                break;
                            }
                        }
                        catch { }
                    }
                }
            }

            AppReg.Instance.SiSearchResultIncludePhone = this.chkBox_OnlyPhoneRow.Checked ? 1 : 0;
            // Seconds back to milliseconds: 20 becomes 20000.
            AppReg.Instance.HideFormFadingTimeout = ((int)numericUpDown1.Value) * 1000;

            this.DialogResult = DialogResult.OK;
            this.Close();

            return true;
        }

        private void butOk_Click(object sender, EventArgs e)
        {
            ProcessButtonOK();
        }

        private void butCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        /// <summary>
        /// Looks up a config item by its database column name.
        /// </summary>
        private ADFinder.DBS.LocalDbConfig.TblColumnsConfig.TblColInfoItem ColInfo(string dbsColName)
        {
            return ADFinder.DBS.LocalDbConfig.Inst.tblColumnsConfig.ColItem(dbsColName);
        }

        /// <summary>
        /// Adds a row only for items flagged bShowInSetting, filling the first three columns in
        /// order: name, Displayable, Searchable.
        /// </summary>
        private void SetGui(Control parent, int order, string dbsColName)
        {
            if (ColInfo(dbsColName).bShowInSetting)
            {
                int gridRow = myGridTable1.Rows.Add();
                DataGridViewRow theRow = myGridTable1.Rows[gridRow];

                string cellName = myGridTable1.Columns[0].Name;
                theRow.Cells[cellName].Value = ColInfo(dbsColName).uiColName;

                cellName = myGridTable1.Columns[1].Name;
                theRow.Cells[cellName].Value = ColInfo(dbsColName).bShow;

                cellName = myGridTable1.Columns[2].Name;
                theRow.Cells[cellName].Value = ColInfo(dbsColName).bSearchable;
            }
        }

        //
        // clear Searchable for items that are not Displayable
        //
        private void SyncShowAndSearchFieldsCheckBoxes()
        {
            // A Displayable cell that holds no bool throws on the cast and leaves that row
            // unchanged.
            for (int gridRow = 0; gridRow < myGridTable1.Rows.Count; gridRow++)
            {
                try
                {
                    System.Boolean isDisplayable = (System.Boolean)myGridTable1.Rows[gridRow].Cells["Displayable"].Value;
                    if (!isDisplayable)
                    {
                        myGridTable1.Rows[gridRow].Cells["Searchable"].Value = false;
                    }
                }
                catch { }
            }
        }

        /// <summary>
        /// Runs the hidden-means-not-searchable rule again over every row.
        /// </summary>
        private void ChkBox_ShowOrSearch_CheckedChanged(object sender, EventArgs e)
        {
            SyncShowAndSearchFieldsCheckBoxes();
        }

        private void Form_W_TextChanged(object sender, EventArgs e)
        {

        }

        private void roundCornerPanel1_MouseHover(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Moves the current cell to the cell under the mouse; header cells (index -1) and cells
        /// not on screen are ignored.
        /// </summary>
        private void myGridTable1_CellMouseEnter(object sender, DataGridViewCellEventArgs e)
        {
            if (e.ColumnIndex != -1 && e.RowIndex != -1 && myGridTable1[e.ColumnIndex, e.RowIndex].Displayed)
            {
                myGridTable1.CurrentCell = myGridTable1[e.ColumnIndex, e.RowIndex];
            }
        }
    }
}
