namespace ADFinder.AppForm
{
    partial class TrialExpirationForm
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TrialExpirationForm));
            this.textBox1 = new System.Windows.Forms.TextBox();
            this.Lbl_CorDir_Site = new ADFinder.CustomControls.MyLinkLabel();
            this.textBox2 = new System.Windows.Forms.TextBox();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxTop)).BeginInit();
            this.panelTop.SuspendLayout();
            this.panelBottom.SuspendLayout();
            this.panelBackground.SuspendLayout();
            this.panelMiddle.SuspendLayout();
            this.SuspendLayout();
            // 
            // pictureBoxTop
            // 
            this.pictureBoxTop.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxTop.Image")));
            this.pictureBoxTop.Size = new System.Drawing.Size(491, 77);
            // 
            // panelTop
            // 
            this.panelTop.Size = new System.Drawing.Size(491, 77);
            // 
            // panelBottom
            // 
            this.panelBottom.Location = new System.Drawing.Point(0, 253);
            this.panelBottom.Size = new System.Drawing.Size(491, 59);
            // 
            // panelBackground
            // 
            this.panelBackground.Size = new System.Drawing.Size(491, 312);
            // 
            // glassButton1
            // 
            this.glassButton1.Location = new System.Drawing.Point(183, 14);
            // 
            // panelMiddle
            // 
            this.panelMiddle.Controls.Add(this.textBox2);
            this.panelMiddle.Location = new System.Drawing.Point(0, 77);
            this.panelMiddle.Size = new System.Drawing.Size(491, 176);
            // 
            // textBox1
            // 
            this.textBox1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBox1.BackColor = System.Drawing.Color.White;
            this.textBox1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox1.Font = new System.Drawing.Font("Microsoft Sans Serif", 12.096F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.textBox1.Location = new System.Drawing.Point(272, 23);
            this.textBox1.Multiline = true;
            this.textBox1.Name = "textBox1";
            this.textBox1.ReadOnly = true;
            this.textBox1.Size = new System.Drawing.Size(324, 87);
            this.textBox1.TabIndex = 7;
            this.textBox1.Text = "Your 30 days evaluation period has expired. Please click on the link below to purchase\r\n";
            // 
            // Lbl_CorDir_Site
            // 
            this.Lbl_CorDir_Site.AutoSize = true;
            this.Lbl_CorDir_Site.BackColor = System.Drawing.Color.White;
            this.Lbl_CorDir_Site.Cursor = System.Windows.Forms.Cursors.Hand;
            this.Lbl_CorDir_Site.Font = new System.Drawing.Font("Rockwell", 12.096F);
            this.Lbl_CorDir_Site.ForeColor = System.Drawing.SystemColors.ActiveCaption;
            this.Lbl_CorDir_Site.LinkBehavior = System.Windows.Forms.LinkBehavior.AlwaysUnderline;
            this.Lbl_CorDir_Site.LinkColor = System.Drawing.Color.Green;
            this.Lbl_CorDir_Site.Location = new System.Drawing.Point(200, 195);
            this.Lbl_CorDir_Site.Name = "Lbl_CorDir_Site";
            this.Lbl_CorDir_Site.Size = new System.Drawing.Size(94, 23);
            this.Lbl_CorDir_Site.TabIndex = 7;
            this.Lbl_CorDir_Site.TabStop = true;
            this.Lbl_CorDir_Site.Text = "Buy Now";
            this.Lbl_CorDir_Site.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.Lbl_CorDir_Site.VisitedLinkColor = System.Drawing.Color.Green;
            this.Lbl_CorDir_Site.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.Lbl_CorDir_urlPurchaseSite);
            // 
            // textBox2
            // 
            this.textBox2.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBox2.BackColor = System.Drawing.Color.White;
            this.textBox2.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox2.Font = new System.Drawing.Font("Microsoft Sans Serif", 12.096F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.textBox2.Location = new System.Drawing.Point(93, 29);
            this.textBox2.Multiline = true;
            this.textBox2.Name = "textBox2";
            this.textBox2.ReadOnly = true;
            this.textBox2.Size = new System.Drawing.Size(324, 87);
            this.textBox2.TabIndex = 8;
            this.textBox2.Text = "Your 30 days evaluation period has expired. Please click on the link below to purchase\r\n";
            // 
            // TrialExpirationForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(39)))), ((int)(((byte)(143)))), ((int)(((byte)(201)))));
            this.ClientSize = new System.Drawing.Size(495, 316);
            this.Controls.Add(this.Lbl_CorDir_Site);
            this.Name = "TrialExpirationForm";
            this.Text = "TrialExperation";
            this.Load += new System.EventHandler(this.corpDirTemplate1_Load);
            this.Controls.SetChildIndex(this.panelBackground, 0);
            this.Controls.SetChildIndex(this.Lbl_CorDir_Site, 0);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxTop)).EndInit();
            this.panelTop.ResumeLayout(false);
            this.panelBottom.ResumeLayout(false);
            this.panelBackground.ResumeLayout(false);
            this.panelMiddle.ResumeLayout(false);
            this.panelMiddle.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.TextBox textBox1;
        protected ADFinder.CustomControls.MyLinkLabel Lbl_CorDir_Site;
        private System.Windows.Forms.TextBox textBox2;
    }
}
