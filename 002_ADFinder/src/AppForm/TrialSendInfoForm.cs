/*
 * Collects a trial user's name, email and country in a dialog built on CorpDirTemplateForm0, whose
 * inherited glassButton1 becomes Submit and whose ButtonOk_Click is overridden. On first load the
 * country box is filled from the installed cultures' regions. Submit passes the entered text to
 * TrialSendInfo.Instance for validation, then either marks the invalid fields in red or closes
 * with DialogResult.OK so the caller can read the UserName, UserEmail and UserCountry properties.
 * The privacy link writes an embedded RTF file into the application folder and shows it in a modal
 * CorpDirTemplateForm1 viewer that is tracked in viewerForm.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Threading;

// UI Specific
using EnhancedGlassButton;

// From this Project
using ADFinder.AppForm;
using ADFinder.CustomControls;


namespace ADFinder.AppForm
{
    public partial class TrialSendInfoForm : CorpDirTemplateForm0
    {
        /// <summary>
        /// Guards the Load handler so the country list is filled only once, even if Load is raised
        /// again.
        /// </summary>
        private bool bFirstTimeLoad = true;

        /// <summary>
        /// Each of these properties returns the live, untrimmed control text, so callers should
        /// read them after the dialog returns and before it is disposed.
        /// </summary>
        public String UserName
        {
            get { return tbox_Name.Text; }
        }

        public String UserEmail
        {
            get { return tbox_Email.Text; }
        }

        public String UserCountry
        {
            get { return comboBox_Country.Text; }
        }

        /// <summary>
        /// Method: Message output in Dynamic Status Line 
        /// This is generic and can be used for short messages other than Error Message. 
        /// In the latter case, parameters are: 
        ///   lbl_StatusLine.Text = "Error Message"
        ///   lbl_StatusLine.ForeColor = System.Drawing.Color.Red
        ///   lbl_StatusLine.Visible = true
        ///</summary> 
        public void StatusLine(string msgText, System.Drawing.Color msgColor)
        {
            // msgText must not be null because its Length is read; an empty string hides the label
            // instead of showing blank text.
            if (msgText.Length > 0)
            {
                lbl_StatusLine.Text = msgText;
                lbl_StatusLine.ForeColor = msgColor;
                lbl_StatusLine.Visible = true;
            }
            else
            {
                lbl_StatusLine.Visible = false;
            }
        }

        public TrialSendInfoForm()
        {
            InitializeComponent();
            // glassButton1 comes from the base form's bottom panel, so it is relabelled and shown
            // here rather than in the designer.
            glassButton1.Text = "Submit";
            glassButton1.Visible = true;
            // This overrides the TabStop = true set in InitializeComponent, keeping the link out
            // of the tab order.
            this.linkLabel_Privacy.TabStop = false;
            TopPanelImageResizeMode = CorpDirTemplateForm0.TopPanelImageResizing.Horizontal;
        }

        private void TrialEmailUserInfoForm_Load(object sender, EventArgs e)
        {
            if (bFirstTimeLoad == false)
                return;

            bFirstTimeLoad = false;

            // Any exception while listing regions is swallowed, which can leave the combo box
            // partly filled but never blocks the form from opening.
            try
            {
                foreach (String countryName in GetCountryList())
                {
                   comboBox_Country.Items.Add(countryName);
                }

                // Setting Sorted after all items are added makes the box sort the whole list
                // alphabetically at once.
                comboBox_Country.Sorted = true;
            }
            catch { }
        }

        // Override the OK button click handler of the parent
        protected override void ButtonOk_Click(object sender, EventArgs e)
        {
            TrialSendInfo.ValidationInfo retValidationInfo = new TrialSendInfo.ValidationInfo();
            retValidationInfo._szName = tbox_Name.Text;
            retValidationInfo._szEmail = tbox_Email.Text;
            retValidationInfo._szCountry = comboBox_Country.Text;

            // The validator receives the struct by ref and sets the _bNameValid, _bEmailValid and
            // _bCountryValid flags used below.
            if (TrialSendInfo.Instance.ValidateUserDataInfo(ref retValidationInfo) == false)
            {
                // The message is set, cleared, then set again after a 300 ms pause on the UI
                // thread before the field labels are recoloured.
                StatusLine("Please fill in missing fields", Color.Red); 
                StatusLine("", Color.Red); 
                System.Threading.Thread.Sleep(300); // 0.3 seconds
                StatusLine("Please fill in missing fields", Color.Red);

                // Labels of valid fields are set back to black, so marks from an earlier failed
                // attempt are cleared.
                lbl_name.ForeColor = (retValidationInfo._bNameValid ? Color.Black : Color.Red);
                lbl_email.ForeColor = (retValidationInfo._bEmailValid ? Color.Black : Color.Red);
                lbl_country.ForeColor = (retValidationInfo._bCountryValid ? Color.Black : Color.Red);
            }
            else
            {
                // Setting DialogResult before Close lets a ShowDialog caller see OK; the Cancel
                // handler below does the same with Cancel.
                this.DialogResult = DialogResult.OK;
                this.Close();
            }
        }

        private void btn_Cancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        // Method: Validate Input 
        // Return: the first control holding invalid input, or null if all input is valid
        // szErrorMessage receives the name of the invalid field
        public Control ValidateUserDataInfo(ref String szErrorMessage)
        {
            Control errorControlControl = null;

            // Checks run in the order name, email, country, and the first failure returns at once,
            // so only one field is reported per call.
            if (this.UserName.Trim().Length == 0)
            {
                errorControlControl = tbox_Name;
                szErrorMessage = "Name";
                return errorControlControl;
            }

            String szEmail = UserEmail.Trim();
            Boolean bValidMail = false;
            // The email test is loose: "a@b" splits into two parts and passes, while "@b" and "a@"
            // leave one part after empty entries are removed and fail.
            if (szEmail.Length > 0 && szEmail.Contains("@")) 
            {
                String[] splitMailArray = szEmail.Split(new string[] {"@"} , StringSplitOptions.RemoveEmptyEntries);
                if (splitMailArray.Length >= 2)
                {
                    bValidMail = true;
                }
            }

            if (bValidMail == false)
            {
                errorControlControl = tbox_Email;
                szErrorMessage = "Email";
                return errorControlControl;
            }

            // The designer's placeholder "<Select Country> " contains "<", so an untouched box
            // counts as empty.
            if (this.UserCountry.Trim().Length == 0 || this.UserCountry.Trim().Contains("<"))
            {
                 errorControlControl = comboBox_Country;
                 szErrorMessage = "Country";
            }

            return errorControlControl;
        }

        public static List<String> GetCountryList()
        {
            List<String> counties = new List<String>();

            // Specific cultures each map to a region; several share one, for example en-US and
            // es-US both give "United States", hence the duplicate check.
            CultureInfo[] CInfoList = CultureInfo.GetCultures(CultureTypes.SpecificCultures | CultureTypes.InstalledWin32Cultures);
            foreach (CultureInfo CInfo in CInfoList)
            {
                try
                {
                    // RegionInfo can throw for a culture whose LCID it cannot map; such cultures
                    // are skipped silently.
                    RegionInfo r = new RegionInfo(CInfo.LCID);
                    if (!(counties.Contains(r.EnglishName)))
                    {
                        counties.Add(r.EnglishName); 
                    }
                }
                catch { }
            }

            return counties;
        }

        private void linkPrivacyStatment_Click(object sender, LinkLabelLinkClickedEventArgs e)
        {
            DisplayPrivacyFile();
        }

        private void DisplayPrivacyFile()
        {
            try
            {
                // === Create Privacy Statement file in App Root Directory
                String strv2cPrivacyPolicy = AppDomain.CurrentDomain.BaseDirectory + "SolneTix-Privacy-Stetement.rtf";
                // The file is rebuilt from the assembly resource on every click and opened only if
                // writing succeeded.
                if (CreateFileFromEmbeddedStream(strv2cPrivacyPolicy, "ADFinder.Resources.SolneTix-Privacy-Stetement.rtf") == true)
                {
                    BrowseDocument(strv2cPrivacyPolicy);
                }
            }
            catch (Exception exp)
            {
                AppLogger.LogMsgErr0("LocalDb.cs: CreateDefaultDB(): Exception: " + exp.Message);
            }
        }

        private Boolean CreateFileFromEmbeddedStream(String szFileNameToCreate, String NameSpace)
        {
            Boolean retSuccess = true;

            try
            {
                // Get the file from resources
                System.Reflection.Assembly myAssembly;
                myAssembly = System.Reflection.Assembly.GetExecutingAssembly();
                String fileNameSpace = NameSpace;

                // An existing copy is deleted first so the written file always matches the
                // embedded resource.
                if (System.IO.File.Exists(szFileNameToCreate))
                {
                    System.IO.File.Delete(szFileNameToCreate);
                }

                // If no resource has this name the stream is null, the Length access throws, and
                // the catch logs it and returns false.
                System.IO.Stream myStream = myAssembly.GetManifestResourceStream(fileNameSpace);

                // Create buffer object and write file from stream to that buffer
                byte[] myBuffer = new byte[myStream.Length];
                myStream.Read(myBuffer, 0, (int)myStream.Length);
                System.IO.FileStream myFile = System.IO.File.Create(szFileNameToCreate);
                // Write buffer to file (in working directory)
                myFile.Write(myBuffer, 0, myBuffer.Length);
                myFile.Close();
                myStream.Close();
            }
            catch (Exception exp)
            {
                AppLogger.LogMsgErr0("TrialSendUserInfo.cs: CreateFileFromEmbeddedStream(): Exception: " + exp.Message);
                retSuccess = false;
            }

            return retSuccess;
        }

        enum BrowserDocViewerType
        {
            GenericOpen,
            WebBrowser,
            RichTextBox
        }

        enum BrowserDocDialogType
        {
            Show,
            ShowDialog
        }

        private void BrowseDocument(String docPathUrlName)
        {
            // The one-argument overload shows the document in a RichTextBox inside a modal viewer.
            BrowseDocument(docPathUrlName, BrowserDocViewerType.RichTextBox,
                BrowserDocDialogType.ShowDialog);
        }

        CorpDirTemplateForm1 viewerForm;

        private void BrowseDocument(String docPathUrlName, BrowserDocViewerType docViewerType, 
            BrowserDocDialogType browserDocDialogType)
        {
            // GenericOpen hands the path to the shell's associated application and skips the
            // viewer form entirely.
            if (docViewerType == BrowserDocViewerType.GenericOpen)
            {
                System.Diagnostics.Process proc = new System.Diagnostics.Process();
                proc.StartInfo.FileName = docPathUrlName;
                proc.Start();
                return;
            }

            // Only one viewer is kept; an earlier one is closed, which also runs the closing
            // handler.
            if (viewerForm != null)
                viewerForm.Close(); 
                
            viewerForm = new ADFinder.AppForm.CorpDirTemplateForm1(CorpDirTemplateForm1.TemplateView.DocViewer, CorpDirTemplateForm1.TopPanelImageResizing.Vertical);

            viewerForm.FormBorderStyle = FormBorderStyle.Sizable;
            viewerForm.TopMost = true;
            viewerForm.ControlBox = false;
            // The Sizable style set above is replaced here, so the viewer ends up borderless.
            viewerForm.FormBorderStyle = FormBorderStyle.None;
            viewerForm.ShowInTaskbar = false;
            viewerForm.Left += 10;
            viewerForm.Top += 10;
            // Manual start position keeps the Left and Top values adjusted above.
            viewerForm.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            viewerForm.Closing += new CancelEventHandler(webBrwoserForm_Closing);

            Control docViewerControl = null;
            switch (docViewerType)
            {
                case BrowserDocViewerType.WebBrowser:
                    docViewerControl = new System.Windows.Forms.WebBrowser();
                    break;

                case BrowserDocViewerType.RichTextBox:
                default:
                    docViewerControl = new System.Windows.Forms.RichTextBox();
                    break;
            }

            docViewerControl.Dock = System.Windows.Forms.DockStyle.Fill;
            // The control is added to the viewer's container before content is loaded into it.
            viewerForm.DocViewerContainer.Controls.Add(docViewerControl);

            switch (docViewerType)
            {
                case BrowserDocViewerType.WebBrowser:
                    ((System.Windows.Forms.WebBrowser)docViewerControl).Navigate(docPathUrlName);
                    break;

                case BrowserDocViewerType.RichTextBox:
                default:
                    ((System.Windows.Forms.RichTextBox)docViewerControl).LoadFile(docPathUrlName);
                    break;
            }

            // A modeless viewer stays referenced in viewerForm until it closes.
            if (browserDocDialogType == BrowserDocDialogType.Show)
                viewerForm.Show();
            else
            {
                // The closing handler clears viewerForm, so the shown form is kept to release it.
                Form modalForm = viewerForm;
                modalForm.ShowDialog();
                modalForm.Dispose();
            }
        }

        private void webBrwoserForm_Closing(object sender, CancelEventArgs e)
        {
            // Removing a freshly created delegate works because delegates with the same target and
            // method compare equal.
            viewerForm.Closing -= new CancelEventHandler(webBrwoserForm_Closing);

            // A copy is walked: disposing a control removes it from the form's collection.
            Control[] controls = new Control[viewerForm.Controls.Count];
            viewerForm.Controls.CopyTo(controls, 0);
            foreach (Control c in controls)
            {
                c.Dispose();
                viewerForm.Controls.Remove(c);
            }

            // Clearing the field lets the next BrowseDocument call create a new viewer without
            // closing a finished one.
            viewerForm = null;
        }
    }
}
