/*
 * Serves as a settings page whose grid rows pair a field name with toggle cells. The page accepts
 * OK without checks, and its load handler only sets colors and inset cell borders. The helpers map
 * a group of radio buttons to and from a 1-based position. Whenever a field's show box is
 * unchecked, its search box is cleared as well.
 */
using System.Windows.Forms;

using System.Drawing;
using static ADFinder.DBS.LocalDbConfig;

namespace ADFinder
{
    public partial class DispSearchPage : BaseFormPage
    {
        public DispSearchPage(string szFormName)
            : base(szFormName)
        {
            InitializeComponent();
        }

        public override bool ProcessButtonOK()
        {
            // OK is never refused by this page.
            return true;
        }

        /// <summary>
        /// Positions are 1-based: RbState 2 checks the second control and clears the rest, and 0 or
        /// a number past the count clears them all. Every control in the collection must be a
        /// RadioButton, or the cast throws.
        /// </summary>
        private void SetRadioButtonState(Control.ControlCollection controls, int RbState)
        {
            int i = 0;
            foreach (Control control in controls)
            {
                i++;
                RadioButton rb = (System.Windows.Forms.RadioButton)control;
                rb.Checked = ((RbState == i) ? true : false);
            }
        }

        /// <summary>
        /// Returns the 1-based position of the first checked button, for example 3 when only the
        /// third is checked, or 0 when none is checked.
        /// </summary>
        private int GetRadioButtonState(Control.ControlCollection controls)
        {
            int result = 0;
            int i = 0;
            foreach (Control control in controls)
            {
                i++;
                RadioButton rb = (RadioButton)control;
                if (rb.Checked == true)
                {
                    result = i;
                    break;
                }
            }
            return result;
        }

        private void DispSearchPage_Load(object sender, System.EventArgs e)
        {
            TableLayoutColumnStyleCollection columnsStyle = this.tableLayoutPanel1.ColumnStyles;

            this.BackColor = System.Drawing.Color.Linen;
            this.tableLayoutPanel1.BackColor = System.Drawing.Color.Linen;
            this.tableLayoutPanel1.CellBorderStyle = TableLayoutPanelCellBorderStyle.Inset;

        }

        /// <summary>
        /// A field can only stay searchable while it is shown. This method clears search boxes but
        /// never checks one, and it never changes a show box.
        /// </summary>
        private void SyncShowAndSearchFieldsCheckBoxes()
        {
            if (!CB_ShowName.Checked)
                CB_SearchName.Checked = false;
            if (!CB_ShowSurname.Checked)
                CB_SearchSurname.Checked = false;
            if (!CB_ShowPhone.Checked)
                CB_SearchPhone.Checked = false;
            if (!CB_ShowMobile.Checked)
                CB_SearchMobile.Checked = false;

            if (!CB_ShowMobile.Checked)
                CB_SearchMobile.Checked = false;
            if (!CB_ShowEmail.Checked)
                CB_SearchEmail.Checked = false;
            if (!CB_ShowFax.Checked)
                CB_SearchFax.Checked = false;
            if (!CB_ShowOffice.Checked)
                CB_SearchOffice.Checked = false;
            if (!CB_ShowDepartment.Checked)
                CB_SearchDepartment.Checked = false;
            if (!CB_ShowTitle.Checked)
                CB_SearchTitle.Checked = false;
            if (!CB_ShowNotes.Checked)
                CB_SearchNotes.Checked = false;
        }

        private void CB_ShowOrSearch_CheckedChanged(object sender, System.EventArgs e)
        {
            SyncShowAndSearchFieldsCheckBoxes();
        }
    }
}
