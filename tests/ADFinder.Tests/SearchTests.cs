/*
 * Checks LocalDbsSearcher over the sample people written by TestEnv.FillForeground, with the
 * RAM-cached table on and off and with the phone-only option. It also checks the bookkeeping
 * record of LocalDbServices and the CSV export of RemoteExcel. NewSearcher sets both options on
 * fresh settings before filling the database, and only then creates the searcher.
 */
using System.Data;
using System.IO;
using ADFinder.DBS;
using Xunit;

namespace ADFinder.Tests
{
    public class SearchTests
    {
        private static LocalDbsSearcher NewSearcher(int ramCached, int phoneOnly)
        {
            AppReg reg = TestEnv.FreshAppReg();
            reg.DbsUseRamCachedDataTable = ramCached;
            reg.SiSearchResultIncludePhone = phoneOnly;
            TestEnv.FillForeground(TestEnv.SamplePeople());
            return new LocalDbsSearcher();
        }

        [Theory]
        [InlineData(1)]
        [InlineData(0)]
        public void FindUserMatchesEveryWordInTheSearchableColumns(int ramCached)
        {
            LocalDbsSearcher searcher = NewSearcher(ramCached, 0);

            // Both sample Lee rows are found.
            Assert.Equal(2, searcher.FindUser("lee").Count);
            // A new string that does not extend the last one is searched afresh.
            Assert.Equal("David", searcher.FindUser("stone")[0]["FirstName"]);
            // Every word must match: "lee" and "bru" together leave only Bruno Lee.
            DataView both = searcher.FindUser("lee bru");
            Assert.Single(both);
            Assert.Equal("Bruno", both[0]["FirstName"]);
            // Phone is searched with contains, names with starts-with.
            Assert.Equal("David", searcher.FindUser("0142")[0]["FirstName"]);
            // "ee" occurs inside "Lee" but not at the start, so a starts-with match on names finds
            // nobody.
            Assert.Empty(searcher.FindUser("ee"));
            Assert.Empty(searcher.FindUser("zzz"));
            // The middle name of "Anna Maria" is its own searchable column.
            Assert.Equal("Lee", searcher.FindUser("maria")[0]["LastName"]);
            searcher.Close();
        }

        [Fact]
        public void PhoneOnlyOptionDropsPeopleWithoutAnyPhone()
        {
            LocalDbsSearcher searcher = NewSearcher(1, 1);

            // With phone-only on, Bruno Lee, who has no phone, is dropped and Anna Maria is left.
            DataView found = searcher.FindUser("lee");

            Assert.Single(found);
            Assert.Equal("Anna Maria", found[0]["FirstName"]);
            searcher.Close();
        }

        [Fact]
        public void NoSearchableColumnFindsNothingInsteadOfFailing()
        {
            AppReg reg = TestEnv.FreshAppReg();
            // Clears bSearchable on every configured column; phone-only is turned on as well
            // before the search.
            foreach (LocalDbConfig.TblColumnsConfig.TblColInfoItem item in LocalDbConfig.Inst.tblColumnsConfig.GetList())
                item.bSearchable = false;
            reg.SiSearchResultIncludePhone = 1;
            TestEnv.FillForeground(TestEnv.SamplePeople());

            Assert.Empty(new LocalDbsSearcher().FindUser("lee"));
        }

        [Fact]
        public void SyncBookkeepingIsStoredInTheDatabaseFile()
        {
            TestEnv.FreshAppReg();
            string file = Path.Combine(TestEnv.BaseDir, "bookkeeping.mdb");
            // An empty file; LocalDbServices opened on it reports 0 records.
            File.WriteAllBytes(file, new byte[0]);

            LocalDbServices services = new LocalDbServices(file);
            Assert.Equal(0, services.LocalDbsInfo.dbsTotalNumOfRecords);

            Assert.True(services.SetDbsSyncCompletionInfo(42));
            // A second instance opened on the same file reads 42 back, so the value was stored in
            // the file and not only in the first object.
            LocalDbServices.dbsSyncInfoData info = new LocalDbServices(file).LocalDbsInfo;
            Assert.Equal(42, info.dbsTotalNumOfRecords);
            Assert.NotEqual(string.Empty, info.dbsLastUpdateTimeDate);
        }

        [Fact]
        public void ExportWritesTheUiHeaderAndTheFoundRows()
        {
            LocalDbsSearcher searcher = NewSearcher(1, 0);
            // Refills the database after the searcher was created. The FindUser call below
            // searches these two rows, whose department fields hold a comma and a line break.
            TestEnv.FillForeground(TestEnv.People(
                new[] { "Bruno", "Lee", "", "", "bruno.lee@corp.example", "Finance, Audit", "blee" },
                new[] { "Ann", "Lee", "", "", "ann@corp.example", "IT\nSupport", "alee" }));
            searcher.FindUser("lee");
            string file = Path.Combine(TestEnv.BaseDir, "export.csv");

            // RemoteExcel is built with null here; only its export method is used, on the
            // searcher's last result table.
            new RemoteExcel(null).ExportTableToFile_CVS(searcher.LastSearchTable, file);

            string[] lines = File.ReadAllLines(file);
            // The quoted line break of "IT\nSupport" is the one line more.
            Assert.Equal(4, lines.Length);
            Assert.Contains("First Name", lines[0]);
            Assert.Contains("Last Name", lines[0]);
            // A field with a comma is quoted, and the empty field between the mail and the
            // department shows as two commas.
            Assert.Contains("bruno.lee@corp.example,,\"Finance, Audit\",", File.ReadAllText(file));
            Assert.Contains("ann@corp.example,,\"IT\nSupport\",", File.ReadAllText(file));
            searcher.Close();
        }
    }
}
