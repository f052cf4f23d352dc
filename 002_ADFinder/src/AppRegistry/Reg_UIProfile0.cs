/*
 * Holds default values and typed properties for a set of UI theme settings. SetDefaultValues seeds
 * every key with its default, putting integer settings into hTableInt and color settings, written
 * as bracketed number triples, into hTableStr. Integer and font-style getters read hTableInt
 * directly. Color getters and setters go through UiGetRegRgbColor and UiSetRegRgbColor. Integer
 * and font-style setters go through SetKeyValue. The constructor and the write and load overrides
 * only hand off to Reg_Base.
 */
namespace ADFinder.AppRegistry
{
    using System;
    using System.Collections;
    using System.Drawing;

    internal class Reg_UIProfile0 : Reg_Base
    {
        /// <summary>
        /// All three arguments pass unchanged to Reg_Base; this class adds nothing to construction.
        /// </summary>
        public Reg_UIProfile0(bool bCurrentUser, string regPath, bool bWritable) : base(bCurrentUser, regPath, bWritable)
        {
        }

        /// <summary>
        /// Each key name carries a two-digit group number (00, 10, 20, 30, 40, 50) that the
        /// property names below leave out. A getter must read the same table its key was seeded
        /// into: integers from hTableInt, colors from hTableStr via the color helpers.
        /// </summary>
        public override void SetDefaultValues(Hashtable htCustomerParams)
        {
            // Only 0 or 1 is seeded for the *_ENB keys in this file; this one starts at 0.
            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_00_SIDE_BORDER_ENB", 0);
            // Color defaults are strings of three comma-separated numbers in brackets, the form
            // UiGetRegRgbColor is given to read.
            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_00_TITLE_COLOR", "[255,255,255]");
            // Font-style defaults are stored as integers that the properties cast to FontStyleNum,
            // not as System.Drawing.FontStyle values.
            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_00_TITLE_FONT_STYLE", 0);

            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_10_TOP_GLASS_STYLE_ENB", 0);
            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_10_TOP_START_COLOR", "[76,186,243]");
            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_10_TOP_END_COLOR", "[30,125,172]");
            // The top band's switch point defaults to 10, the middle band's to 100 and the bottom
            // band's to 0x58.
            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_10_TOP_SWITCH_POINT_PERCENT", 10);

            // The middle band is seeded with the same string for its start and end color.
            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_20_MID_START_COLOR", "[30,125,172]");
            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_20_MID_END_COLOR", "[30,125,172]");
            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_20_MID_SWITCH_POINT_PERCENT", 100);

            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_30_BOT_GLASS_STYLE_ENB", 0);
            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_30_BOT_START_COLOR", "[30,125,172]");
            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_30_BOT_END_COLOR", "[76,186,243]");
            // 0x58 is 88 in decimal, the default stored for the bottom band's switch point.
            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_30_BOT_SWITCH_POINT_PERCENT", 0x58);

            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_40_GLASS_GLOW_ENB", 0);
            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_40_GLASS_GLOW_COLOR", "[255,255,255]");

            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_50_HIDE_BUTTON_BACK_COLOR", "[135,206,250]");
            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_50_HIDE_BUTTON_FORE_COLOR", "[0,0,128]");
            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_50_HIDE_BUTTON_FONT_STYLE", 0);
            // The corner radius is a plain integer with a default of 5.
            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_50_HIDE_BUTTON_CORNER_RADIUS", 5);
            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_50_HIDE_BUTTON_GLOW_COLOR", "[255,255,255]");
            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_50_HIDE_BUTTON_INNER_BORDER_ENB", 0);
            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_50_HIDE_BUTTON_INNER_BORDER_COLOR", "[112,128,144]");
            // The outer border flag is the only *_ENB key seeded as 1; the inner border flag
            // starts at 0.
            AddHashTable(htCustomerParams, hTableInt, "UI_THEME_50_HIDE_BUTTON_OUTER_BORDER_ENB", 1);
            AddHashTable(htCustomerParams, hTableStr, "UI_THEME_50_HIDE_BUTTON_OUTER_BORDER_COLOR", "[39,143,201]");
        }

        /// <summary>
        /// Both overrides only call the base implementation, so writing defaults and loading values
        /// behave exactly as in Reg_Base.
        /// </summary>
        public override void WriteDefaultValuesToRegistry()
        {
            base.WriteDefaultValuesToRegistry();
        }

