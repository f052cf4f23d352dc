/*
 * Dialog shown when the evaluation period has ended. On load it relabels the inherited
 * glassButton1 as Close, shows it and attaches it to ButtonOK_Click. The Buy Now link also closes
 * the dialog and then calls the base form's CorpDir_urlPurchaseSite.
 */
using System;
using System.Drawing.Drawing2D;
using System.IO.Pipes;
using System.Windows.Forms;
using ADFinder.CustomControls;

namespace ADFinder.AppForm
{
    public partial class TrialExpirationForm : CorpDirTemplateForm1
    {
        private void PropogateEvents1(Control control)
        {
            foreach (Control c in control.Controls)
            {
                if (c is Button)
                {
                    c.Click += ButtonOK_Click;
                }
                PropogateEvents1(c);
            }
        }
		
        private void Lbl_CorDir_urlPurchaseSite(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // The dialog is closed with an OK result before control passes to
            // CorpDir_urlPurchaseSite.
            closeDialog();
            CorpDir_urlPurchaseSite();
        }




        public TrialExpirationForm()
        {
            InitializeComponent();
            this.TopPanelImageResizeMode = TopPanelImageResizing.Horizontal;
        }

        private void corpDirTemplate1_Load(object sender, EventArgs e)
        {
            glassButton1.Text = "Close";

            glassButton1.Visible = true;
            glassButton1.Click += new EventHandler(ButtonOK_Click);

        }

        private void ButtonOK_Click(object sender, EventArgs e)
        {
            closeDialog();
        }

        private void closeDialog()
        {
            // Setting DialogResult before Close makes ShowDialog return OK, whether the user
            // pressed Close or the link.
            DialogResult = DialogResult.OK;
            Close();
        }

    }
}
