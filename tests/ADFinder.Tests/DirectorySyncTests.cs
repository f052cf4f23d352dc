using System.Collections.Generic;
using System.Data;
using System.IO;
using ADFinder.DBS;
using Xunit;
using MsgType = ADFinder.DBS.SyncManager.SyncMgrMsgEventArgs.MsgType;

namespace ADFinder.Tests
{
    public class DirectorySyncTests
    {
        [Fact]
        public void SyncFillsTheBackgroundCopyAndSwapsItIn()
        {
            using (DirectoryStandIn directory = new DirectoryStandIn(Path.Combine(TestEnv.BaseDir, "Data", "directory.ldif")))
            {
                TestEnv.FreshAppReg("\"AD_DOMAIN01\"=\"" + directory.Domain + "\"",
                    "\"REG_EXP_VARS_SOURCE\"=\"1\"",
                    "\"RULE01\"=\"if((<manager>.Equals(Madonna))){<department>=Music}\"");
                TestEnv.FillForeground(TestEnv.SamplePeople());

                // RunSync returns every message, and returns only once LocalDbsIsSyncedAndReady
                // has arrived after this sync's 0% progress message.
                List<MsgType> seen = ExcelSyncTests.RunSync();

                Assert.Contains(MsgType.AdDomainFound, seen);
                // Index 1 means the background copy filled by the sync is now in front. In the
                // failure test below it stays 0.
                Assert.Equal(1, LocalDbHandling.ForegroundDbsIndex);
                LocalDbsSearcher searcher = new LocalDbsSearcher();
                // "bruno" is only in the sample people written by FillForeground, so finding
                // nobody shows that the rows in front came from the directory.
                Assert.Empty(searcher.FindUser("bruno"));
                DataView sarah = searcher.FindUser("connor");
                Assert.Single(sarah);
                Assert.Equal("+1 555 0101", sarah[0]["Phone"]);
                Assert.Equal("Sarah Connor", sarah[0]["CoreID"]);
                // Rules see the manager by name, a one-word name as it is.
                Assert.Equal("Music", sarah[0]["Department"]);
                // The middle name is taken from the first name; the contact is a row too.
                Assert.Equal("Lee", searcher.FindUser("marie")[0]["LastName"]);
                Assert.Single(searcher.FindUser("olivia"));
                // The disabled account is left out.
                Assert.Empty(searcher.FindUser("baker"));
                // The settings record sets the photo and site templates.
                Assert.Equal("http://127.0.0.1/photos/$*<CoreID>*$.jpg", AppReg.Instance.EmployeePhotoUrl);
                Assert.Equal("http://127.0.0.1/people/$*<CoreID>*$", AppReg.Instance.EmployeeSiteUrl);
                // Closed explicitly because the searcher is not in a using block.
                searcher.Close();
            }
        }

        [Fact]
        public void AnUnreachableDomainIsReportedAndTheForegroundCopyStays()
        {
            TestEnv.FreshAppReg("\"AD_DOMAIN01\"=\"127.0.0.1:1/dc=corp,dc=example\"");
            TestEnv.FillForeground(TestEnv.SamplePeople());

            // The expected state here is AdDomainNotFound rather than the ready message, so the
            // wait ends on the failure report.
            ExcelSyncTests.RunSync(MsgType.AdDomainNotFound);

            Assert.Equal(0, LocalDbHandling.ForegroundDbsIndex);
            // Both sample Lee rows are still found, so the old copy is still the one searched.
            Assert.Equal(2, new LocalDbsSearcher().FindUser("lee").Count);
        }

        [Fact]
        public void CustomerRulesRewriteAndRejectSyncedRows()
        {
            // No sync runs in this test. The rules set here already show in what the searcher
            // finds after FillForeground: the Finance row (bruno) is gone, Sales becomes "Sales
            // and Marketing", and IT is left as it is.
            TestEnv.FreshAppReg(
                "\"RULE01\"=\"if((<Department>.Equals(Sales))){<Department>=Sales and Marketing}\"",
                "\"RULE02\"=\"if((<Department>.Equals(Finance))){REJECT_RECORD}\"");
            TestEnv.FillForeground(TestEnv.SamplePeople());

            LocalDbsSearcher searcher = new LocalDbsSearcher();
            Assert.Empty(searcher.FindUser("bruno"));
            Assert.Equal("Sales and Marketing", searcher.FindUser("carla")[0]["Department"]);
            Assert.Equal("IT", searcher.FindUser("david")[0]["Department"]);
            searcher.Close();
        }
    }
}
