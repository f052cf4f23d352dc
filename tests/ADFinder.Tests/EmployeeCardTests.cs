/*
 * Tests the hover card and the URL templates of EmployeeInfo. The first test writes a red JPEG
 * where the card looks for alee's photo and opens the main window. It then types a search and
 * moves the real mouse cursor over grid cells, pumping messages until the PhotoForm held in
 * EmployeeInfo's static m_photoForm shows the expected name, phones and photo; afterwards it
 * deletes the files it created. The second test calls ComposeEmployeeUrl directly with a template
 * and a row dictionary.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;
using ADFinder.CustomControls;
using ADFinder.Features;
using Xunit;

namespace ADFinder.Tests
{
    public class EmployeeCardTests
    {
        private static bool ShowsRedPhoto(PhotoForm card)
        {
            Bitmap image = (Bitmap)card.m_pictureBoxUserPhoto.Image;
            Assert.NotNull(image);
            // Only the centre pixel is sampled. The thresholds leave room for JPEG compression
            // shifting the pure red, while still telling it apart from the placeholder image.
            Color seen = image.GetPixel(image.Width / 2, image.Height / 2);
            return seen.R > 200 && seen.G < 60 && seen.B < 60;
        }

        [Fact]
        public void PointingAtAPersonShowsTheCardWithPhotoNameAndPhones()
        {
            AppReg reg = TestEnv.FreshAppReg();
            reg.Sys_IsUserFirstSearchDone = true;
            TestEnv.FillForeground(TestEnv.SamplePeople());
            // Clearing the static card makes the wait below match only a card created during this
            // test.
            TestEnv.SetStatic(typeof(EmployeeInfo), "m_photoForm", null);
            // Named as the code names them: the base directory joined as it is with the default
            // template "UserPhotos\<CoreID>.jpg", and with "No_Photo_Available.jpg".
            string photo = (TestEnv.BaseDir + @"UserPhotos\alee.jpg").Replace('\\', Path.DirectorySeparatorChar);
            string noPhoto = TestEnv.BaseDir + "No_Photo_Available.jpg";
            // The placeholder is copied only when it is missing at the concatenated path. The flag
            // lets the finally block delete only that copy. When BaseDir ends with a separator,
            // both paths are the same file and nothing is copied.
            bool copyNoPhoto = !File.Exists(noPhoto);
            if (copyNoPhoto)
                File.Copy(Path.Combine(TestEnv.BaseDir, "No_Photo_Available.jpg"), noPhoto);
            Directory.CreateDirectory(Path.GetDirectoryName(photo));
            using (Bitmap red = new Bitmap(60, 80))
            {
                using (Graphics g = Graphics.FromImage(red))
                    g.Clear(Color.Red);
                red.Save(photo, ImageFormat.Jpeg);
            }

            frmMain form = MainWindowTests.OpenMainWindow();
            try
            {
                ((TextBox_DebouncedTyping)TestEnv.GetField(form, "txtSearch")).Text = "lee";
                // The search box debounces typing, so the grid is polled for up to 3 s until both
                // Lee rows appear.
                Assert.True(MainWindowTests.PumpUntil(() => form.GridRowCount == 2, 3000));
                MyGridTable grid = (MyGridTable)TestEnv.GetField(form, "gridResult");

                // Anna Maria Lee: the photo named by her Core ID, a column the grid does not show.
                Cursor.Position = grid.PointToScreen(grid.GetCellDisplayRectangle(0, 0, false).Location + new Size(5, 5));
                PhotoForm card = null;
                // The lambda assigns card as it polls, so the later assertions use the instance
                // that became visible.
                Assert.True(MainWindowTests.PumpUntil(() => (card = (PhotoForm)TestEnv.GetStatic(typeof(EmployeeInfo), "m_photoForm")) != null && card.Visible, 3000));
                Assert.Equal("Anna Maria Lee", ((Label)TestEnv.GetField(card, "labelName")).Text);
                Assert.Equal("+15550101", ((Label)TestEnv.GetField(card, "lblLinePhoneNumber")).Text);
                Assert.Equal("", ((Label)TestEnv.GetField(card, "lblMobilePhoneNumber")).Text);
                Assert.True(ShowsRedPhoto(card));

                // Bruno Lee has no photo: the placeholder takes its place.
                Cursor.Position = grid.PointToScreen(grid.GetCellDisplayRectangle(0, 1, false).Location + new Size(5, 5));
                // The same card instance is reused for the second row, so the test waits for its
                // name label to change and then for it to show again.
                Assert.True(MainWindowTests.PumpUntil(() => ((Label)TestEnv.GetField(card, "labelName")).Text == "Bruno Lee", 3000));
                Assert.True(MainWindowTests.PumpUntil(() => card.Visible, 3000));
                Assert.False(ShowsRedPhoto(card));

                // Off the grid the card goes away.
                Cursor.Position = form.PointToScreen(new Point(form.ClientSize.Width / 2, 5));
                Assert.True(MainWindowTests.PumpUntil(() => !card.Visible, 3000));
            }
            finally
            {
                MainWindowTests.Close(form);
                File.Delete(photo);
                if (copyNoPhoto)
                    File.Delete(noPhoto);
            }
        }

        [Fact]
        public void ComposeEmployeeUrlFillsTheRowValuesIntoTheTemplate()
        {
            // ComposeEmployeeUrl reads its template from the settings, so writing EmployeeSiteUrl
            // on this fresh instance chooses the template.
            AppReg reg = TestEnv.FreshAppReg();
            // No main window: a syntax error is only logged, never shown.
            TestEnv.SetStatic(typeof(frmMain), "m_instance", null);
            Dictionary<string, string> row = new Dictionary<string, string>
            {
                { "FirstName", "Anna Maria" }, { "LastName", "Lee" }, { "CoreID", "CO35823" }
            };

            // Worked example with CoreID "CO35823": Range:2,-1 gives "35823" (index 2 to the end),
            // Range:0,2 gives "CO", Replace: ,+ turns "Anna Maria" into "Anna+Maria", and the
            // unknown column Missing gives an empty piece.
            reg.EmployeeSiteUrl = "http://people.example/$*<CoreID>*$/$*<CoreID[Range:2,-1]>*$/$*<CoreID[Range:0,2]>*$"
                + "?n=$*<FirstName[Replace: ,+]>*$&x=$*<Missing>*$";
            Assert.Equal("http://people.example/CO35823/35823/CO?n=Anna+Maria&x=",
                EmployeeInfo.ComposeEmployeeUrl(EmployeeInfo.EmpUrl.EmpSiteUrl, row));

            // A range past the value's end drops that piece; the rest is still composed.
            reg.EmployeeSiteUrl = "http://people.example/$*<CoreID[Range:5,9]>*$/$*<LastName>*$";
            // "CO35823" has 7 characters, so Range:5,9 runs past its end and gives an empty piece,
            // which leaves the two slashes side by side.
            Assert.Equal("http://people.example//Lee", EmployeeInfo.ComposeEmployeeUrl(EmployeeInfo.EmpUrl.EmpSiteUrl, row));
        }
    }
}
