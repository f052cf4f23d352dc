/*
 * Builds a lazily created, single holder of window theme profiles. Each profile is an object of
 * color, gradient switch-point, glass, glow and hide-button fields. The first read of Instance
 * fills an array in a fixed order, so a profile's array position is the number callers pass to
 * GetProfile. Numbers outside the array fall back to position 0, and GetMaxPrifleNum reports the
 * count so callers can stay in range. Position 0 copies every theme field from AppReg.Instance.
 * The other profiles start from the base class defaults and override some fields in their
 * constructors. Several of them derive from another profile and only switch the side border on.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ADFinder.AppForm
{
    class AppUI
    {
        /// <summary>
        /// Shared default gradient colors for UI_ProfileBase field initializers. They are static
        /// fields of the outer class, so they are set before any profile object is built.
        /// </summary>
        static Color darkBlueColor = Color.FromArgb(255, 30, 125, 172);
        static Color brightBlueColor = Color.FromArgb(255, 76, 186, 243);

        /// <summary>
        /// Holds the one AppUI object. It stays null until Instance is first read.
        /// </summary>
        static AppUI refAppUI = null;
        /// <summary>
        /// Ordered so that an element's index is its profile number. It is filled once, by the
        /// constructor through InitUIProfileList.
        /// </summary>
        UI_ProfileBase[] appProfilesList;

        AppUI()
        {
            InitUIProfileList();
        }

        public static AppUI Instance
        {
            get
            {
                // Only the first read builds the object and its profile list. Every later read
                // returns that same object, so the profile objects are shared by all callers.
                if (refAppUI == null)
                {
                    refAppUI = new AppUI();
                }

                return refAppUI;
            }
        }

        void InitUIProfileList()
        {
            // Order here defines the profile numbers. For example, 0 is the registry-backed
            // profile, 1 is AppUI_Profile100, 4 is AppUI_Profile200, and 21 is AppUI_Profile703,
            // giving 22 entries. Building the registry profile here means AppReg.Instance is read
            // when this list is built, not each time a profile is fetched.
            appProfilesList = new UI_ProfileBase[]{
                new AppUI_Profile0_CustomFromRegistry(),
                new AppUI_Profile100 (),
                new AppUI_Profile101(),
                new AppUI_Profile102(),
                new AppUI_Profile200 (),
                new AppUI_Profile201(),
                new AppUI_Profile202(),
                new AppUI_Profile203(),
                new AppUI_Profile204(),
                new AppUI_Profile205(),
                new AppUI_Profile206(),
                new AppUI_Profile207(),
                new AppUI_Profile300 (),
                new AppUI_Profile301 (),
                new AppUI_Profile400 (),
                new AppUI_Profile401(),
                new AppUI_Profile500 (),
                new AppUI_Profile501 (),
                new AppUI_Profile700 (),
                new AppUI_Profile701(),
                new AppUI_Profile702 (),
                new AppUI_Profile703 () };
        }

        /// <summary>
        /// Returns the shared profile object at profileNum, not a copy. Changes a caller makes to
        /// its public fields are seen by every later caller of the same number.
        /// </summary>
        public UI_ProfileBase GetProfile(int profileNum)
        {

            // Out-of-range numbers do not throw. For example, -1 or 22 both return the
            // registry-backed profile at index 0.
            if ((profileNum < 0 || profileNum >= appProfilesList.Length))
                return appProfilesList[0];

            return appProfilesList[profileNum];
        }

        /// <summary>
        /// Returns the count, currently 22, which is one past the highest valid number. Valid
        /// arguments to GetProfile run from 0 to this value minus 1.
        /// </summary>
        public int GetMaxPrifleNum()
        {
            return appProfilesList.Length;
        }

        /// <summary>
        /// Field initializers give every profile these defaults before any derived constructor body
        /// runs. A subclass therefore only assigns the fields it wants to differ. The switch-point
        /// percentages default to 10 for top, 100 for middle and 88 for bottom.
        /// </summary>
        public class UI_ProfileBase
        {
            public Color UI_THEME_TITLE_COLOR = Color.FromArgb(255, 120, 120, 120);
            public bool UI_THEME_SIDE_BORDER_ENB = false;
            public FontStyle UI_THEME_TITLE_FONT_STYLE = FontStyle.Regular;

            public bool UI_THEME_TOP_GLASS_STYLE_ENB = false;
            public Color UI_THEME_TOP_START_COLOR = brightBlueColor;
            public Color UI_THEME_TOP_END_COLOR = darkBlueColor;
            public Int32 UI_THEME_TOP_SWITCH_POINT_PERCENT = 10;

            public Color UI_THEME_MIDDLE_START_COLOR = darkBlueColor;
            public Color UI_THEME_MIDDLE_END_COLOR = darkBlueColor;
            public Int32 UI_THEME_MIDDLE_SWITCH_POINT_PERCENT = 100;

            public bool UI_THEME_BOTTOM_GLASS_STYLE_ENB = false;
            public Color UI_THEME_BOTTOM_START_COLOR = darkBlueColor;
            public Color UI_THEME_BOTTOM_END_COLOR = brightBlueColor;
            public Int32 UI_THEME_BOTTOM_SWITCH_POINT_PERCENT = 88;

            public bool UI_THEME_GLASS_GLOW_ENB = false;
            public Color UI_THEME_GLASS_GLOW_COLOR = Color.FromArgb(255, 255, 255, 255);

            public Color UI_THEME_HIDE_BUTTON_BACK_COLOR = Color.FromArgb(255, 39, 143, 201);
            public Color UI_THEME_HIDE_BUTTON_FORE_COLOR = Color.Navy;
            public FontStyle UI_THEME_HIDE_BUTTON_FONT_STYLE = FontStyle.Regular;

            public Int32 UI_THEME_HIDE_BUTTON_CORNER_RADIUS = 5;
            public Color UI_THEME_HIDE_BUTTON_GLOW_COLOR = Color.White;

            public bool UI_THEME_HIDE_BUTTON_INNER_BORDER_ENB = false;
            public Color UI_THEME_HIDE_BUTTON_INNER_BORDER_COLOR = Color.FromArgb(255, 112, 128, 144);

            public bool UI_THEME_HIDE_BUTTON_OUTER_BORDER_ENB = true;
            public Color UI_THEME_HIDE_BUTTON_OUTER_BORDER_COLOR = Color.FromArgb(255, 39, 143, 201);
        }

        /// <summary>
        /// Overwrites every field of UI_ProfileBase with the matching AppReg value, so none of the
        /// base defaults remain in this profile. The AppReg reference is static, so it is shared by
        /// all instances and reassigned on each construction.
        /// </summary>
        class AppUI_Profile0_CustomFromRegistry : UI_ProfileBase
        {
            protected static AppReg _AppReg;

            public AppUI_Profile0_CustomFromRegistry()
            {
                _AppReg = AppReg.Instance;

                UI_THEME_SIDE_BORDER_ENB = _AppReg.UI_THEME_SIDE_BORDER_ENB;
                UI_THEME_TITLE_COLOR = _AppReg.UI_THEME_TITLE_COLOR;
                UI_THEME_TITLE_FONT_STYLE = _AppReg.UI_THEME_TITLE_FONT_STYLE;

                UI_THEME_TOP_GLASS_STYLE_ENB = _AppReg.UI_THEME_TOP_GLASS_STYLE_ENB;
                UI_THEME_TOP_START_COLOR = _AppReg.UI_THEME_TOP_START_COLOR;
                UI_THEME_TOP_END_COLOR = _AppReg.UI_THEME_TOP_END_COLOR;
                UI_THEME_TOP_SWITCH_POINT_PERCENT = _AppReg.UI_THEME_TOP_SWITCH_POINT_PERCENT;

                UI_THEME_MIDDLE_START_COLOR = _AppReg.UI_THEME_MIDDLE_START_COLOR;
                UI_THEME_MIDDLE_END_COLOR = _AppReg.UI_THEME_MIDDLE_END_COLOR;
                UI_THEME_MIDDLE_SWITCH_POINT_PERCENT = _AppReg.UI_THEME_MIDDLE_SWITCH_POINT_PERCENT;

                UI_THEME_BOTTOM_GLASS_STYLE_ENB = _AppReg.UI_THEME_BOTTOM_GLASS_STYLE_ENB;
                UI_THEME_BOTTOM_START_COLOR = _AppReg.UI_THEME_BOTTOM_START_COLOR;
                UI_THEME_BOTTOM_END_COLOR = _AppReg.UI_THEME_BOTTOM_END_COLOR;
                UI_THEME_BOTTOM_SWITCH_POINT_PERCENT = _AppReg.UI_THEME_BOTTOM_SWITCH_POINT_PERCENT;

                UI_THEME_GLASS_GLOW_ENB = _AppReg.UI_THEME_GLASS_GLOW_ENB;
                UI_THEME_GLASS_GLOW_COLOR = _AppReg.UI_THEME_GLASS_GLOW_COLOR;

                UI_THEME_HIDE_BUTTON_BACK_COLOR = _AppReg.UI_THEME_HIDE_BUTTON_BACK_COLOR;
                UI_THEME_HIDE_BUTTON_FORE_COLOR = _AppReg.UI_THEME_HIDE_BUTTON_FORE_COLOR;
                UI_THEME_HIDE_BUTTON_FONT_STYLE = _AppReg.UI_THEME_HIDE_BUTTON_FONT_STYLE;

                UI_THEME_HIDE_BUTTON_CORNER_RADIUS = _AppReg.UI_THEME_HIDE_BUTTON_CORNER_RADIUS;
                UI_THEME_HIDE_BUTTON_GLOW_COLOR = _AppReg.UI_THEME_HIDE_BUTTON_GLOW_COLOR;

                UI_THEME_HIDE_BUTTON_INNER_BORDER_ENB = _AppReg.UI_THEME_HIDE_BUTTON_INNER_BORDER_ENB;
                UI_THEME_HIDE_BUTTON_INNER_BORDER_COLOR = _AppReg.UI_THEME_HIDE_BUTTON_INNER_BORDER_COLOR;

                UI_THEME_HIDE_BUTTON_OUTER_BORDER_ENB = _AppReg.UI_THEME_HIDE_BUTTON_OUTER_BORDER_ENB;
                UI_THEME_HIDE_BUTTON_OUTER_BORDER_COLOR = _AppReg.UI_THEME_HIDE_BUTTON_OUTER_BORDER_COLOR;
            }
        }

        /// <summary>
        /// Assigns nothing, so every field keeps the UI_ProfileBase default.
        /// </summary>
        class AppUI_Profile00 : UI_ProfileBase
        {
            public AppUI_Profile00()
            {
            }
        }

        /// <summary>
        /// Sets only the title and gradient fields. The glass, glow and hide-button fields keep
        /// base defaults. The middle band uses the same color at both ends, so it is a single flat
        /// color.
        /// </summary>
        class AppUI_Profile100 : UI_ProfileBase
        {
            public AppUI_Profile100()
            {
                UI_THEME_TITLE_COLOR = Color.FromArgb(255, 88, 88, 88);
                UI_THEME_TITLE_FONT_STYLE = FontStyle.Regular;

                Color lightBlue = Color.FromArgb(255, 4, 162, 221);
                Color darkBlue = Color.FromArgb(255, 38, 186, 242);

                UI_THEME_TOP_START_COLOR = lightBlue;
                UI_THEME_TOP_END_COLOR = darkBlue;
                UI_THEME_TOP_SWITCH_POINT_PERCENT =22;

                UI_THEME_MIDDLE_START_COLOR = lightBlue;
                UI_THEME_MIDDLE_END_COLOR = lightBlue;
                UI_THEME_MIDDLE_SWITCH_POINT_PERCENT =100;

                UI_THEME_BOTTOM_START_COLOR = lightBlue;
                UI_THEME_BOTTOM_END_COLOR = darkBlue;
                UI_THEME_BOTTOM_SWITCH_POINT_PERCENT =52;
            }
        }

        /// <summary>
        /// The AppUI_Profile100 constructor runs first, so this profile equals profile 100 except
        /// that the side border flag is true. The same pattern holds for 201, 203, 301, 401, 501,
        /// 701 and 703.
        /// </summary>
        class AppUI_Profile101 : AppUI_Profile100
        {
            public AppUI_Profile101()
            {
                UI_THEME_SIDE_BORDER_ENB = true;
            }
        }

        class AppUI_Profile102 : UI_ProfileBase
        {
            public AppUI_Profile102()
            {
                UI_THEME_TITLE_COLOR = Color.White;
                UI_THEME_TITLE_FONT_STYLE = FontStyle.Regular;

                Color lightBlue = Color.FromArgb(255, 4, 148, 202);
                // darkBlue is the same value as lightBlue, so every start and end pair below is
                // one color and each band is flat.
                Color darkBlue = lightBlue;

                UI_THEME_TOP_START_COLOR = lightBlue;
                UI_THEME_TOP_END_COLOR = darkBlue;
                UI_THEME_TOP_SWITCH_POINT_PERCENT =22;

                UI_THEME_MIDDLE_START_COLOR = lightBlue;
                UI_THEME_MIDDLE_END_COLOR = lightBlue;
                UI_THEME_MIDDLE_SWITCH_POINT_PERCENT =100;

                UI_THEME_BOTTOM_START_COLOR = lightBlue;
                UI_THEME_BOTTOM_END_COLOR = darkBlue;
                UI_THEME_BOTTOM_SWITCH_POINT_PERCENT =52;
            }
        }

        class AppUI_Profile200 : UI_ProfileBase
        {
            public AppUI_Profile200()
            {
                UI_THEME_TITLE_COLOR = Color.WhiteSmoke;
                UI_THEME_TITLE_FONT_STYLE = FontStyle.Regular;

                Color lightBlue = Color.FromArgb(255, 0x71, 0xa0, 0xc8);
                Color darkBlue = Color.FromArgb(255, Color.LightSteelBlue);

                lightBlue = Color.FromArgb(255, 126, 168, 205);
                darkBlue = Color.FromArgb(255, 192, 207, 228);

                // All three bands use the same pair and the same switch point. Each one starts at
                // (192, 207, 228) and ends at (126, 168, 205), switching at 52.
                UI_THEME_TOP_START_COLOR = darkBlue;
                UI_THEME_TOP_END_COLOR = lightBlue;
                UI_THEME_TOP_SWITCH_POINT_PERCENT=52;

                UI_THEME_MIDDLE_START_COLOR = darkBlue;
                UI_THEME_MIDDLE_END_COLOR = lightBlue;
                UI_THEME_MIDDLE_SWITCH_POINT_PERCENT=52;

                UI_THEME_BOTTOM_START_COLOR = darkBlue;
                UI_THEME_BOTTOM_END_COLOR = lightBlue;
                UI_THEME_BOTTOM_SWITCH_POINT_PERCENT=52;

                // Of these hide-button and glow settings, only UI_THEME_GLASS_GLOW_ENB differs
                // from the UI_ProfileBase default; the rest restate base values.
                UI_THEME_HIDE_BUTTON_BACK_COLOR = Color.FromArgb(255, 39, 143, 201);
                UI_THEME_HIDE_BUTTON_FORE_COLOR = Color.Navy;
                UI_THEME_HIDE_BUTTON_OUTER_BORDER_COLOR = Color.FromArgb(255, 39, 143, 201);
                UI_THEME_HIDE_BUTTON_OUTER_BORDER_ENB = true;
                UI_THEME_HIDE_BUTTON_FONT_STYLE=FontStyle.Regular;
                UI_THEME_GLASS_GLOW_ENB=true;
                UI_THEME_HIDE_BUTTON_GLOW_COLOR=Color.White;
                UI_THEME_HIDE_BUTTON_CORNER_RADIUS=5;        
            }
        }

        class AppUI_Profile201 : AppUI_Profile200
        {
            public AppUI_Profile201()
            {
                UI_THEME_SIDE_BORDER_ENB = true;
            }
        }

        /// <summary>
        /// Same hide-button and glow settings as AppUI_Profile200. Each band runs from (223, 237,
        /// 255) to (176, 210, 255), switching at 52.
        /// </summary>
        class AppUI_Profile202 : UI_ProfileBase
        {
            public AppUI_Profile202()
            {
                UI_THEME_TITLE_COLOR = Color.FromArgb(255, 88, 88, 88);
                UI_THEME_TITLE_FONT_STYLE = FontStyle.Regular;

                Color darkBlue = Color.FromArgb(255, 176, 210, 255);
                Color lightBlue = Color.FromArgb(255, 223, 237, 255);

                UI_THEME_TOP_START_COLOR = lightBlue;
                UI_THEME_TOP_END_COLOR = darkBlue;
                UI_THEME_TOP_SWITCH_POINT_PERCENT=52;

                UI_THEME_MIDDLE_START_COLOR = lightBlue;
                UI_THEME_MIDDLE_END_COLOR = darkBlue;
                UI_THEME_MIDDLE_SWITCH_POINT_PERCENT=52;

                UI_THEME_BOTTOM_START_COLOR = lightBlue;
                UI_THEME_BOTTOM_END_COLOR = darkBlue;
                UI_THEME_BOTTOM_SWITCH_POINT_PERCENT=52;

                UI_THEME_HIDE_BUTTON_BACK_COLOR = Color.FromArgb(255, 39, 143, 201);
                UI_THEME_HIDE_BUTTON_FORE_COLOR = Color.Navy;
                UI_THEME_HIDE_BUTTON_OUTER_BORDER_COLOR = Color.FromArgb(255, 39, 143, 201);
                UI_THEME_HIDE_BUTTON_OUTER_BORDER_ENB = true;
                UI_THEME_HIDE_BUTTON_FONT_STYLE=FontStyle.Regular;
                UI_THEME_GLASS_GLOW_ENB=true;
                UI_THEME_HIDE_BUTTON_GLOW_COLOR=Color.White;
                UI_THEME_HIDE_BUTTON_CORNER_RADIUS=5;        
            }
        }

        class AppUI_Profile203 : AppUI_Profile202
        {
            public AppUI_Profile203()
            {
                UI_THEME_SIDE_BORDER_ENB = true;
            }
        }

        /// <summary>
        /// Built on AppUI_Profile200, so the end colors, middle band and switch points come from
        /// there. Only the top and bottom start colors change, to Navy, and the top and bottom
        /// glass flags are turned on. Glow color and glow enable restate values profile 200 already
        /// has.
        /// </summary>
        class AppUI_Profile204 : AppUI_Profile200 //dark-blue-glass
        {
            public AppUI_Profile204()
            {
                UI_THEME_TITLE_COLOR = Color.White;

                Color color;

                color = Color.Navy;
                UI_THEME_TOP_START_COLOR = color;
                UI_THEME_BOTTOM_START_COLOR = color;

                UI_THEME_TOP_GLASS_STYLE_ENB = true;
                UI_THEME_BOTTOM_GLASS_STYLE_ENB = true;

                color = Color.White;
                UI_THEME_GLASS_GLOW_COLOR = color;
                UI_THEME_GLASS_GLOW_ENB = true;
            }
        }

        /// <summary>
        /// Constructors run in order 200, 204, then this one. So this profile equals profile 204
        /// with Blue as the top and bottom start color.
        /// </summary>
        class AppUI_Profile205 : AppUI_Profile204
        {
            public AppUI_Profile205()
            {
                Color color;

                color = Color.Blue;
                UI_THEME_TOP_START_COLOR = color;
                UI_THEME_BOTTOM_START_COLOR = color;
            }
        }

        /// <summary>
        /// Same chain as profile 205, but with Purple as the top and bottom start color.
        /// </summary>
        class AppUI_Profile206 : AppUI_Profile204
        {
            public AppUI_Profile206()
            {
                Color color;

                color = Color.Purple;
                UI_THEME_TOP_START_COLOR = color;
                UI_THEME_BOTTOM_START_COLOR = color;
            }
        }

        class AppUI_Profile207 : UI_ProfileBase
        {
            public AppUI_Profile207()
            {
                UI_THEME_TITLE_COLOR = Color.FromArgb(255, 88, 88, 88);
                UI_THEME_TITLE_FONT_STYLE = FontStyle.Italic;

                Color startColor;
                Color endColor;

                startColor = Color.FromArgb(255, Color.LightSteelBlue);
                endColor = Color.FromArgb(255, Color.Cyan);

                // The local names are crossed on assignment. Each band starts at opaque Cyan and
                // ends at opaque LightSteelBlue, because FromArgb(255, color) keeps the named
                // color's RGB with alpha 255.
                UI_THEME_TOP_START_COLOR = endColor;
                UI_THEME_TOP_END_COLOR = startColor;
                UI_THEME_TOP_SWITCH_POINT_PERCENT=52;

                UI_THEME_MIDDLE_START_COLOR = endColor;
                UI_THEME_MIDDLE_END_COLOR = startColor;
                UI_THEME_MIDDLE_SWITCH_POINT_PERCENT=52;

                UI_THEME_BOTTOM_START_COLOR = endColor;
                UI_THEME_BOTTOM_END_COLOR = startColor;
                UI_THEME_BOTTOM_SWITCH_POINT_PERCENT=52;
            }
        }

        class AppUI_Profile300 : UI_ProfileBase
        {
            public AppUI_Profile300()
            {
                UI_THEME_TITLE_COLOR = Color.FromArgb(255, 255, 255, 255);
                UI_THEME_TITLE_FONT_STYLE = FontStyle.Regular;

                Color startColor;
                Color endColor;

                startColor = Color.FromArgb(255, 102, 153, 153);
                // Start and end are the same value, so all three bands are one flat color.
                endColor = Color.FromArgb(255, 102, 153, 153);

                UI_THEME_TOP_START_COLOR = endColor;
                UI_THEME_TOP_END_COLOR = startColor;
                UI_THEME_TOP_SWITCH_POINT_PERCENT = 52;

                UI_THEME_MIDDLE_START_COLOR = endColor;
                UI_THEME_MIDDLE_END_COLOR = startColor;
                UI_THEME_MIDDLE_SWITCH_POINT_PERCENT = 52;

                UI_THEME_BOTTOM_START_COLOR = endColor;
                UI_THEME_BOTTOM_END_COLOR = startColor;
                UI_THEME_BOTTOM_SWITCH_POINT_PERCENT = 52;
            }
        }


        class AppUI_Profile301 : AppUI_Profile300
        {
            public AppUI_Profile301()
            {
                UI_THEME_SIDE_BORDER_ENB = true;
            }
        }

        class AppUI_Profile400 : UI_ProfileBase
        {
            public AppUI_Profile400()
            {
                UI_THEME_TITLE_COLOR = Color.FromArgb(255, 88, 88, 88);
                UI_THEME_TITLE_FONT_STYLE = FontStyle.Italic;

                Color startColor;
                Color endColor;

                startColor = Color.FromArgb(255, Color.Turquoise);
                endColor = Color.FromArgb(255, Color.WhiteSmoke);

                // The top band runs from Turquoise to WhiteSmoke at switch point 100. The middle
                // and bottom bands reverse the pair, running from WhiteSmoke to Turquoise.
                UI_THEME_TOP_START_COLOR = startColor;
                UI_THEME_TOP_END_COLOR = endColor;
                UI_THEME_TOP_SWITCH_POINT_PERCENT = 100;

                UI_THEME_MIDDLE_START_COLOR = endColor;
                UI_THEME_MIDDLE_END_COLOR = startColor;
                UI_THEME_MIDDLE_SWITCH_POINT_PERCENT = 52;

                UI_THEME_BOTTOM_START_COLOR = endColor;
                UI_THEME_BOTTOM_END_COLOR = startColor;
                UI_THEME_BOTTOM_SWITCH_POINT_PERCENT = 100;
            }
        }

        class AppUI_Profile401 : AppUI_Profile400
        {
            public AppUI_Profile401()
            {
                UI_THEME_SIDE_BORDER_ENB = true;
            }
        }

        class AppUI_Profile500 : UI_ProfileBase
        {
            public AppUI_Profile500()
            {
                UI_THEME_TITLE_COLOR = Color.FromArgb(255, 88, 88, 88);
                UI_THEME_TITLE_FONT_STYLE = FontStyle.Italic;

                Color bright_green;
                Color light_green;

                bright_green = Color.FromArgb(255, 0, 150, 0);
                light_green = Color.FromArgb(255, Color.LightGreen);

                // Same layout as AppUI_Profile400 with greens. The top band runs from (0, 150, 0)
                // to LightGreen, and the middle and bottom bands run back to (0, 150, 0).
                UI_THEME_TOP_START_COLOR = bright_green;
                UI_THEME_TOP_END_COLOR = light_green;
                UI_THEME_TOP_SWITCH_POINT_PERCENT = 100;

                UI_THEME_MIDDLE_START_COLOR = light_green;
                UI_THEME_MIDDLE_END_COLOR = bright_green;
                UI_THEME_MIDDLE_SWITCH_POINT_PERCENT = 52;

                UI_THEME_BOTTOM_START_COLOR = light_green;
                UI_THEME_BOTTOM_END_COLOR = bright_green;
                UI_THEME_BOTTOM_SWITCH_POINT_PERCENT = 100;
            }
        }

        class AppUI_Profile501 : AppUI_Profile500
        {
            public AppUI_Profile501()
            {
                UI_THEME_SIDE_BORDER_ENB = true;
            }
        }

        class AppUI_Profile700 : UI_ProfileBase
        {
            public AppUI_Profile700()
            {
                Color brightBlue = Color.FromArgb(255, 69, 147, 252);

                // Assigns the same value the base class already holds. It leaves the side border
                // as the only difference from AppUI_Profile701.
                UI_THEME_SIDE_BORDER_ENB = false;

                UI_THEME_TITLE_FONT_STYLE = FontStyle.Regular;
                UI_THEME_TITLE_COLOR = Color.FromArgb(255, 255, 255); //white

                UI_THEME_TOP_GLASS_STYLE_ENB = false;
                // Only the top band has two distinct colors. The middle and bottom bands below are
                // flat brightBlue.
                UI_THEME_TOP_START_COLOR = Color.FromArgb(148, 193, 254);
                UI_THEME_TOP_END_COLOR = brightBlue;
                UI_THEME_TOP_SWITCH_POINT_PERCENT = 100;

                UI_THEME_MIDDLE_SWITCH_POINT_PERCENT = 52;

                UI_THEME_MIDDLE_END_COLOR = brightBlue;
                UI_THEME_MIDDLE_START_COLOR = brightBlue;

                UI_THEME_BOTTOM_SWITCH_POINT_PERCENT = 100;

                UI_THEME_BOTTOM_END_COLOR = brightBlue;
                UI_THEME_BOTTOM_START_COLOR = brightBlue;
            }
        }

        class AppUI_Profile701 : AppUI_Profile700
        {
            public AppUI_Profile701()
            {
                UI_THEME_SIDE_BORDER_ENB = true;
            }
        }

        class AppUI_Profile702 : UI_ProfileBase
        {
            public AppUI_Profile702()
            {
                // Differs from AppUI_Profile700 in its blue shades, and in that the bottom band
                // ends at a separate color, (96, 163, 253), rather than staying flat.
                Color brightBlue = Color.FromArgb(255, 44, 132, 252);

                UI_THEME_SIDE_BORDER_ENB = false;

                UI_THEME_TITLE_FONT_STYLE = FontStyle.Regular;
                UI_THEME_TITLE_COLOR = Color.FromArgb(255, 255, 255); //white

                UI_THEME_TOP_GLASS_STYLE_ENB = false;
                // The three-argument form is opaque, the same as in profile 700.
                UI_THEME_TOP_START_COLOR = Color.FromArgb(111, 171, 253);
                UI_THEME_TOP_END_COLOR = brightBlue;
                UI_THEME_TOP_SWITCH_POINT_PERCENT = 100;

                UI_THEME_MIDDLE_SWITCH_POINT_PERCENT = 52;

                UI_THEME_MIDDLE_END_COLOR = brightBlue;
                UI_THEME_MIDDLE_START_COLOR = brightBlue;

                UI_THEME_BOTTOM_SWITCH_POINT_PERCENT = 100;

                UI_THEME_BOTTOM_END_COLOR = Color.FromArgb(96, 163, 253);
                UI_THEME_BOTTOM_START_COLOR = brightBlue;
            }
        }

        class AppUI_Profile703 : AppUI_Profile702
        {
            public AppUI_Profile703()
            {
                UI_THEME_SIDE_BORDER_ENB = true;
            }
        }
    }
}
