/*
 * Tests the Personal details dialog against a live LDAP directory. StartDirectory fills the {0}
 * placeholder of Data/personal.ldif with a sign-in name and starts a DirectoryStandIn from a
 * temporary copy. WithDetails points the settings at that directory, opens the main window, clicks
 * the menu item and hands the open dialog to the test body, closing the window afterwards. After
 * the dialog writes, the tests read the entry back with ldapsearch to see what actually reached
 * the directory.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ADFinder.ADServices;
using Xunit;

namespace ADFinder.Tests
{
    public class PersonalDetailsTests
    {
        /// <summary>The directory stand-in with Data/personal.ldif, its person signed in as signInName.</summary>
        private static DirectoryStandIn StartDirectory(string signInName)
        {
            string ldif = Path.GetTempFileName();
            try
            {
                // string.Format treats the LDIF as a format string, so literal braces in it must
                // be doubled or Format throws.
                File.WriteAllText(ldif, string.Format(File.ReadAllText(Path.Combine(TestEnv.BaseDir, "Data", "personal.ldif")), signInName));
                return new DirectoryStandIn(ldif);
            }
            finally
            {
                // Deleting right after start is possible because Run waits for start.sh to exit,
                // so the file is needed only while that script runs.
                File.Delete(ldif);
            }
        }

        /// <summary>
        /// A main window over the stand-in and the dialog opened from its menu, handed to body;
        /// the window is closed afterwards.
        /// </summary>
        private static void WithDetails(DirectoryStandIn directory, Action<PersonalDetailsForm> body)
        {
            AppReg reg = TestEnv.FreshAppReg("\"AD_DOMAIN01\"=\"" + directory.Domain + "\"");
            reg.Sys_IsUserFirstSearchDone = true;
            frmMain form = MainWindowTests.OpenMainWindow();
            try
            {
                ContextMenuStrip menu = (ContextMenuStrip)TestEnv.GetField(form, "m_menu");
                // Single throws unless exactly one item has this text. The dialog evidently opens
                // without blocking, since the next line finds it among the open forms.
                menu.Items.Cast<ToolStripItem>().Single(i => i.Text == "Personal details").PerformClick();
                PersonalDetailsForm dlg = Application.OpenForms.OfType<PersonalDetailsForm>().Single();
                // Gives the dialog time to load its rows before the body reads the grid.
                MainWindowTests.PumpUntil(() => false, 200);
                body(dlg);
            }
            finally
            {
                MainWindowTests.Close(form);
            }
        }

        /// <summary>The dialog's row of an attribute.</summary>
        private static DataGridViewRow Row(PersonalDetailsForm dlg, string attribute)
        {
            DataGridView grid = (DataGridView)TestEnv.GetField(dlg, "gridDetails");
            // Cells[0] holds the attribute name; calling Equals on the attribute string means an
            // empty cell compares as false instead of throwing.
            return grid.Rows.Cast<DataGridViewRow>().Single(r => attribute.Equals(r.Cells[0].Value));
        }

        [Fact]
        public void OkWritesAChangedPhoneNumberToTheUsersOwnEntry()
        {
            // Using the current user's name makes the LDIF person the signed-in user.
            using (DirectoryStandIn directory = StartDirectory(Environment.UserName))
                WithDetails(directory, dlg =>
                {
                    Assert.Equal("Pat Example", AppReg.Instance.AD_UserName_CN);
                    DataGridViewRow phone = Row(dlg, "telephoneNumber");
                    Assert.Equal("+1 555 0100", phone.Cells[1].Value);

                    phone.Cells[1].Value = "+1 555 0199";
                    ((Button)TestEnv.GetField(dlg, "btnOK")).PerformClick();
                    // A successful write closes and disposes the dialog; the test waits up to 3 s
                    // for that.
                    Assert.True(MainWindowTests.PumpUntil(() => dlg.IsDisposed, 3000));

                    // -LLL prints plain LDIF without comments or the version line; the filter
                    // picks the user's entry by sAMAccountName.
                    string entry = directory.Ldap("ldapsearch", "-LLL -b dc=corp,dc=example (sAMAccountName=" + Environment.UserName + ") telephoneNumber");
                    Assert.Contains("telephoneNumber: +1 555 0199", entry);
                    Assert.DoesNotContain("+1 555 0100", entry);
                });
        }

        [Fact]
        public void AValueTheDirectoryRefusesIsReportedAndTheOtherFieldsAreWritten()
        {
            using (DirectoryStandIn directory = StartDirectory(Environment.UserName))
                WithDetails(directory, dlg =>
                {
                    // mail takes ASCII only; title comes after it.
                    Row(dlg, "mail").Cells[1].Value = "p\u00e4t@corp.example";
                    Row(dlg, "title").Cells[1].Value = "Engineer";
                    bool reported = false;
                    // PerformClick does not return while the error box runs its own message loop.
                    // This WinForms timer ticks inside that loop, finds the box by its type name,
                    // closes it and records that it appeared.
                    Timer closer = new Timer { Interval = 100 };
                    closer.Tick += delegate
                    {
                        Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
                        if (box != null)
                        {
                            closer.Stop();
                            reported = true;
                            box.Close();
                        }
                    };
                    closer.Start();
                    ((Button)TestEnv.GetField(dlg, "btnOK")).PerformClick();
                    // Disposed only after PerformClick has returned, which happens once the box is
                    // closed or if no box appeared.
                    closer.Dispose();

                    Assert.True(reported);
                    // On an error the dialog stays open instead of closing.
                    Assert.False(dlg.IsDisposed);
                    string entry = directory.Ldap("ldapsearch", "-LLL -b dc=corp,dc=example (sAMAccountName=" + Environment.UserName + ") mail title");
                    Assert.Contains("mail: pat@corp.example", entry);
                    Assert.Contains("title: Engineer", entry);
                    dlg.Close();
                });
        }

        [Fact]
        public void AUserNotInTheDirectoryFindsNoEntryAndWritesNothing()
        {
            using (DirectoryStandIn directory = StartDirectory("not-" + Environment.UserName))
            {
                // A snapshot of the whole tree, compared at the end to show that nothing was
                // written.
                string before = directory.Ldap("ldapsearch", "-LLL -b dc=corp,dc=example");
                WithDetails(directory, dlg =>
                {
                    // Nor is another person whose name holds the sign-in name taken for the user.
                    Assert.Equal(0, ((DataGridView)TestEnv.GetField(dlg, "gridDetails")).Rows.Count);
                    // With no rows the OK button is disabled, so the dialog has nothing to write.
                    Assert.False(((Button)TestEnv.GetField(dlg, "btnOK")).Enabled);
                    Assert.Equal("", AppReg.Instance.AD_UserName_CN);
                    dlg.Close();
                });
                Assert.Equal(before, directory.Ldap("ldapsearch", "-LLL -b dc=corp,dc=example"));
            }
        }
    }
}
