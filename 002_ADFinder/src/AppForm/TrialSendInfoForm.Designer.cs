namespace ADFinder.AppForm
{
    partial class TrialSendInfoForm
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TrialSendInfoForm));
            this.comboBox_Country = new System.Windows.Forms.ComboBox();
            this.tbox_Email = new System.Windows.Forms.TextBox();
            this.tbox_Name = new System.Windows.Forms.TextBox();
            this.lbl_country = new System.Windows.Forms.Label();
            this.lbl_email = new System.Windows.Forms.Label();
            this.lbl_StatusLine = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.lbl_name = new System.Windows.Forms.Label();
            this.btn_Cancel = new EnhancedGlassButton.GlassButton();
            this.linkLabel_Privacy = new ADFinder.CustomControls.MyLinkLabel();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxTop)).BeginInit();
            this.panelTop.SuspendLayout();
            this.panelBottom.SuspendLayout();
            this.panelBackground.SuspendLayout();
            this.panelMiddle.SuspendLayout();
            this.panelMiddleRight.SuspendLayout();
            this.SuspendLayout();
            // 
            // pictureBoxTop
            // 
            this.pictureBoxTop.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxTop.Image")));
            this.pictureBoxTop.Size = new System.Drawing.Size(481, 91);
            // 
            // panelTop
            // 
            this.panelTop.Size = new System.Drawing.Size(481, 91);
            // 
            // panelBottom
            // 
            this.panelBottom.Controls.Add(this.btn_Cancel);
            this.panelBottom.Location = new System.Drawing.Point(0, 364);
            this.panelBottom.Size = new System.Drawing.Size(481, 59);
            this.panelBottom.Controls.SetChildIndex(this.glassButton1, 0);
            this.panelBottom.Controls.SetChildIndex(this.btn_Cancel, 0);
            // 
            // panelBackground
            // 
            this.panelBackground.Size = new System.Drawing.Size(481, 423);
            // 
            // panelMiddle
            // 
            this.panelMiddle.Size = new System.Drawing.Size(481, 273);
            // 
            // panelMiddleRight
            // 
            this.panelMiddleRight.Controls.Add(this.lbl_name);
            this.panelMiddleRight.Controls.Add(this.label4);
            this.panelMiddleRight.Controls.Add(this.linkLabel_Privacy);
            this.panelMiddleRight.Controls.Add(this.comboBox_Country);
            this.panelMiddleRight.Controls.Add(this.lbl_StatusLine);
            this.panelMiddleRight.Controls.Add(this.tbox_Email);
            this.panelMiddleRight.Controls.Add(this.tbox_Name);
            this.panelMiddleRight.Controls.Add(this.lbl_country);
            this.panelMiddleRight.Controls.Add(this.lbl_email);
            this.panelMiddleRight.Location = new System.Drawing.Point(-186, 0);
            this.panelMiddleRight.Size = new System.Drawing.Size(667, 273);
            this.panelMiddleRight.Controls.SetChildIndex(this.lbl_email, 0);
            this.panelMiddleRight.Controls.SetChildIndex(this.lbl_country, 0);
            this.panelMiddleRight.Controls.SetChildIndex(this.tbox_Name, 0);
            this.panelMiddleRight.Controls.SetChildIndex(this.tbox_Email, 0);
            this.panelMiddleRight.Controls.SetChildIndex(this.lbl_StatusLine, 0);
            this.panelMiddleRight.Controls.SetChildIndex(this.comboBox_Country, 0);
            this.panelMiddleRight.Controls.SetChildIndex(this.linkLabel_Privacy, 0);
            this.panelMiddleRight.Controls.SetChildIndex(this.label4, 0);
            this.panelMiddleRight.Controls.SetChildIndex(this.lbl_name, 0);
            // 
            // glassButton1
            // 
            this.glassButton1.Location = new System.Drawing.Point(60, 15);
            this.glassButton1.TabIndex = 3;
            // 
            // comboBox_Country
            // 
            this.comboBox_Country.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.comboBox_Country.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.216F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.comboBox_Country.FormattingEnabled = true;
            this.comboBox_Country.Location = new System.Drawing.Point(339, 179);
            this.comboBox_Country.Name = "comboBox_Country";
            this.comboBox_Country.Size = new System.Drawing.Size(251, 28);
            this.comboBox_Country.TabIndex = 2;
            this.comboBox_Country.Text = "<Select Country> ";
            // 
            // tbox_Email
            // 
            this.tbox_Email.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tbox_Email.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.216F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.tbox_Email.Location = new System.Drawing.Point(339, 126);
            this.tbox_Email.Name = "tbox_Email";
            this.tbox_Email.Size = new System.Drawing.Size(251, 26);
            this.tbox_Email.TabIndex = 1;
            // 
            // tbox_Name
            // 
            this.tbox_Name.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tbox_Name.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.216F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.tbox_Name.Location = new System.Drawing.Point(339, 75);
            this.tbox_Name.Name = "tbox_Name";
            this.tbox_Name.Size = new System.Drawing.Size(251, 26);
            this.tbox_Name.TabIndex = 0;
            // 
            // lbl_country
            // 
            this.lbl_country.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lbl_country.AutoSize = true;
            this.lbl_country.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.944F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.lbl_country.Location = new System.Drawing.Point(248, 179);
            this.lbl_country.Name = "lbl_country";
            this.lbl_country.Size = new System.Drawing.Size(91, 25);
            this.lbl_country.TabIndex = 10;
            this.lbl_country.Text = "Country  ";
            // 
            // lbl_email
            // 
            this.lbl_email.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lbl_email.AutoSize = true;
            this.lbl_email.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.944F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.lbl_email.Location = new System.Drawing.Point(248, 126);
            this.lbl_email.Name = "lbl_email";
            this.lbl_email.Size = new System.Drawing.Size(60, 25);
            this.lbl_email.TabIndex = 11;
            this.lbl_email.Text = "Email";
            // 
            // lbl_StatusLine
            // 
            this.lbl_StatusLine.AutoSize = true;
            this.lbl_StatusLine.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.792F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.lbl_StatusLine.Location = new System.Drawing.Point(336, 226);
            this.lbl_StatusLine.Name = "lbl_StatusLine";
            this.lbl_StatusLine.Size = new System.Drawing.Size(147, 20);
            this.lbl_StatusLine.TabIndex = 13;
            this.lbl_StatusLine.Text = "Status Line Text";
            this.lbl_StatusLine.Visible = false;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.944F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.label4.Location = new System.Drawing.Point(248, 9);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(356, 50);
            this.label4.TabIndex = 14;
            this.label4.Text = "Please fill in your details in order to start \r\nevaluation of Corporate Directory";
            // 
            // lbl_name
            // 
            this.lbl_name.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lbl_name.AutoSize = true;
            this.lbl_name.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.944F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.lbl_name.Location = new System.Drawing.Point(248, 75);
            this.lbl_name.Name = "lbl_name";
            this.lbl_name.Size = new System.Drawing.Size(64, 25);
            this.lbl_name.TabIndex = 16;
            this.lbl_name.Text = "Name";
            // 
            // btn_Cancel
            // 
            this.btn_Cancel.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_Cancel.BackColor = System.Drawing.Color.MidnightBlue;
            this.btn_Cancel.CornerRadius = 8;
            this.btn_Cancel.Font = new System.Drawing.Font("Microsoft Sans Serif", 7.1F, System.Drawing.FontStyle.Bold);
            this.btn_Cancel.ForeColorActive = System.Drawing.Color.Navy;
            this.btn_Cancel.ForeColorDeActive = System.Drawing.Color.White;
            this.btn_Cancel.GlowColor = System.Drawing.Color.White;
            this.btn_Cancel.InnerBorderEnable = false;
            this.btn_Cancel.Location = new System.Drawing.Point(277, 15);
            this.btn_Cancel.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.btn_Cancel.Name = "btn_Cancel";
            this.btn_Cancel.OuterBorderEnable = false;
            this.btn_Cancel.PaintEventOccurred = true;
            this.btn_Cancel.Size = new System.Drawing.Size(173, 33);
            this.btn_Cancel.TabIndex = 4;
            this.btn_Cancel.Text = "Remind me later";
            this.btn_Cancel.Click += new System.EventHandler(this.btn_Cancel_Click);
            // 
            // linkLabel_Privacy
            // 
            this.linkLabel_Privacy.AutoSize = true;
            this.linkLabel_Privacy.Cursor = System.Windows.Forms.Cursors.Hand;
            this.linkLabel_Privacy.Font = new System.Drawing.Font("Microsoft Sans Serif", 6.912F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.linkLabel_Privacy.LinkBehavior = System.Windows.Forms.LinkBehavior.AlwaysUnderline;
            this.linkLabel_Privacy.LinkColor = System.Drawing.Color.Gray;
            this.linkLabel_Privacy.Location = new System.Drawing.Point(193, 251);
            this.linkLabel_Privacy.Name = "linkLabel_Privacy";
            this.linkLabel_Privacy.Size = new System.Drawing.Size(129, 15);
            this.linkLabel_Privacy.TabIndex = 201;
            this.linkLabel_Privacy.TabStop = true;
            this.linkLabel_Privacy.Text = "QUATELIO Privacy Statement";
            this.linkLabel_Privacy.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkPrivacyStatment_Click);
            // 
            // TrialSendInfoForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(39)))), ((int)(((byte)(143)))), ((int)(((byte)(201)))));
            this.ClientSize = new System.Drawing.Size(485, 427);
            this.Name = "TrialSendInfoForm";
            this.ShowInTaskbar = false;
            this.Text = "TrialEmailUserInfo";
            this.Load += new System.EventHandler(this.TrialEmailUserInfoForm_Load);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxTop)).EndInit();
            this.panelTop.ResumeLayout(false);
            this.panelBottom.ResumeLayout(false);
            this.panelBackground.ResumeLayout(false);
            this.panelMiddle.ResumeLayout(false);
            this.panelMiddleRight.ResumeLayout(false);
            this.panelMiddleRight.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.ComboBox comboBox_Country;
        private System.Windows.Forms.TextBox tbox_Email;
        private System.Windows.Forms.TextBox tbox_Name;
        private System.Windows.Forms.Label lbl_country;
        private System.Windows.Forms.Label lbl_email;
        private System.Windows.Forms.Label lbl_StatusLine;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label lbl_name;
        protected EnhancedGlassButton.GlassButton btn_Cancel;
        private ADFinder.CustomControls.MyLinkLabel linkLabel_Privacy;
    }
}
