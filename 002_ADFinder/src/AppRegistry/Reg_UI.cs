/*
 * Supplies default UI settings for the application and exposes them as typed properties over the
 * registry helpers in Reg_Base. The defaults come from the screen working area: the form gets a
 * fixed fraction of its width and height and is placed bottom-right by GuiHelper. It is stored
 * both as an absolute rectangle and as a ratio rectangle scaled by 10000. Each property reads and
 * writes through the same key string used in SetDefaultValues.
 */
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using ADFinder.Utils;

namespace ADFinder.AppRegistry
{
    // Supports Registry management of UI-related application settings. Derives from Reg_Base base class.
    internal class Reg_UI : Reg_Base
    {
        public Reg_UI(bool bCurrentUser, string regPath, bool bWritable) : base(bCurrentUser, regPath, bWritable)
        {
        }

        public override void SetDefaultValues(Hashtable htCustomerParams)
        {
            int scrWidth, scrHeight;
            int formWidth, formHeight;
            Point formLocation;
            string formRatioX, formRatioY;

            Rectangle winArea = SystemInformation.WorkingArea;
            scrWidth = winArea.Width;
            scrHeight = winArea.Height;

            // Rounds to nearest. Example: a 1024x768 working area gives 0.49609375*1024+0.5 =
            // 508.5 → 508 wide and 0.35820895*768+0.5 ≈ 275.6 → 275 high.
            formWidth = (int)( 0.49609375f*scrWidth + 0.5);
            formHeight = (int)( 0.35820895f*scrHeight + 0.5);

            // Note the argument order is height before width.
            formLocation = GuiHelper.GetWindowsPreferedLocation(GuiHelper.FormLocationType.LocBottomRight, formHeight, formWidth); 

            // Stored as "[x,y,width,height]", with X shifted 4 pixels left of the computed
            // location.
            AddHashTable(htCustomerParams, hTableStr, "UI_FORM_RECT", 
                "[" + (formLocation.X-4) + "," + (formLocation.Y) + "," + formWidth +"," + formHeight + "]");
                
            // Integer division truncates; for example, X-4 = 500 on a 1024-wide area gives
            // 5000000/1024 → 4882.
            formRatioX = (((formLocation.X-4)*10000/scrWidth)).ToString();
            formRatioY = (((formLocation.Y-2)*10000/scrHeight)).ToString();

            // Width and height here are the fixed factors above times 10000, truncated
            // (0.4960…→4960, 0.3582…→3582), matching the 10000 scale of the X and Y ratios.
            AddHashTable(htCustomerParams, hTableStr, "UI_FORM_RATIO_RECT", 
                "[" + formRatioX + "," + formRatioY + "," + 4960 +"," + 3582 + "]" );

            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_PROFILE_NUM", 18);

            AddHashTable(htCustomerParams, hTableStr, "FORM_TITLE_LABEL", frmMain.GetFormTitleLabelDefaultSetting());
            AddHashTable(htCustomerParams, hTableStr, "FORM_TITLE_IMAGE", frmMain.GetFormTitleImageDefaultSetting());

            AddHashTable(htCustomerParams, hTableStr, "ABOUT_URL_LINK", "[www.product-portal.example,"+ AppConfig.urlCorpDir_portalSite + ",0,0]" );
        }

        /// <summary>
        /// Only delegates; there is no UI-specific write step.
        /// </summary>
        public override void WriteDefaultValuesToRegistry()
        {
            base.WriteDefaultValuesToRegistry();
        }

        public override void LoadValuesFromRegistry()
        {
            base.LoadValuesFromRegistry();
        }
        #region UI Properties Exposed

        public Rectangle UiForm_Rect
        {
            get { return UiGetRect("UI_FORM_RECT"); }
            set { UiSetRect("UI_FORM_RECT", value); }
        }


        public Rectangle UiForm_RatioRect
        {
            get { return UiGetRect("UI_FORM_RATIO_RECT"); }
            set { UiSetRect("UI_FORM_RATIO_RECT", value); }
        }
        public LinkLabelInfo FormTitleLabel 
        {
            get { return GetLinkLabelInfo("FORM_TITLE_LABEL"); }
            set { SetLinkLabelInfo("FORM_TITLE_LABEL", value); }
        }

        public ImageInfo FormTitleImage
        {
            get { return GetImageInfo("FORM_TITLE_IMAGE"); }
            set { SetImageInfo("FORM_TITLE_IMAGE", value); }
        }

        public LinkLabelInfo AboutUrlLinkLabel
        {
            get { return GetLinkLabelInfo("ABOUT_URL_LINK"); }
            set { SetLinkLabelInfo("ABOUT_URL_LINK", value); }
        }
           
        public Color UI_THEME_TITLE_COLOR
        {
            get { return UiGetRegRgbColor("UI_THEME_00_TITLE_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_00_TITLE_COLOR", value); }
        }

        public int UI_THEME_PROFILE_NUM
        {
            // Convert.ToInt32 turns a missing (null) entry into 0 rather than throwing.
            get { return System.Convert.ToInt32(hTableInt["UI_THEME_PROFILE_NUM"]); }
            set { SetKeyValue("UI_THEME_PROFILE_NUM", value); }
        }
        #endregion
    }

}
