/*
 * A rounded-corner dialog template: a banner image on top, a middle panel for content and a blue
 * bottom bar with an OK button. Init runs the designer layout and disables resizing on the base
 * form. It also prepares a one-second timer whose ticks repaint the form with a gradient that
 * changes direction on each tick. The DocViewer view widens the form, shrinks the banner strip and
 * exposes the middle panel as DocViewerContainer. On Load the banner image is rescaled along one
 * axis. Derived forms can override ButtonOk_Click and use the protected helpers to fill link
 * labels and open URLs.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using ADFinder.Utils;
using ADFinder.Utils.Imaging;

namespace ADFinder.AppForm
{
    public partial class CorpDirTemplateForm1 : ExControls.RoundCornerForm
    {
        /// <summary>
        /// Only DocViewer changes the layout in Init; DefaultView and Setting keep the designer
        /// layout.
        /// </summary>
        public enum TemplateView
        {
            DefaultView = 0,
            DocViewer = 1,
            Setting = 2
        }
        /// <summary>
        /// Chosen in Init and read once in Load: Vertical fits the banner to the picture box
        /// height, Horizontal to its width, and the other dimension is passed as -1.
        /// </summary>
        public enum TopPanelImageResizing
        {
            Vertical = 0,
            Horizontal = 1
        }

        /// <summary>
        /// Set only for the DocViewer view; stays null otherwise, and DocViewerContainer returns it
        /// as is.
        /// </summary>
        private System.Windows.Forms.Control m_ViewerContainer;
        private TopPanelImageResizing _TopPanelImageResizing;
        private string version = String.Empty;
        private Timer timer1 = new Timer();
        static Color darkBlueColor = Color.FromArgb(255, 30, 125, 172);
        static Color brightBlueColor = Color.FromArgb(255, 76, 186, 243);
        /// <summary>
        /// Flipped on every draw, so consecutive timer ticks paint the gradient in opposite
        /// directions.
        /// </summary>
        private bool bDrawMode = true;
        /// <summary>
        /// Holds the link from the last UpdateLinkLabelByRegistry call that had a non-null link;
        /// CorpDir_urlMainSite launches it.
        /// </summary>
        private string m_AboutCorpDirLabelLink = String.Empty;

        public CorpDirTemplateForm1()
        {
            Init(TemplateView.DefaultView, TopPanelImageResizing.Vertical);
        }

        public CorpDirTemplateForm1(TemplateView templateView, TopPanelImageResizing topPanelImageResizing)
        {
            Init(templateView, topPanelImageResizing);
        }
        private void Init(TemplateView templateView, TopPanelImageResizing topPanelImageResizing)
        {
            this.Font = ADFinder.Utils.GuiHelper.GetSystemDefaultFont(this);
            InitializeComponent();
            ResizeEnable = false;

            // Init only configures the timer and its handler; it does not enable it here, and
            // ButtonOk_Click disables it.
            timer1.Interval = 1000;
            timer1.Tick += new EventHandler(timer1_Tick);

            switch (templateView)
            {
                case TemplateView.DocViewer:
                    m_ViewerContainer = panelMiddle;
                    // Form and background panel grow by the same 80 px, for example from 551 to
                    // 631 for the panel. The top strip shrinks to the bottom bar height (59), so
                    // the fill-docked middle panel grows from 326 to 476 - 59 - 59 = 358 px high.
                    this.Width += 80;
                    panelBackground.Width += 80;
                    panelTop.Height = panelBottom.Height;
                    break;
                default:
                    break;                
            }
            _TopPanelImageResizing = topPanelImageResizing;
        }
        private void panelBottom_Paint(object sender, PaintEventArgs e)
        {
        }

        protected void timer1_Tick(object sender, EventArgs e)
        {
            DrawFormBackground();
        }
        /// <summary>
        /// The first call paints dark to bright, the next bright to dark, and so on, over a
        /// rectangle the size of the whole form.
        /// </summary>
        private void DrawFormBackground()
        {
            Color startColor, endColor;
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
            RectangleF rectF = new Rectangle(0, 0, Width, Height);
            GuiHelper.DrawLinearGradientVerticalRect(this, null, startColor, endColor, rectF);
        }
        /// <summary>
        /// Forwards to the virtual ButtonOk_Click so derived forms can change OK handling without
        /// rewiring the designer event.
        /// </summary>
        private void glassButtonOk_Click(object sender, EventArgs e)
        {
            ButtonOk_Click(sender, e);
        }

        protected virtual void ButtonOk_Click(object sender, EventArgs e)
        {
            timer1.Enabled = false;
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
        /// <summary>
        /// Replaces the banner with a resized copy and then disposes the original bitmap, which the
        /// picture box no longer references. The target height is 91 by default, or 59 after the
        /// DocViewer layout.
        /// </summary>
        private void CorpDirTemplateForm1_Load(object sender, EventArgs e)
        {
            Bitmap bmp = (Bitmap)pictureBoxTop.Image;

            if (_TopPanelImageResizing == TopPanelImageResizing.Vertical)
            {
                pictureBoxTop.Image = ImageHelper.ResizeImage(bmp, -1, pictureBoxTop.Height);
            }
            else
            {
                pictureBoxTop.Image = ImageHelper.ResizeImage(bmp, pictureBoxTop.Width, -1);
            }
            bmp.Dispose();
        }

        /// <summary>
        /// For a non-null link the label is underlined and its double-click opens the link. The
        /// link is stored both in szLinkUrl and in the field CorpDir_urlMainSite uses.
        /// </summary>
        protected void UpdateLinkLabelByRegistry(LinkLabel GUI_linkLableControl, string szlabelText, string szlabelLink, ref string szLinkUrl)
        {
            GUI_linkLableControl.Text = szlabelText;
            // A null text hides the label. A null link leaves it disabled and leaves szLinkUrl
            // and the link the double-click opens unchanged.
            GUI_linkLableControl.Visible = (null != szlabelText);

            GUI_linkLableControl.Enabled = (null != szlabelLink);
            if (GUI_linkLableControl.Enabled)
            {
                GUI_linkLableControl.LinkBehavior = LinkBehavior.AlwaysUnderline;
                GUI_linkLableControl.MouseDoubleClick += new MouseEventHandler(about_LinkClicked);
                szLinkUrl = m_AboutCorpDirLabelLink = szlabelLink;
            }
        }
 
        protected void about_LinkClicked(object sender, EventArgs e)
        {
            CorpDir_urlMainSite();
        }

        /// <summary>
        /// Any exception from Process.Start is swallowed, so a failed launch leaves the form open
        /// with no message.
        /// </summary>
        protected void CorpDir_urlMainSite()
        {
            try
            {
                System.Diagnostics.Process.Start(m_AboutCorpDirLabelLink);
            }
            catch
            {
            }
        }
        /// <summary>
        /// Same pattern as CorpDir_urlMainSite, but it launches the configured purchase URL from
        /// AppConfig.
        /// </summary>
        protected void CorpDir_urlPurchaseSite()
        {
            try
            {
                System.Diagnostics.Process.Start(AppConfig.urlCorpDir_buyNow);
            }
            catch
            {
            }
        }
        public System.Windows.Forms.Control DocViewerContainer
        {
            get { return m_ViewerContainer; }
        }


        /// <summary>
        /// Only Load reads this value, so setting it after the form has loaded does not resize the
        /// current banner.
        /// </summary>
        public TopPanelImageResizing TopPanelImageResizeMode
        {
            get { return _TopPanelImageResizing; }
            set { _TopPanelImageResizing = value; }
        }
    }
}
