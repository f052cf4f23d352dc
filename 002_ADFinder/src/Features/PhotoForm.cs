/*
 * A topmost, drop-shadowed popup that shows a person's photo, name and two phone numbers beside a
 * parent form. ShowPicture starts a 100 ms timer whose ticks drive a staged reveal. It stays
 * hidden at first, then shows a compact Basic layout with only the photo panel, then grows to a
 * Full layout that adds the phone panel, then stops. SetPhotoInfo fills the labels beforehand.
 * SetFormPhotoType resizes the form, lays out the labels and places the form on the parent's edge
 * through GuiHelper. HidePicture hides the form and stops the timer so no pending tick brings it
 * back.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using ADFinder.Utils;
using System.Drawing.Text;

namespace ADFinder.Features
{
    /// <summary>
    /// Summary description for PhotoForm.
    /// </summary>
    public class PhotoForm : ExControls.RoundCornerForm
    {
        /// <summary>
        /// Basic shows the photo panel only. Full is a wider form that also shows the phone panel.
        /// </summary>
        public enum PhotoFormType { Basic , Full};

        /// <summary>
        /// Counted in timer ticks: with the 100 ms interval, Basic appears about 0.3 s after
        /// ShowPicture and Full about 1.7 s after it.
        /// </summary>
        private const int BASIC_DISPLAY_TIMEOUT = 3;
        private const int FULL_DISPALY_TIMEOUT = 17;

        private System.ComponentModel.IContainer components;
        private ExControls.RoundCornerPanel panelInfo;
        public System.Windows.Forms.PictureBox m_pictureBoxUserPhoto;
        private ExControls.RoundCornerPanel panelPicture;
        private System.Windows.Forms.Label labelName;
        private System.Windows.Forms.PictureBox picCellPhone;
        private System.Windows.Forms.PictureBox picLinePhone;
        private System.Windows.Forms.Label lblMobilePhoneNumber;
        private System.Windows.Forms.Label lblLinePhoneNumber;

        /// <summary>
        /// The designer's full size, read once after InitializeComponent. Basic restores this
        /// width, and Full restores this height.
        /// </summary>
        private int m_FormPhotoHeight;
        private int m_FormPhotoWidth;
        /// <summary>
        /// The designer font size for the phone labels; shrinking is always measured from it, so
        /// repeated layouts don't keep shrinking.
        /// </summary>
        private float m_phoneNumberFontSize;

        /// <summary>
        /// Current tick step of the reveal; 100 or more means the sequence is over.
        /// </summary>
        private int m_FormPhotoShowStep;


        private Timer timer1 = new Timer();
        private System.Windows.Forms.Form m_ParentForm;


        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            // timer1 is not in the components container, so it has to be disposed here on its own.
            if (disposing)
                timer1.Dispose();
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PhotoForm));
            this.panelInfo = new ExControls.RoundCornerPanel(this.components);
            this.picCellPhone = new System.Windows.Forms.PictureBox();
            this.picLinePhone = new System.Windows.Forms.PictureBox();
            this.lblMobilePhoneNumber = new System.Windows.Forms.Label();
            this.lblLinePhoneNumber = new System.Windows.Forms.Label();
            this.m_pictureBoxUserPhoto = new System.Windows.Forms.PictureBox();
            this.panelPicture = new ExControls.RoundCornerPanel(this.components);
            this.labelName = new System.Windows.Forms.Label();
            this.panelInfo.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picCellPhone)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picLinePhone)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.m_pictureBoxUserPhoto)).BeginInit();
            this.panelPicture.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelInfo
            // 
            this.panelInfo.Controls.Add(this.picCellPhone);
            this.panelInfo.Controls.Add(this.picLinePhone);
            this.panelInfo.Controls.Add(this.lblMobilePhoneNumber);
            this.panelInfo.Controls.Add(this.lblLinePhoneNumber);
            this.panelInfo.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panelInfo.InnerBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(35)))), ((int)(((byte)(162)))), ((int)(((byte)(209)))));
            this.panelInfo.InnerBorderEnabled = true;
            this.panelInfo.InnerBorderGap = 3F;
            this.panelInfo.InnerBorderRadius = 6;
            this.panelInfo.Location = new System.Drawing.Point(0, 161);
            this.panelInfo.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.panelInfo.Name = "panelInfo";
            this.panelInfo.OuterBorderColor = System.Drawing.Color.Blue;
            this.panelInfo.OuterBorderEnabled = false;
            this.panelInfo.OuterBorderGap = 2F;
            this.panelInfo.OuterBorderRadius = 10F;
            this.panelInfo.Raduis = 8F;
            this.panelInfo.Size = new System.Drawing.Size(145, 86);
            this.panelInfo.TabIndex = 1;
            // 
            // picCellPhone
            // 
            this.picCellPhone.Image = ((System.Drawing.Image)(resources.GetObject("picCellPhone.Image")));
            this.picCellPhone.Location = new System.Drawing.Point(11, 41);
            this.picCellPhone.Margin = new System.Windows.Forms.Padding(0);
            this.picCellPhone.Name = "picCellPhone";
            this.picCellPhone.Size = new System.Drawing.Size(28, 35);
            this.picCellPhone.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.picCellPhone.TabIndex = 5;
            this.picCellPhone.TabStop = false;
            // 
            // picLinePhone
            // 
            this.picLinePhone.Image = ((System.Drawing.Image)(resources.GetObject("picLinePhone.Image")));
            this.picLinePhone.Location = new System.Drawing.Point(11, 10);
            this.picLinePhone.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.picLinePhone.Name = "picLinePhone";
            this.picLinePhone.Size = new System.Drawing.Size(28, 28);
            this.picLinePhone.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picLinePhone.TabIndex = 6;
            this.picLinePhone.TabStop = false;
            // 
            // lblMobilePhoneNumber
            // 
            this.lblMobilePhoneNumber.AutoSize = true;
            this.lblMobilePhoneNumber.Font = new System.Drawing.Font("Microsoft Sans Serif", 13.824F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.lblMobilePhoneNumber.ForeColor = System.Drawing.SystemColors.HotTrack;
            this.lblMobilePhoneNumber.Location = new System.Drawing.Point(37, 46);
            this.lblMobilePhoneNumber.Name = "lblMobilePhoneNumber";
            this.lblMobilePhoneNumber.Size = new System.Drawing.Size(161, 29);
            this.lblMobilePhoneNumber.TabIndex = 3;
            this.lblMobilePhoneNumber.Text = "MobilePhone";
            this.lblMobilePhoneNumber.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblLinePhoneNumber
            // 
            this.lblLinePhoneNumber.AutoSize = true;
            this.lblLinePhoneNumber.Font = new System.Drawing.Font("Microsoft Sans Serif", 13.824F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.lblLinePhoneNumber.ForeColor = System.Drawing.SystemColors.HotTrack;
            this.lblLinePhoneNumber.Location = new System.Drawing.Point(36, 12);
            this.lblLinePhoneNumber.Name = "lblLinePhoneNumber";
            this.lblLinePhoneNumber.Size = new System.Drawing.Size(134, 29);
            this.lblLinePhoneNumber.TabIndex = 4;
            this.lblLinePhoneNumber.Text = "LinePhone";
            this.lblLinePhoneNumber.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // m_pictureBoxUserPhoto
            // 
            this.m_pictureBoxUserPhoto.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.m_pictureBoxUserPhoto.Location = new System.Drawing.Point(11, 11);
            this.m_pictureBoxUserPhoto.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.m_pictureBoxUserPhoto.Name = "m_pictureBoxUserPhoto";
            this.m_pictureBoxUserPhoto.Size = new System.Drawing.Size(122, 116);
            this.m_pictureBoxUserPhoto.TabIndex = 6;
            this.m_pictureBoxUserPhoto.TabStop = false;
            // 
            // panelPicture
            // 
            this.panelPicture.Controls.Add(this.labelName);
            this.panelPicture.Controls.Add(this.m_pictureBoxUserPhoto);
            this.panelPicture.Dock = System.Windows.Forms.DockStyle.Top;
            this.panelPicture.InnerBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(35)))), ((int)(((byte)(162)))), ((int)(((byte)(209)))));
            this.panelPicture.InnerBorderEnabled = true;
            this.panelPicture.InnerBorderGap = 3F;
            this.panelPicture.InnerBorderRadius = 6;
            this.panelPicture.Location = new System.Drawing.Point(0, 0);
            this.panelPicture.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.panelPicture.Name = "panelPicture";
            this.panelPicture.OuterBorderColor = System.Drawing.Color.Blue;
            this.panelPicture.OuterBorderEnabled = false;
            this.panelPicture.OuterBorderGap = 2F;
            this.panelPicture.OuterBorderRadius = 10F;
            this.panelPicture.Raduis = 8F;
            this.panelPicture.Size = new System.Drawing.Size(145, 161);
            this.panelPicture.TabIndex = 0;
            // 
            // labelName
            // 
            this.labelName.AutoSize = true;
            this.labelName.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.765218F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.labelName.ForeColor = System.Drawing.SystemColors.HotTrack;
            this.labelName.Location = new System.Drawing.Point(16, 133);
            this.labelName.Name = "labelName";
            this.labelName.Size = new System.Drawing.Size(113, 20);
            this.labelName.TabIndex = 7;
            this.labelName.Text = "Jane Sample";
            this.labelName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // PhotoForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(252)))), ((int)(((byte)(252)))), ((int)(((byte)(252)))));
            this.ClientSize = new System.Drawing.Size(145, 247);
            this.ControlBox = false;
            this.Controls.Add(this.panelInfo);
            this.Controls.Add(this.panelPicture);
            this.DoubleBuffered = true;
            this.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "PhotoForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "PhotoForm";
            this.TopMost = true;
            this.panelInfo.ResumeLayout(false);
            this.panelInfo.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picCellPhone)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picLinePhone)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.m_pictureBoxUserPhoto)).EndInit();
            this.panelPicture.ResumeLayout(false);
            this.panelPicture.PerformLayout();
            this.ResumeLayout(false);

        }
        #endregion




        public PhotoForm(System.Windows.Forms.Form parentForm)
        {
            InitializeComponent();
            m_ParentForm = parentForm;
            m_FormPhotoHeight = Height;
            m_FormPhotoWidth  = Width;
            m_phoneNumberFontSize = lblLinePhoneNumber.Font.Size;
            m_FormPhotoShowStep = 0;
            timer1.Interval = 100;
            timer1.Tick += new EventHandler(timer1_Tick);
        }


        public void ShowPicture() 
        {
            // Resetting the step makes every call replay the whole reveal, even if one is already
            // running.
            m_FormPhotoShowStep = 0;
            timer1.Start();
        }

        public void HidePicture() 
        {
            this.Hide();
            Visible = false;
            timer1.Stop();
        }





        public void SetPhotoInfo(String szName, String szWorkPhone, String szMobilePhone)
        {
            labelName.Text = szName;
            lblLinePhoneNumber.Text = szWorkPhone;
            lblMobilePhoneNumber.Text = szMobilePhone; 
            // Null keeps the name text as it is and only re-centres it. The width of panelInfo is
            // used because both panels are docked to the form's width.
            AlignCenterControl(panelInfo, labelName, null);
        }

        private void AlignCenterPhotoInfo() 
        {
            AlignCenterControl(panelInfo, labelName, labelName.Text);

        }

        private void AlignCenterControl(Control parentControl, Control labelControl, String labelText)
        {
            if (labelText != null)           
                labelControl.Text = labelText;
            // Example: a panel 145 wide with a label 113 wide gives (145-113)/2 = 16. A label
            // wider than the panel gives a negative offset, which is clamped to 1. The Y position
            // is kept.
            int nLocation = (parentControl.Width - labelControl.Width) / 2;
            nLocation     = Math.Max(nLocation,1);
            labelControl.Location = new Point(nLocation, labelControl.Location.Y);
        }

        protected void timer1_Tick(object sender, EventArgs e)
        {
            // After Full, the step is set to 100 and then raised to 101, so the next tick lands
            // here and stops the timer.
            if (m_FormPhotoShowStep >= 100) 
            {
                m_FormPhotoShowStep = 100;
                timer1.Stop();
                return;
            }

            if (m_FormPhotoShowStep < BASIC_DISPLAY_TIMEOUT)
            {
                // Steps 0 to 2 keep the form hidden; steps 4 to 16 change nothing and only count.
                if (m_FormPhotoShowStep == 0)
                {
                    Visible = false; //hide the form
                }
            }
            else if (m_FormPhotoShowStep == BASIC_DISPLAY_TIMEOUT)
            {
                 SetFormPhotoType(PhotoFormType.Basic);
                Visible = true;
            }
            else if (m_FormPhotoShowStep == FULL_DISPALY_TIMEOUT)
            {
                SetFormPhotoType(PhotoFormType.Full);
                m_FormPhotoShowStep = 100;
            }

            m_FormPhotoShowStep++;
        }

        public void SetFormPhotoType(PhotoFormType photoFormType) 
        {
            Visible = false;
            // The form is hidden and the timer paused while it is resized. The timer's earlier
            // state is restored at the end, so calls made from a tick don't break the sequence.
            bool bTimerWasEnabled = timer1.Enabled;
            timer1.Enabled = false;

            if (photoFormType == PhotoFormType.Basic)
            {
                Height = panelPicture.Height;
                Width = m_FormPhotoWidth;
                panelInfo.Visible = false;
            }
            else
            {
                // The width comes from the current width: 145 gives 145*7/4 = 253 with integer
                // division.
                this.Size = new Size(Width * 7 / 4, m_FormPhotoHeight);
                panelInfo.Visible = true;
            }

            AlignCenterControl(panelInfo, labelName, labelName.Text);
            // Both numbers start 12 px to the right of the phone icon's width, so 28 + 12 = 40.
            lblLinePhoneNumber.Location = new Point(picLinePhone.Width+12 ,picLinePhone.Location.Y);
            lblMobilePhoneNumber.Location = new Point(picLinePhone.Width + 12 ,lblMobilePhoneNumber.Location.Y);

            // Placed after resizing so the edge position uses the final size.
            GuiHelper.PositionChildFormOnParentEdge(m_ParentForm, this);

            //when Phone number is too long - decrease the font size
            if ((lblLinePhoneNumber.Text.Length > 15) || (lblMobilePhoneNumber.Text.Length > 15))  
            {
                lblLinePhoneNumber.Font = new System.Drawing.Font(lblLinePhoneNumber.Font.FontFamily, m_phoneNumberFontSize-4.0f);
                lblMobilePhoneNumber.Font = new System.Drawing.Font(lblMobilePhoneNumber.Font.FontFamily, m_phoneNumberFontSize-4.0f);
            }
            else 
            {
                lblLinePhoneNumber.Font = new System.Drawing.Font(lblLinePhoneNumber.Font.FontFamily, m_phoneNumberFontSize);
                lblMobilePhoneNumber.Font = new System.Drawing.Font(lblMobilePhoneNumber.Font.FontFamily, m_phoneNumberFontSize);
            }

            Visible = true;

            timer1.Enabled = bTimerWasEnabled; ;

        }




        /// <summary>
        /// A window class style that asks Windows for a drop shadow. CreateParams adds it when the
        /// window handle is created.
        /// </summary>
        const int CS_DROPSHADOW = 0x20000;
        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                cp.ClassStyle |= CS_DROPSHADOW;
                return cp;
            }
        }  
    }
}
