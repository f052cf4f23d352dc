/*
 * A base dialog for the app's branded windows: a rounded frame with a picture banner on top, a
 * middle area and a bottom bar with an OK button. The constructor's view choice reshapes the
 * designer layout once, and in DocViewer mode it exposes the middle panel through
 * DocViewerContainer for subclasses to fill. Load then rescales the banner image along the chosen
 * axis. A one-second timer, once enabled, repaints the form with a blue gradient whose direction
 * flips on each tick, and OK stops it before closing. Subclasses reuse the protected panels,
 * override the OK and link handlers, and bind link labels whose URLs are started with
 * Process.Start.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Threading;
using System.Diagnostics;
using System.ComponentModel;

using ADFinder.Utils;
using ADFinder.Utils.Imaging;
using ADFinder.Properties;

namespace ADFinder.AppForm
{
    public class CorpDirTemplateForm0 : ExControls.RoundCornerForm
    {
        /// <summary>
        /// Chosen at construction; only DocViewer changes the layout, and the other values keep the
        /// designer layout.
        /// </summary>
        public enum TemplateView
        {
            DefaultView,
            DocViewer,
            Setting
        }

        /// <summary>
        /// Axis that Load fits the banner image to: Vertical matches the picture box height,
        /// Horizontal matches its width.
        /// </summary>
        public enum TopPanelImageResizing
        {
            Vertical = 0,
            Horizontal = 1
        }

        /// <summary>
        /// Null unless the form was built in DocViewer mode, where it is the middle panel.
        /// </summary>
        public Control DocViewerContainer
        {
            get { return m_ViewerContainer; }
        }
        public TopPanelImageResizing TopPanelImageResizeMode
        {
            get { return _TopPanelImageResizing; }
            set { _TopPanelImageResizing = value; }
        }

        private string version = String.Empty;
        private readonly System.Windows.Forms.Timer timer1 = new System.Windows.Forms.Timer();
        /// <summary>
        /// Flips on every DrawFormBackground call, so consecutive ticks swap the gradient's start
        /// and end colors.
        /// </summary>
        private bool bDrawMode = true;
        private TopPanelImageResizing _TopPanelImageResizing;
        private Control m_ViewerContainer = null;
        /// <summary>
        /// Set by UpdateLinkLabelByRegistry and opened by CorpDir_urlMainSite; stays empty until a
        /// link is given.
        /// </summary>
        private string m_AboutCorpDirLabelLink = String.Empty;

        public CorpDirTemplateForm0()
        {
            Init(TemplateView.DefaultView, TopPanelImageResizing.Vertical);
        }

        public CorpDirTemplateForm0(TemplateView templateView, TopPanelImageResizing topPanelImageResizing)
        {
            Init(templateView, topPanelImageResizing);
        }

        private void Init(TemplateView templateView, TopPanelImageResizing topPanelImageResizing)
        {
            // Assigned before the designer code runs, so controls created there without a font of
            // their own inherit it.
            this.Font = ADFinder.Utils.GuiHelper.GetSystemDefaultFont(this);
            InitializeComponent();
            ResizeEnable = false;
            // The interval is in milliseconds, so the timer ticks once a second; it is wired here
            // but not started here.
            timer1.Interval = 1000;
            timer1.Tick += timer1_Tick;

            switch (templateView)
            {
                case TemplateView.DocViewer:
                    panelMiddleRight.Visible = false;//No Right-Panel: it is customized layout
                    m_ViewerContainer = panelMiddle;
                    // DocViewer widens the form and its background panel together by 80 pixels,
                    // and shrinks the banner to the bottom bar's height (59 in the designer
                    // layout).
                    this.Width += 80;
                    panelBackground.Width += 80;
                    panelTop.Height = panelBottom.Height; //the height of the form is almost same, just the right panel was removed
                    break;
            }
            _TopPanelImageResizing = topPanelImageResizing;
        }

        public string Version
        {
            get
            {
                String[] version_tokens = this.version.Split('.');
                return String.Format("Version: {0}.{1}.{2}",
                                      version_tokens[0],
                                      version_tokens[1],
                                      version_tokens[2]);
            }
            set { version = value; }
        }
        private void panelBottom_Paint(object sender, PaintEventArgs e)
        {
        }

        static private readonly Color darkBlueColor = Color.FromArgb(255, 30, 125, 172);
        static private readonly Color brightBlueColor = Color.FromArgb(255, 76, 186, 243);

        /// <summary>
        /// Protected so subclasses can wire or reuse it; each tick repaints with the gradient
        /// reversed.
        /// </summary>
        protected void timer1_Tick(object sender, EventArgs e)
        {
            DrawFormBackground();
        }

        private void DrawFormBackground()
        {
            Color startColor;
            Color endColor;

            if (bDrawMode)
            {
                startColor = darkBlueColor;
                endColor = brightBlueColor;
            }
            else
            {
                startColor = brightBlueColor;
                endColor = darkBlueColor;
            }
            bDrawMode = !bDrawMode;

            // Covers the whole form, including the margin around the rounded background panel that
            // the designer places at (2,2).
            var rect = new RectangleF(0, 0, this.Width, this.Height);
            GuiHelper.DrawLinearGradientVerticalRect(this, null, startColor, endColor, rect);
        }

        private void glassButtonOk_Click(object sender, EventArgs e)
        {
            // Forwards to the virtual handler so subclasses can change what OK does without
            // rewiring the designer event.
            ButtonOk_Click(sender, e);
        }

        protected virtual void ButtonOk_Click(object sender, EventArgs e)
        {
            // The timer is stopped before closing so no tick repaints a closing form.
            timer1.Enabled = false;
            DialogResult = DialogResult.OK;
            this.Close();
        }

        private void CorpDirTemplateForm0_Load(object sender, EventArgs e)
        {
            // The designer's banner bitmap is replaced by ImageHelper's result, and the old bitmap
            // is disposed only after the picture box holds the new one.
            var image = ((Bitmap)pictureBoxTop.Image);
            if (_TopPanelImageResizing == TopPanelImageResizing.Vertical)
                pictureBoxTop.Image = ImageHelper.ResizeImage(image, -1, pictureBoxTop.Height);
            else
                pictureBoxTop.Image = ImageHelper.ResizeImage(image, pictureBoxTop.Width, -1);

            image.Dispose();
        }

        /// <summary>
        /// A null text hides the label and a null link disables it; the URL is copied out, kept for
        /// the double-click, and the handler attached only when a link is given. Each call with a
        /// link attaches the handler once more.
        /// </summary>
        protected void UpdateLinkLabelByRegistry(LinkLabel GUI_linkLableControl, string szlabelText, string szlabelLink, ref string szLinkUrl)
        {
            GUI_linkLableControl.Text = szlabelText;
            GUI_linkLableControl.Visible = (szlabelText != null);
            GUI_linkLableControl.Enabled = (szlabelLink != null);
            if (GUI_linkLableControl.Enabled == true)
            {
                GUI_linkLableControl.LinkBehavior = LinkBehavior.AlwaysUnderline;
                GUI_linkLableControl.MouseDoubleClick += about_LinkClicked;
                szLinkUrl = m_AboutCorpDirLabelLink = szlabelLink;
            }
        }

        protected virtual void about_LinkClicked(object sender, EventArgs e)
        {
            CorpDir_urlMainSite();
        }

        /// <summary>
        /// Opens whatever URL UpdateLinkLabelByRegistry last stored; a failure to start it is
        /// ignored.
        /// </summary>
        protected void CorpDir_urlMainSite()
        {
            try { Process.Start(m_AboutCorpDirLabelLink); }
            catch { }
        }

        /// <summary>
        /// Same pattern for the purchase URL taken from the app configuration.
        /// </summary>
        protected void CorpDir_urlPurchaseSite()
        {
            try { Process.Start(AppConfig.urlCorpDir_buyNow); }
            catch { }
        }

        protected override void Dispose(bool disposing)
        {
            // The container holds the designer components created with it, such as the rounded
            // background panel.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout: a 672x480 client area holds the background panel at (2,2). Inside it
        /// sit the top banner (91 high), the bottom bar (59 high, with the OK button anchored
        /// right) and a fill middle panel whose 440-wide right panel is docked right.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.pictureBoxTop = new System.Windows.Forms.PictureBox();
            this.panelTop = new System.Windows.Forms.Panel();
            this.panelBottom = new System.Windows.Forms.Panel();
            this.glassButton1 = new EnhancedGlassButton.GlassButton();
            this.panelBackground = new ExControls.RoundCornerPanel(this.components);
            this.panelMiddle = new System.Windows.Forms.Panel();
            this.panelMiddleRight = new System.Windows.Forms.Panel();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxTop)).BeginInit();
            this.panelTop.SuspendLayout();
            this.panelBottom.SuspendLayout();
            this.panelBackground.SuspendLayout();
            this.panelMiddle.SuspendLayout();
            this.SuspendLayout();
            // 
            // pictureBoxTop
            // 
            this.pictureBoxTop.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pictureBoxTop.Image = global::ADFinder.Properties.Resources.Corporate_Directory_Site_Top_995x159;
            this.pictureBoxTop.Location = new System.Drawing.Point(0, 0);
            this.pictureBoxTop.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.pictureBoxTop.Name = "pictureBoxTop";
            this.pictureBoxTop.Size = new System.Drawing.Size(668, 91);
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
            this.panelTop.Size = new System.Drawing.Size(668, 91);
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
            this.panelBottom.Size = new System.Drawing.Size(668, 59);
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
            this.glassButton1.Location = new System.Drawing.Point(485, 14);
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
            this.panelBackground.Size = new System.Drawing.Size(668, 476);
            this.panelBackground.TabIndex = 4;
            // 
            // panelMiddle
            // 
            this.panelMiddle.Controls.Add(this.panelMiddleRight);
            this.panelMiddle.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelMiddle.Location = new System.Drawing.Point(0, 91);
            this.panelMiddle.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.panelMiddle.Name = "panelMiddle";
            this.panelMiddle.Size = new System.Drawing.Size(668, 326);
            this.panelMiddle.TabIndex = 5;
            // 
            // panelMiddleRight
            // 
            this.panelMiddleRight.Dock = System.Windows.Forms.DockStyle.Right;
            this.panelMiddleRight.Location = new System.Drawing.Point(228, 0);
            this.panelMiddleRight.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.panelMiddleRight.Name = "panelMiddleRight";
            this.panelMiddleRight.Size = new System.Drawing.Size(440, 326);
            this.panelMiddleRight.TabIndex = 5;
            // 
            // CorpDirTemplateForm0
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.LightSteelBlue;
            this.ClientSize = new System.Drawing.Size(672, 480);
            this.Controls.Add(this.panelBackground);
            this.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.Name = "CorpDirTemplateForm0";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "CorpDirTemplateForm";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.CorpDirTemplateForm0_Load);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxTop)).EndInit();
            this.panelTop.ResumeLayout(false);
            this.panelBottom.ResumeLayout(false);
            this.panelBackground.ResumeLayout(false);
            this.panelMiddle.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Protected so derived forms can add content to the panels and change the banner and the
        /// button.
        /// </summary>
        private IContainer components;
        protected PictureBox pictureBoxTop;
        protected Panel panelTop;
        protected Panel panelBottom;
        protected ExControls.RoundCornerPanel panelBackground;
        protected Panel panelMiddle;
        protected Panel panelMiddleRight;
        protected EnhancedGlassButton.GlassButton glassButton1;
    }//CorpDirTemplateForm0
}
