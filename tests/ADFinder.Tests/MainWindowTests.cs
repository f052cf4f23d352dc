using System;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using ADFinder.CustomControls;
using ADFinder.DBS;
using Xunit;

namespace ADFinder.Tests
{
    public class MainWindowTests
    {
        /// <summary>Runs the window's message loop until the condition holds or the time is up.</summary>
        internal static bool PumpUntil(Func<bool> condition, int milliseconds)
        {
            Stopwatch watch = Stopwatch.StartNew();
            while (!condition() && watch.ElapsedMilliseconds < milliseconds)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
            return condition();
        }

        internal static frmMain OpenMainWindow()
        {
            TestEnv.SetStatic(typeof(SyncManager), "refSyncManager", null);
            frmMain form = new frmMain();
            form.Show();
            PumpUntil(() => false, 300);
            return form;
        }

        internal static void Close(frmMain form)
        {
            form.Shutdown(false, false);
            PumpUntil(() => false, 200);
            form.Dispose();
        }

        [Fact]
        public void OpensWithTheThemeColoursAndSearchesWhatIsTyped()
        {
            AppReg reg = TestEnv.FreshAppReg();
            reg.Sys_IsUserFirstSearchDone = true;
            TestEnv.FillForeground(TestEnv.SamplePeople());
            AppForm.AppUI.UI_ProfileBase profile = AppForm.AppUI.Instance.GetProfile(reg.UI_THEME_PROFILE_NUM);

            frmMain form = OpenMainWindow();
            try
            {
                Assert.True(form.Visible);
                using (Bitmap screen = new Bitmap(1, 1))
                using (Graphics g = Graphics.FromImage(screen))
                {
                    Point top = form.PointToScreen(new Point(form.ClientSize.Width / 2, 1));
                    g.CopyFromScreen(top, Point.Empty, new Size(1, 1));
                    // The band starts at the profile's top colour (within the gradient's first step).
                    Color start = profile.UI_THEME_TOP_START_COLOR, seen = screen.GetPixel(0, 0);
                    Assert.InRange(Math.Abs(start.R - seen.R) + Math.Abs(start.G - seen.G) + Math.Abs(start.B - seen.B), 0, 15);
                }

                TextBox_DebouncedTyping box = (TextBox_DebouncedTyping)TestEnv.GetField(form, "txtSearch");
                box.Text = "lee";
                Assert.True(PumpUntil(() => form.GridRowCount == 2, 3000));
            }
            finally
            {
                Close(form);
            }
        }
    }
}
