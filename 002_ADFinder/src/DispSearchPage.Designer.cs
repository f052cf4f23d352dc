namespace ADFinder
{
    partial class DispSearchPage
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.tableLayoutPanel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // tableLayoutPanel1
            // 
            string[] columnsNames =
            {
                "Field",
                "Displayable",
                "Searchable",
                "Search1",
                "Search2",
                "Search3"
            };
            SetTableLayoutCoiumns(this.tableLayoutPanel1, columnsNames);
            for (int rowIdx = 1; rowIdx < 10; rowIdx++)
                AddTableLayoutRow(this.tableLayoutPanel1, rowIdx, "RowHeader" + rowIdx.ToString());
            this.tableLayoutPanel1.Size = new System.Drawing.Size(636, 428);
            // 
            // DispSearchPage
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(670, 448);
            this.tableLayoutPanel1.TabIndex = 0;
            this.Controls.Add(this.tableLayoutPanel1);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.ResumeLayout(false);

        }

        private void AddTableLayoutRow(System.Windows.Forms.TableLayoutPanel tableLayoutPanel, int rowIdx, string rowHeaderText)
        {
            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23F));
            tableLayoutPanel.RowCount += 1;

            for (int colIdx = 0; colIdx < tableLayoutPanel.ColumnCount; colIdx++)
            {
                System.Windows.Forms.Label headerLabel = new System.Windows.Forms.Label();
                if (colIdx == 0)
                {
                    headerLabel.Text = rowHeaderText;
                    headerLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
                    tableLayoutPanel.Controls.Add(headerLabel, colIdx, rowIdx);
                }
                else
                {
                    System.Windows.Forms.RadioButton rb = new System.Windows.Forms.RadioButton();
                    rb.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter;
                    // The buttons share one panel, so each one toggles on its own instead of
                    // unchecking all the others.
                    rb.AutoCheck = false;
                    rb.Click += delegate { rb.Checked = !rb.Checked; };
                    rb.TabIndex = 0;
                    tableLayoutPanel.Controls.Add(rb, colIdx, rowIdx);
                }
            }
        }

        private void SetTableLayoutCoiumns(System.Windows.Forms.TableLayoutPanel tableLayoutPanel, string[] columnsNames)
        {
            int columnsCount = columnsNames.Length;
            tableLayoutPanel.ColumnCount = columnsCount;

            for (int colIdx = 0; colIdx < columnsCount; colIdx++)
            {
                System.Windows.Forms.Label headerLabel = new System.Windows.Forms.Label();
                headerLabel.Text = columnsNames[colIdx];
                headerLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
                tableLayoutPanel.Controls.Add(headerLabel, colIdx, 0);
                tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 23F));
            }

            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23F));
            tableLayoutPanel.RowCount += 1;
        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.Label Lbl_Field_Surname;
        private System.Windows.Forms.Label Lbl_Field_Phone;
        private System.Windows.Forms.Label Lbl_Field_Mobile;
        private System.Windows.Forms.Label Lbl_Field_Fax;
        private System.Windows.Forms.Label Lbl_Field_Email;
        private System.Windows.Forms.Label Lbl_Field_Office;
        private System.Windows.Forms.Label Lbl_Field_Title;
        private System.Windows.Forms.Label Lbl_Field_Department;
        private System.Windows.Forms.Label Lbl_Field_Notes;
        private System.Windows.Forms.Label label12;
        private System.Windows.Forms.Label label13;
        private System.Windows.Forms.Label label14;
        private System.Windows.Forms.Label label15;
        private System.Windows.Forms.Label label16;
        private System.Windows.Forms.Label label17;
        private System.Windows.Forms.Label Lbl_Field_Name;
        private System.Windows.Forms.CheckBox CB_ShowSurname;
        private System.Windows.Forms.CheckBox CB_ShowPhone;
        private System.Windows.Forms.CheckBox CB_ShowFax;
        private System.Windows.Forms.CheckBox CB_ShowMobile;
        private System.Windows.Forms.CheckBox CB_ShowEmail;
        private System.Windows.Forms.CheckBox CB_ShowOffice;
        private System.Windows.Forms.CheckBox CB_ShowDepartment;
        private System.Windows.Forms.CheckBox CB_ShowTitle;
        private System.Windows.Forms.CheckBox CB_ShowNotes;
        private System.Windows.Forms.CheckBox CB_SearchSurname;
        private System.Windows.Forms.CheckBox CB_SearchPhone;
        private System.Windows.Forms.CheckBox CB_SearchFax;
        private System.Windows.Forms.CheckBox CB_SearchMobile;
        private System.Windows.Forms.CheckBox CB_SearchEmail;
        private System.Windows.Forms.CheckBox CB_SearchOffice;
        private System.Windows.Forms.CheckBox CB_SearchDepartment;
        private System.Windows.Forms.CheckBox CB_SearchTitle;
        private System.Windows.Forms.CheckBox CB_SearchNotes;
        private System.Windows.Forms.Panel Panel_Surname_SearchMethod;
        private System.Windows.Forms.RadioButton RB_Surname_SearchMethod_Middle;
        private System.Windows.Forms.RadioButton RB_Surname_SearchMethod_Begin;
        private System.Windows.Forms.RadioButton RB_Surname_SearchMethod_Match;
        private System.Windows.Forms.Panel Panel_Name_SearchMethod;
        private System.Windows.Forms.RadioButton RB_Name_SearchMethod_Middle;
        private System.Windows.Forms.RadioButton RB_Name_SearchMethod_Begin;
        private System.Windows.Forms.RadioButton RB_Name_SearchMethod_Match;
        private System.Windows.Forms.Panel Panel_Phone_SearchMethod;
        private System.Windows.Forms.RadioButton radioButton1;
        private System.Windows.Forms.RadioButton radioButton2;
        private System.Windows.Forms.RadioButton radioButton3;
        private System.Windows.Forms.Panel Panel_Notes_SearchMethod;
        private System.Windows.Forms.RadioButton radioButton22;
        private System.Windows.Forms.RadioButton radioButton23;
        private System.Windows.Forms.RadioButton radioButton24;
        private System.Windows.Forms.Panel Panel_Title_SearchMethod;
        private System.Windows.Forms.RadioButton radioButton19;
        private System.Windows.Forms.RadioButton radioButton20;
        private System.Windows.Forms.RadioButton radioButton21;
        private System.Windows.Forms.Panel Panel_Department_SearchMethod;
        private System.Windows.Forms.RadioButton radioButton16;
        private System.Windows.Forms.RadioButton radioButton17;
        private System.Windows.Forms.RadioButton radioButton18;
        private System.Windows.Forms.Panel Panel_Office_SearchMethod;
        private System.Windows.Forms.RadioButton radioButton13;
        private System.Windows.Forms.RadioButton radioButton14;
        private System.Windows.Forms.RadioButton radioButton15;
        private System.Windows.Forms.Panel Panel_Email_SearchMethod;
        private System.Windows.Forms.RadioButton radioButton10;
        private System.Windows.Forms.RadioButton radioButton11;
        private System.Windows.Forms.RadioButton radioButton12;
        private System.Windows.Forms.Panel Panel_Mobile_SearchMethod;
        private System.Windows.Forms.RadioButton radioButton7;
        private System.Windows.Forms.RadioButton radioButton8;
        private System.Windows.Forms.RadioButton radioButton9;
        private System.Windows.Forms.Panel Panel_Fax_SearchMethod;
        private System.Windows.Forms.RadioButton radioButton4;
        private System.Windows.Forms.RadioButton radioButton5;
        private System.Windows.Forms.RadioButton radioButton6;
        private System.Windows.Forms.CheckBox CB_ShowName;
        private System.Windows.Forms.CheckBox CB_OnlyPhoneRow;
        private System.Windows.Forms.CheckBox CB_SearchName;
    }
}
