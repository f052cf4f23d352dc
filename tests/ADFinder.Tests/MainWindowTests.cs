/*
 * Opens the real frmMain and checks what it shows; the other UI test classes use the helpers here.
 * PumpUntil polls a condition while running Application.DoEvents, OpenMainWindow clears
 * SyncManager's static instance before building and showing the form, and Close shuts the form
 * down and disposes it. The tests read private controls through TestEnv.GetField and check a
 * screen pixel, the grid row count and the bottom-line sync text.
 */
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
            // Sleeps 20 ms between pumps. The condition is checked once more after the time is up,
            // so one that turns true at the last moment still counts. PumpUntil(() => false, 300)
            // simply pumps for about 300 ms.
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
            // Gives the form about 300 ms to load and paint before the caller reads controls or
            // the screen.
            PumpUntil(() => false, 300);
            return form;
        }

        internal static void Close(frmMain form)
        {
            form.Shutdown(false, false);
            // Pumps once more after Shutdown, so that messages it queued are handled before
            // Dispose.
            PumpUntil(() => false, 200);
            form.Dispose();
        }

        [Fact]
        public void OpensWithTheThemeColoursAndSearchesWhatIsTyped()
        {
            AppReg reg = TestEnv.FreshAppReg();
            reg.Sys_IsUserFirstSearchDone = true;
            TestEnv.FillForeground(TestEnv.SamplePeople());
            // The profile is read before the window opens, using the theme number from the same
            // settings the window will use.
            AppForm.AppUI.UI_ProfileBase profile = AppForm.AppUI.Instance.GetProfile(reg.UI_THEME_PROFILE_NUM);

            frmMain form = OpenMainWindow();
            try
            {
                Assert.True(form.Visible);
                using (Bitmap screen = new Bitmap(1, 1))
                using (Graphics g = Graphics.FromImage(screen))
                {
                    Point top = form.PointToScreen(new Point(form.ClientSize.Width / 2, 1));
                    // Copies the single screen pixel at the middle of the client area's top row,
                    // so the window must be on top and not covered.
                    g.CopyFromScreen(top, Point.Empty, new Size(1, 1));
                    // The band starts at the profile's top colour (within the gradient's first step).
                    Color start = profile.UI_THEME_TOP_START_COLOR, seen = screen.GetPixel(0, 0);
                    // Sums the channel differences. Example: expected (10,20,30) and seen
                    // (14,22,30) give 6, which is inside 0 to 15.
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

        [Fact]
        public void AFailedSyncLeavesDomainNotFoundOnTheBottomLine()
        {
            TestEnv.FreshAppReg("\"AD_DOMAIN01\"=\"127.0.0.1:1/dc=corp,dc=example\"");
            TestEnv.FillForeground(TestEnv.SamplePeople());

            frmMain form = OpenMainWindow();
            try
            {
                bool stopped = false;
                // Subscribes to the instance CreateInstance returns; a SyncInProgress message with
                // a negative percent is taken as the end of the failed sync.
                SyncManager.CreateInstance().SyncManagerMsg += delegate (object sender, SyncManager.SyncMgrMsgEventArgs args)
                {
                    if (args.m_eMsgType == SyncManager.SyncMgrMsgEventArgs.MsgType.SyncInProgress && args.m_progressPercent < 0)
                        stopped = true;
                };
                ContextMenuStrip menu = (ContextMenuStrip)TestEnv.GetField(form, "m_menu");
                // Depends on the menu's order: the first item must be the sync command.
                menu.Items[0].PerformClick();   // "Sync now"
                Assert.True(PumpUntil(() => stopped, 20000));
                // The window's own handler was called first and has queued its update.
                PumpUntil(() => false, 200);
                Assert.Equal("Domain not found", form.SyncStateText);
            }
            finally
            {
                Close(form);
            }
        }
    }
}
