/*
 * Tests the settings dialog's column grid. A test opens the dialog through the main window's
 * non-public OpenSettings method, finds grid rows by their shown column name, and edits the
 * Displayable and Searchable cells. It then closes the dialog with OK or Cancel. After OK, both
 * the stored column config and a local search must reflect the edits; after Cancel, the stored
 * text must be unchanged. Each test starts from a fresh AppReg and closes the main window in
 * finally.
 */
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ADFinder.DBS;
using ADFinder.SETTING_V1;
using Xunit;

namespace ADFinder.Tests
{
    public class SettingsTests
    {
        private static SettingMainPageForm OpenSettings(frmMain form)
        {
            // OpenSettings is not public, so it is invoked by reflection. The dialog is then taken
            // from the open forms, and Single fails the test if none or more than one is open.
            typeof(frmMain).GetMethod("OpenSettings", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, null);
            SettingMainPageForm dlg = Application.OpenForms.OfType<SettingMainPageForm>().Single();
            // The condition is never true, so this waits out the full 200 ms before the grid is
            // used.
            MainWindowTests.PumpUntil(() => false, 200);
            return dlg;
        }

        private static DataGridViewRow Row(SettingMainPageForm dlg, string uiColName)
        {
            DataGridView grid = (DataGridView)TestEnv.GetField(dlg, "myGridTable1");
            // Rows match on the first cell, which holds the shown name such as "First Name", not
            // the stored name such as "FirstName". Calling Equals on the string keeps a null cell
            // value from throwing.
            return grid.Rows.Cast<DataGridViewRow>().Single(r => uiColName.Equals(r.Cells[0].Value));
        }

        [Fact]
        public void OkKeepsTheColumnChoicesAndTheSearchFollowsThem()
        {
            AppReg reg = TestEnv.FreshAppReg();
            reg.Sys_IsUserFirstSearchDone = true;
            TestEnv.FillForeground(TestEnv.SamplePeople());
            frmMain form = MainWindowTests.OpenMainWindow();
            try
            {
                // This is the baseline: with the default columns, "carla@" matches no row, so the
                // later hit must come from the Email change.
                Assert.Empty(new LocalDbsSearcher().FindUser("carla@"));
                SettingMainPageForm dlg = OpenSettings(form);
                Row(dlg, "Title").Cells["Displayable"].Value = false;
                Row(dlg, "Email").Cells["Searchable"].Value = true;

                // OK is processed by a direct call rather than a click, and the wait lets the
                // dialog close.
                dlg.ProcessButtonOK();
                MainWindowTests.PumpUntil(() => false, 200);

                // The config is parsed afresh from the AppReg string, so the checks test what was
                // saved rather than the grid.
                LocalDbConfig.TblColumnsConfig stored = new LocalDbConfig.TblColumnsConfig(AppReg.Instance.LocalDbsTableColumnsInfo);
                Assert.False(stored.ColItem("Title").bShow);
                Assert.True(stored.ColItem("Email").bSearchable);
                // A new searcher made after OK finds Carla by her email, showing that search
                // follows the saved Searchable flag.
                Assert.Equal("Carla", new LocalDbsSearcher().FindUser("carla@")[0]["FirstName"]);
            }
            finally
            {
                MainWindowTests.Close(form);
            }
        }

        [Fact]
        public void CancelKeepsNothingAndAHiddenColumnCannotBeSearched()
        {
            AppReg reg = TestEnv.FreshAppReg();
            reg.Sys_IsUserFirstSearchDone = true;
            string before = reg.LocalDbsTableColumnsInfo;
            frmMain form = MainWindowTests.OpenMainWindow();
            try
            {
                SettingMainPageForm dlg = OpenSettings(form);
                DataGridViewRow firstName = Row(dlg, "First Name");
                Assert.True((bool)firstName.Cells["Searchable"].Value);

                firstName.Cells["Displayable"].Value = false;
                // Unticking Displayable clears Searchable in the grid at once, so a hidden column
                // cannot stay searchable.
                Assert.False((bool)firstName.Cells["Searchable"].Value);

                ((Button)TestEnv.GetField(dlg, "butCancel")).PerformClick();
                MainWindowTests.PumpUntil(() => false, 200);

                // After Cancel, the stored column string equals the one read before the dialog
                // opened.
                Assert.Equal(before, AppReg.Instance.LocalDbsTableColumnsInfo);
                // The live config still has FirstName searchable, so the grid edit never reached
                // it.
                Assert.True(LocalDbConfig.Inst.tblColumnsConfig.ColItem("FirstName").bSearchable);
            }
            finally
            {
                MainWindowTests.Close(form);
            }
        }
    }
}