        public override void LoadValuesFromRegistry()
        {
            base.LoadValuesFromRegistry();
        }

        // ------------------------------------------------
        public int UI_THEME_SIDE_BORDER_ENB
        {
            // Integer getters index hTableInt directly. A key missing from the Hashtable yields
            // null, which Convert.ToInt32 turns into 0, so an absent value reads as 0 rather than
            // throwing.
            get { return Convert.ToInt32(hTableInt[("UI_THEME_00_SIDE_BORDER_ENB")]); }
            // Setters pass the key and the new value to SetKeyValue instead of writing hTableInt
            // here.
            set { SetKeyValue("UI_THEME_00_SIDE_BORDER_ENB", value); }
        }

        public Color UI_THEME_TITLE_COLOR
        {
            // Color values are kept as strings, so both directions go through the color helpers
            // rather than the integer table.
            get { return UiGetRegRgbColor("UI_THEME_00_TITLE_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_00_TITLE_COLOR", value); }
        }

        public FontStyle UI_THEME_TITLE_FONT_STYLE
        {
            get
            {
                // The stored int is cast to FontStyleNum and mapped by numToFontStyle. The setter
                // reverses this with FontStyleToNum, so the number kept under the key is always a
                // FontStyleNum value.
                FontStyleNum numFontStyle = (FontStyleNum)(Convert.ToInt32(hTableInt[("UI_THEME_00_TITLE_FONT_STYLE")]));
                return numToFontStyle(numFontStyle);
            }
            set { SetKeyValue("UI_THEME_00_TITLE_FONT_STYLE", (int)FontStyleToNum(value)); }
        }

        // ----------
        public int UI_THEME_TOP_GLASS_STYLE_ENB
        {
            // The top and bottom bands each have a glass-style flag plus start color, end color
            // and switch point; the middle band has no flag.
            get { return Convert.ToInt32(hTableInt[("UI_THEME_10_TOP_GLASS_STYLE_ENB")]); }
            set { SetKeyValue("UI_THEME_10_TOP_GLASS_STYLE_ENB", value); }
        }
        public Color UI_THEME_TOP_START_COLOR
        {
            get { return UiGetRegRgbColor("UI_THEME_10_TOP_START_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_10_TOP_START_COLOR", value); }
        }
        public Color UI_THEME_TOP_END_COLOR
        {
            get { return UiGetRegRgbColor("UI_THEME_10_TOP_END_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_10_TOP_END_COLOR", value); }
        }
        public int UI_THEME_TOP_SWITCH_POINT_PERCENT
        {
            // Like the other integer getters, a missing key reads as 0 here.
            get { return Convert.ToInt32(hTableInt[("UI_THEME_10_TOP_SWITCH_POINT_PERCENT")]); }
            set { SetKeyValue("UI_THEME_10_TOP_SWITCH_POINT_PERCENT", value); }
        }
        // -----------------------
        public Color UI_THEME_MIDDLE_START_COLOR
        {
            get { return UiGetRegRgbColor("UI_THEME_20_MID_START_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_20_MID_START_COLOR", value); }
        }
        public Color UI_THEME_MIDDLE_END_COLOR
        {
            get { return UiGetRegRgbColor("UI_THEME_20_MID_END_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_20_MID_END_COLOR", value); }
        }
        public int UI_THEME_MIDDLE_SWITCH_POINT_PERCENT
        {
            get { return Convert.ToInt32(hTableInt[("UI_THEME_20_MID_SWITCH_POINT_PERCENT")]); }
            set { SetKeyValue("UI_THEME_20_MID_SWITCH_POINT_PERCENT", value); }
        }
        // --------------------
        public int UI_THEME_BOTTOM_GLASS_STYLE_ENB
        {
            get { return Convert.ToInt32(hTableInt[("UI_THEME_30_BOT_GLASS_STYLE_ENB")]); }
            set { SetKeyValue("UI_THEME_30_BOT_GLASS_STYLE_ENB", value); }
        }
        public Color UI_THEME_BOTTOM_START_COLOR
        {
            get { return UiGetRegRgbColor("UI_THEME_30_BOT_START_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_30_BOT_START_COLOR", value); }
        }
        public Color UI_THEME_BOTTOM_END_COLOR
        {
            get { return UiGetRegRgbColor("UI_THEME_30_BOT_END_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_30_BOT_END_COLOR", value); }
        }
        public int UI_THEME_BOTTOM_SWITCH_POINT_PERCENT
        {
            get { return Convert.ToInt32(hTableInt[("UI_THEME_30_BOT_SWITCH_POINT_PERCENT")]); }
            set { SetKeyValue("UI_THEME_30_BOT_SWITCH_POINT_PERCENT", value); }
        }

