namespace ADFinder
{
    partial class GeneralConfig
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
            this.panelDgv1 = new System.Windows.Forms.Panel();
            this.dgv1General = new System.Windows.Forms.DataGridView();
            this.Column1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column2 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column3 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.panelDgv1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgv1General)).BeginInit();
            this.SuspendLayout();
            // 
            // panelDgv1
            // 
            this.panelDgv1.Controls.Add(this.dgv1General);
            this.panelDgv1.Location = new System.Drawing.Point(28, 12);
            this.panelDgv1.Name = "panelDgv1";
            this.panelDgv1.Size = new System.Drawing.Size(409, 351);
            this.panelDgv1.TabIndex = 1;
            // 
            // dgv1General
            // 
            this.dgv1General.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgv1General.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Column1,
            this.Column2,
            this.Column3});
            this.dgv1General.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dgv1General.Location = new System.Drawing.Point(0, 0);
            this.dgv1General.Name = "dgv1General";
            this.dgv1General.RowTemplate.Height = 24;
            this.dgv1General.Size = new System.Drawing.Size(409, 351);
            this.dgv1General.TabIndex = 0;
            this.dgv1General.CellLeave += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgv1General_CellLeave);
            this.dgv1General.CellMouseLeave += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgv1General_CellMouseLeave);
            this.dgv1General.CellMouseEnter += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgv1General_CellMouseEnter);
            this.dgv1General.CellEnter += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgv1General_CellEnter);
            // 
            // Column1
            // 
            this.Column1.HeaderText = "Column1";
            this.Column1.Name = "Column1";
            // 
            // Column2
            // 
            this.Column2.HeaderText = "Column2";
            this.Column2.Name = "Column2";
            // 
            // Column3
            // 
            this.Column3.HeaderText = "Column3";
            this.Column3.Name = "Column3";
            // 
            // GeneralConfig
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(469, 385);
            this.Controls.Add(this.panelDgv1);
            this.Name = "GeneralConfig";
            this.Text = "QueryConfig";
            this.Load += new System.EventHandler(this.GeneralConfig_Load);
            this.panelDgv1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgv1General)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Panel panelDgv1;
        private System.Windows.Forms.DataGridView dgv1General;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column1;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column2;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column3;
    }
}
