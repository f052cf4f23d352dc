namespace ADFinder.AppForm
{
    partial class CorpDirTemplateForm1
    {
        private System.ComponentModel.IContainer components;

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
            this.components = new System.ComponentModel.Container();
            this.pictureBoxTop = new System.Windows.Forms.PictureBox();
            this.panelTop = new System.Windows.Forms.Panel();
            this.panelBottom = new System.Windows.Forms.Panel();
            this.glassButton1 = new EnhancedGlassButton.GlassButton();
            this.panelBackground = new ExControls.RoundCornerPanel(this.components);
            this.panelMiddle = new System.Windows.Forms.Panel();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxTop)).BeginInit();
            this.panelTop.SuspendLayout();
            this.panelBottom.SuspendLayout();
            this.panelBackground.SuspendLayout();
            this.SuspendLayout();
            // 
            // pictureBoxTop
            // 
            this.pictureBoxTop.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pictureBoxTop.Image = ADFinder.Properties.Resources.Corporate_Directory_Site_Top_995x159;
            this.pictureBoxTop.Location = new System.Drawing.Point(0, 0);
            this.pictureBoxTop.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.pictureBoxTop.Name = "pictureBoxTop";
            this.pictureBoxTop.Size = new System.Drawing.Size(551, 91);
            this.pictureBoxTop.TabIndex = 0;
            this.pictureBoxTop.TabStop = false;
            // 
            // panelTop
            // 
            this.panelTop.Controls.Add(this.pictureBoxTop);
            this.panelTop.Dock = System.Windows.Forms.DockStyle.Top;
            this.panelTop.Location = new System.Drawing.Point(0, 0);
            this.panelTop.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.panelTop.Name = "panelTop";
            this.panelTop.Size = new System.Drawing.Size(551, 91);
            this.panelTop.TabIndex = 0;
            // 
            // panelBottom
            // 
            this.panelBottom.BackColor = System.Drawing.Color.FromArgb(39, 143, 201);
            this.panelBottom.Controls.Add(this.glassButton1);
            this.panelBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panelBottom.Location = new System.Drawing.Point(0, 417);
            this.panelBottom.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.panelBottom.Name = "panelBottom";
            this.panelBottom.Size = new System.Drawing.Size(551, 59);
            this.panelBottom.TabIndex = 3;
            this.panelBottom.Paint += new System.Windows.Forms.PaintEventHandler(this.panelBottom_Paint);
            // 
            // glassButton1
            // 
            this.glassButton1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.glassButton1.BackColor = System.Drawing.Color.MidnightBlue;
            this.glassButton1.CornerRadius = 8;
            this.glassButton1.Font = new System.Drawing.Font("Microsoft Sans Serif", 7.1F, System.Drawing.FontStyle.Bold);
            this.glassButton1.ForeColorActive = System.Drawing.Color.Navy;
            this.glassButton1.ForeColorDeActive = System.Drawing.Color.White;
            this.glassButton1.GlowColor = System.Drawing.Color.White;
            this.glassButton1.InnerBorderEnable = false;
            this.glassButton1.Location = new System.Drawing.Point(379, 14);
            this.glassButton1.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.glassButton1.Name = "glassButton1";
            this.glassButton1.OuterBorderEnable = false;
            this.glassButton1.PaintEventOccurred = true;
            this.glassButton1.Size = new System.Drawing.Size(141, 33);
            this.glassButton1.TabIndex = 0;
            this.glassButton1.Text = "OK";
            this.glassButton1.Click += new System.EventHandler(this.glassButtonOk_Click);
            // 
            // panelBackground
            // 
            this.panelBackground.BackColor = System.Drawing.Color.White;
            this.panelBackground.Controls.Add(this.panelMiddle);
            this.panelBackground.Controls.Add(this.panelTop);
            this.panelBackground.Controls.Add(this.panelBottom);
            this.panelBackground.InnerBorderColor = System.Drawing.Color.Black;
            this.panelBackground.InnerBorderEnabled = false;
            this.panelBackground.InnerBorderGap = 6F;
            this.panelBackground.InnerBorderRadius = 10F;
            this.panelBackground.Location = new System.Drawing.Point(2, 2);
            this.panelBackground.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.panelBackground.Name = "panelBackground";
            this.panelBackground.OuterBorderColor = System.Drawing.Color.Blue;
            this.panelBackground.OuterBorderEnabled = false;
            this.panelBackground.OuterBorderGap = 2F;
            this.panelBackground.OuterBorderRadius = 10F;
            this.panelBackground.Raduis = 10F;
            this.panelBackground.Size = new System.Drawing.Size(551, 476);
            this.panelBackground.TabIndex = 4;
            // 
            // panelMiddle
            // 
            this.panelMiddle.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelMiddle.Location = new System.Drawing.Point(0, 91);
            this.panelMiddle.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.panelMiddle.Name = "panelMiddle";
            this.panelMiddle.Size = new System.Drawing.Size(551, 326);
            this.panelMiddle.TabIndex = 6;
            // 
            // CorpDirTemplateForm1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.LightSteelBlue;
            this.ClientSize = new System.Drawing.Size(555, 480);
            this.Controls.Add(this.panelBackground);
            this.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.Name = "CorpDirTemplateForm1";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "CorpDirTemplateForm";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.CorpDirTemplateForm1_Load);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxTop)).EndInit();
            this.panelTop.ResumeLayout(false);
            this.panelBottom.ResumeLayout(false);
            this.panelBackground.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        protected System.Windows.Forms.PictureBox pictureBoxTop;
        protected System.Windows.Forms.Panel panelTop;
        protected System.Windows.Forms.Panel panelBottom;
        protected ExControls.RoundCornerPanel panelBackground;
        protected EnhancedGlassButton.GlassButton glassButton1;
        protected System.Windows.Forms.Panel panelMiddle;
    }
}