        // ----------------
        public int UI_THEME_GLASS_GLOW_ENB
        {
            // The glow flag and glow color are separate keys; setting one does not touch the
            // other.
            get { return Convert.ToInt32(hTableInt[("UI_THEME_40_GLASS_GLOW_ENB")]); }
            set { SetKeyValue("UI_THEME_40_GLASS_GLOW_ENB", value); }
        }

        public Color UI_THEME_GLASS_GLOW_COLOR
        {
            get { return UiGetRegRgbColor("UI_THEME_40_GLASS_GLOW_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_40_GLASS_GLOW_COLOR", value); }
        }

        //// --------- 
        public Color UI_THEME_HIDE_BUTTON_BACK_COLOR
        {
            // The 50 group holds the hide button's colors, font style, corner radius, glow and two
            // borders.
            get { return UiGetRegRgbColor("UI_THEME_50_HIDE_BUTTON_BACK_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_50_HIDE_BUTTON_BACK_COLOR", value); }
        }

        public Color UI_THEME_HIDE_BUTTON_FORE_COLOR
        {
            get { return UiGetRegRgbColor("UI_THEME_50_HIDE_BUTTON_FORE_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_50_HIDE_BUTTON_FORE_COLOR", value); }
        }

        public FontStyle UI_THEME_HIDE_BUTTON_FONT_STYLE
        {
            get
            {
                // Uses the same int-to-FontStyleNum mapping as the title font style; a missing key
                // becomes 0 before the cast.
                FontStyleNum numFontStyle = (FontStyleNum)(Convert.ToInt32(hTableInt[("UI_THEME_50_HIDE_BUTTON_FONT_STYLE")]));
                return numToFontStyle(numFontStyle);
            }
            set { SetKeyValue("UI_THEME_50_HIDE_BUTTON_FONT_STYLE", (int)FontStyleToNum(value)); }
        }

        public int UI_THEME_HIDE_BUTTON_CORNER_RADIUS
        {
            get { return Convert.ToInt32(hTableInt[("UI_THEME_50_HIDE_BUTTON_CORNER_RADIUS")]); }
            set { SetKeyValue("UI_THEME_50_HIDE_BUTTON_CORNER_RADIUS", value); }
        }

        public Color UI_THEME_HIDE_BUTTON_GLOW_COLOR
        {
            get { return UiGetRegRgbColor("UI_THEME_50_HIDE_BUTTON_GLOW_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_50_HIDE_BUTTON_GLOW_COLOR", value); }
        }

        public int UI_THEME_HIDE_BUTTON_INNER_BORDER_ENB
        {
            get { return Convert.ToInt32(hTableInt[("UI_THEME_50_HIDE_BUTTON_INNER_BORDER_ENB")]); }
            set { SetKeyValue("UI_THEME_50_HIDE_BUTTON_INNER_BORDER_ENB", value); }
        }

        public Color UI_THEME_HIDE_BUTTON_INNER_BORDER_COLOR
        {
            get { return UiGetRegRgbColor("UI_THEME_50_HIDE_BUTTON_INNER_BORDER_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_50_HIDE_BUTTON_INNER_BORDER_COLOR", value); }
        }

        public int UI_THEME_HIDE_BUTTON_OUTER_BORDER_ENB
        {
            get { return Convert.ToInt32(hTableInt[("UI_THEME_50_HIDE_BUTTON_OUTER_BORDER_ENB")]); }
            set { SetKeyValue("UI_THEME_50_HIDE_BUTTON_OUTER_BORDER_ENB", value); }
        }

        public Color UI_THEME_HIDE_BUTTON_OUTER_BORDER_COLOR
        {
            get { return UiGetRegRgbColor("UI_THEME_50_HIDE_BUTTON_OUTER_BORDER_COLOR"); }
            set { UiSetRegRgbColor("UI_THEME_50_HIDE_BUTTON_OUTER_BORDER_COLOR", value); }
        }
    }
}
