/*
 * Runs the program's sync over spreadsheet sources. RunSync, which the other test classes also
 * use, is the one way these tests start a sync. It resets SyncManager's static refSyncManager,
 * subscribes to SyncManagerMsg, requests a sync, and pumps the UI message loop until the awaited
 * message arrives after a 0% progress message. The tests then check the messages, which database
 * copy is in front and what LocalDbsSearcher finds.
 */
using System.Collections.Generic;
using System.Data;
using System.IO;
using ADFinder.DBS;
using Microsoft.Win32;
using Xunit;
using MsgType = ADFinder.DBS.SyncManager.SyncMgrMsgEventArgs.MsgType;

namespace ADFinder.Tests
{
    public class ExcelSyncTests
    {
        private static string DataFile(string name)
        {
            return Path.Combine(TestEnv.BaseDir, "Data", name);
        }

        /// <summary>
        /// Starts the program's SyncManager, asks it for a sync and waits until the thread reports
        /// the local databases ready (or the given state) after that sync; returns the messages it
        /// sent.
        /// </summary>
        internal static List<MsgType> RunSync(MsgType waitFor = MsgType.LocalDbsIsSyncedAndReady)
        {
            // The static field is cleared before and after, so CreateInstance builds a new manager
            // for this sync instead of reusing one left by an earlier test.
            TestEnv.SetStatic(typeof(SyncManager), "refSyncManager", null);
            List<MsgType> seen = new List<MsgType>();
            bool started = false, done = false;
            SyncManager sync = SyncManager.CreateInstance();
            // Messages come from the sync thread, so the list and both flags are changed only
            // under the lock on seen, and the polling lambda reads done under the same lock.
            sync.SyncManagerMsg += delegate (object sender, SyncManager.SyncMgrMsgEventArgs args)
            {
                lock (seen)
                {
                    seen.Add(args.m_eMsgType);
                    // Example: a waitFor message that arrives before SyncInProgress at 0% is
                    // recorded but does not end the wait, so a state from before this sync cannot
                    // end it.
                    if (args.m_eMsgType == MsgType.SyncInProgress && args.m_progressPercent == 0)
                        started = true;
                    else if (started && args.m_eMsgType == waitFor)
                        done = true;
                }
            };
            try
            {
                sync.RequestSyncProcess();
                // Waits at most 20 s while UI messages keep being pumped. On a timeout the
                // assertion fails, but the finally block still disposes the manager and clears the
                // static field.
                Assert.True(MainWindowTests.PumpUntil(() => { lock (seen) return done; }, 20000));
            }
            finally
            {
                sync.Dispose();
                TestEnv.SetStatic(typeof(SyncManager), "refSyncManager", null);
            }
            lock (seen)
                return new List<MsgType>(seen);
        }

        [Theory]
        [InlineData("0")]
        [InlineData("1")]
        public void PeopleFromACsvAndAnXlsxFileAreFoundUnderTheirMappedColumns(string useOledb)
        {
            // AD_DOMAIN01 is set to an empty value, and each file has its own column list matching
            // sheet headers such as Tel or Staff No to directory attribute names. The theory runs
            // the whole sync once with EXCEL_USE_OLEDB 0 and once with 1.
            TestEnv.FreshAppReg(
                "\"AD_DOMAIN01\"=\"\"",
                "\"EXCEL_USE_OLEDB\"=\"" + useOledb + "\"",
                "\"EXCEL_FILE01\"=\"" + DataFile("people.csv") + "\"",
                "\"EXCEL_FILE01_COLUMNS_NAMES\"=\"[Name,givenName,70,1][Surname,sn,70,1][Tel,telephoneNumber,40,1][E-mail,mail,80,0][Dept,department,50,0]\"",
                "\"EXCEL_FILE02\"=\"" + DataFile("people.xlsx") + "\"",
                "\"EXCEL_FILE02_COLUMNS_NAMES\"=\"[Given,givenName,70,1][Family,sn,70,1][Mobile Phone,mobile,40,1][Office,physicalDeliveryOfficeName,140,0][Staff No,employeeID,20,0]\"");
            TestEnv.FillForeground(TestEnv.SamplePeople());
            const string engineKey = @"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Office\12.0\Access Connectivity Engine\Engines\Excel";
            // Returns null when the key or value is absent, so the later equality also covers the
            // case where no value existed before the sync.
            object typeGuessRows = Registry.GetValue(engineKey, "TypeGuessRows", null);

            List<MsgType> seen = RunSync();

            // The OLE DB path puts back the engine setting it changed, and leaves none that was not there.
            Assert.Equal(typeGuessRows, Registry.GetValue(engineKey, "TypeGuessRows", null));
            // Exactly two AdDomainFound messages: one for each configured file.
            Assert.Equal(2, seen.FindAll(m => m == MsgType.AdDomainFound).Count);
            LocalDbsSearcher searcher = new LocalDbsSearcher();
            // The sync replaced the sample people.
            Assert.Empty(searcher.FindUser("lee"));
            // Okafor's row holds values from the sheet columns mapped to telephoneNumber and
            // department, found under the Phone and Department columns.
            DataView grace = searcher.FindUser("okafor");
            Assert.Single(grace);
            Assert.Equal("Grace", grace[0]["FirstName"]);
            Assert.Equal("+1 555 0166", grace[0]["Phone"]);
            Assert.Equal("Legal", grace[0]["Department"]);
            // A quoted field keeps its comma.
            Assert.Equal("Henri, Jr.", searcher.FindUser("dubois")[0]["FirstName"]);
            // Erik comes from the xlsx file; his Mobile Phone, Office and Staff No cells reach the
            // Mobile, Office and EmployeeID columns.
            DataView erik = searcher.FindUser("erik");
            Assert.Single(erik);
            Assert.Equal("Sandvik", erik[0]["LastName"]);
            Assert.Equal("+47 555 0123", erik[0]["Mobile"]);
            Assert.Equal("Oslo", erik[0]["Office"]);
            Assert.Equal("1042", erik[0]["EmployeeID"]);
            searcher.Close();
        }

        [Fact]
        public void AMissingFileIsReportedAndTheForegroundCopyStays()
        {
            TestEnv.FreshAppReg(
                "\"AD_DOMAIN01\"=\"\"",
                "\"EXCEL_FILE01\"=\"" + DataFile("nobody.xlsx") + "\"");
            TestEnv.FillForeground(TestEnv.SamplePeople());

            // This still waits for the ready message, so the sync is expected to finish after
            // reporting the missing file.
            List<MsgType> seen = RunSync();

            // A missing file is reported with the same AdDomainNotFound message that an
            // unreachable directory gives.
            Assert.Contains(MsgType.AdDomainNotFound, seen);
            Assert.DoesNotContain(MsgType.AdDomainFound, seen);
            // Index 0 means the background copy was not swapped in, which is why the two sample
            // Lee rows are still found.
            Assert.Equal(0, LocalDbHandling.ForegroundDbsIndex);
            Assert.Equal(2, new LocalDbsSearcher().FindUser("lee").Count);
        }
    }
}
