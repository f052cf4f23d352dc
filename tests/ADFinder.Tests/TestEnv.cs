using System;
using System.Data;
using System.IO;
using System.Reflection;
using ADFinder.DBS;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ADFinder.Tests
{
    /// <summary>
    /// Shared set-up: a clean settings tree and local databases filled through the program's own
    /// sync path. The program keeps its settings in singletons, so tests run one at a time.
    /// </summary>
    internal static class TestEnv
    {
        public static string BaseDir
        {
            get { return AppDomain.CurrentDomain.BaseDirectory; }
        }

        /// <summary>Deletes the settings tree and makes the next AppReg.Instance start afresh.</summary>
        public static AppReg FreshAppReg(params string[] profileLines)
        {
            Registry.CurrentUser.DeleteSubKeyTree(@"Software\CorporateDirectory", false);
            // Named as AppReg names it: the base directory and the file name joined as they are.
            string profile = BaseDir + "CustomerDefaultProfile";
            if (profileLines.Length > 0)
                File.WriteAllLines(profile, profileLines);
            try
            {
                return ReloadAppReg();
            }
            finally
            {
                File.Delete(profile);
            }
        }

        /// <summary>A new AppReg over the settings tree as it stands, as the next start would make.</summary>
        public static AppReg ReloadAppReg()
        {
            // The employee card's templates and form are statics that a sync or a window changed.
            typeof(ADFinder.Features.EmployeeInfo).TypeInitializer.Invoke(null, null);
            SetStatic(typeof(AppReg), "refAppReg", null);
            SetStatic(typeof(LocalDbConfig), "m_inst", null);
            SetStatic(typeof(RemoteDbConfig), "m_inst", null);
            return AppReg.Instance;
        }

        public static void SetStatic(Type type, string field, object value)
        {
            type.GetField(field, BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, value);
        }

        public static object GetStatic(Type type, string field)
        {
            return type.GetField(field, BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
        }

        public static object GetField(object target, string field)
        {
            return target.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(target);
        }

        /// <summary>Rows as the directory gives them: one column an attribute.</summary>
        public static DataTable People(params string[][] rows)
        {
            DataTable table = new DataTable("TBL_Users");
            foreach (string col in new[] { "givenName", "sn", "telephoneNumber", "mobile", "mail", "department", "cn" })
                table.Columns.Add(col, typeof(string));
            foreach (string[] row in rows)
                table.Rows.Add(row);
            return table;
        }

        public static DataTable SamplePeople()
        {
            return People(
                new[] { "Anna Maria", "Lee", "+1 555 0101", "", "anna.lee@corp.example", "Sales", "alee" },
                new[] { "Bruno", "Lee", "", "", "bruno.lee@corp.example", "Finance", "blee" },
                new[] { "Carla", "Mendes", "", "+1 555 0199", "carla@corp.example", "Sales", "cmendes" },
                new[] { "David", "Stone", "+1 555 0142", "", "david@corp.example", "IT", "dstone" });
        }

        /// <summary>
        /// Fills a local database file as a sync does: LocalDbSync writes the rows in a
        /// transaction, then the completion info marks the file ready.
        /// </summary>
        public static void FillLocalDb(string file, DataTable rows)
        {
            LocalDbSync sync = new LocalDbSync();
            sync.szLocalDbsName = file;
            Assert.True(sync.Open(true, true, true));
            Assert.True(sync.TransBegin());
            Assert.True(sync.PutRows(rows));
            sync.TransCommit();
            sync.Close(true);
            Assert.True(new LocalDbServices(file).SetDbsSyncCompletionInfo(rows.Rows.Count));
        }

        /// <summary>The foreground database, filled with the sample people.</summary>
        public static void FillForeground(DataTable rows)
        {
            LocalDbHandling.SetForegroundDbs(0);
            FillLocalDb(LocalDbHandling.GetForegroundDbsName(), rows);
        }
    }
}
