/*
 * Tests start-up behaviour of AppReg and AppLogger. The AppReg tests build settings from a deleted
 * CorporateDirectory key, sometimes with a customer profile line, and use TestEnv.ReloadAppReg to
 * stand for the next program start. The logger tests close AppLogger and rerun its static
 * constructor by reflection, which restarts it against a changed file system. Afterwards they
 * restart it again so later tests log normally. LogFile builds the log path that the logger tests
 * read and block.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.Win32;
using Xunit;

namespace ADFinder.Tests
{
    public class StartTests
    {
        [Fact]
        public void CleanRegistryGetsDefaultsAndTheCustomerProfileOverridesOne()
        {
            // The profile sets HIDE_FORM_FADING_TIMEOUT to 7000, while other values keep their
            // defaults, such as 200 for TextTypingStartSearchTimeout.
            AppReg reg = TestEnv.FreshAppReg("\"HIDE_FORM_FADING_TIMEOUT\"=\"7000\"");

            Assert.True(reg.IsFirstInstallation);
            Assert.Equal(7000, reg.HideFormFadingTimeout);
            Assert.Equal(200, reg.TextTypingStartSearchTimeout);
            // The override is also written to the registry. That is why, after the profile file is
            // deleted and AppReg reloads, the value is still 7000 and IsFirstInstallation is
            // false.
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\CorporateDirectory"))
                Assert.Equal("7000", key.GetValue("HIDE_FORM_FADING_TIMEOUT").ToString());

            AppReg next = TestEnv.ReloadAppReg();
            Assert.False(next.IsFirstInstallation);
            Assert.Equal(7000, next.HideFormFadingTimeout);
        }

        /// <summary>A log file as AppLogger names it: the base directory and the names joined as they are.</summary>
        private static string LogFile(int number)
        {
            // For example, number 1 gives the base directory followed by LogFiles\, the user name,
            // and \CdLogFile1.txt.
            return TestEnv.BaseDir + "LogFiles\\" + Environment.UserName + "\\CdLogFile" + number + ".txt";
        }

        [Fact]
        public void TheLoggerStartsWhenItsFileCannotBeCreated()
        {
            // Close releases the current log file so it can be moved aside.
            AppLogger.Close();
            if (File.Exists(LogFile(1)))
                File.Move(LogFile(1), LogFile(1) + ".kept");
            // A directory with the log file's exact name makes creating that file fail.
            Directory.CreateDirectory(LogFile(1));
            try
            {
                // Rerunning the type initializer restarts the logger against the blocked path; the
                // test passes if neither this nor the log call throws.
                typeof(AppLogger).TypeInitializer.Invoke(null, null);
                AppLogger.LogMsgErr0("written nowhere");
            }
            finally
            {
                AppLogger.Close();
                Directory.Delete(LogFile(1));
                if (File.Exists(LogFile(1) + ".kept"))
                    File.Move(LogFile(1) + ".kept", LogFile(1));
                // Once the directory is removed and the old file is back, the logger is restarted
                // for later tests.
                typeof(AppLogger).TypeInitializer.Invoke(null, null);
            }
        }

        [Fact]
        public void LinesLoggedFromSeveralThreadsAtOnceStayWhole()
        {
            // A unique tag picks out this run's lines from log files that may already hold others.
            string tag = "threads-" + Guid.NewGuid().ToString("N");
            Exception failure = null;
            // The expected total is 8 threads × 1000 lines = 8000 lines, each ending in " end". A
            // torn or merged line would change the count or lose that ending.
            Thread[] threads = Enumerable.Range(0, 8).Select(t => new Thread(() =>
            {
                try
                {
                    for (int i = 0; i < 1000; i++)
                        AppLogger.LogMsgInfo0(tag + " " + t + " " + i + " end");
                }
                catch (Exception ex)
                {
                    // Only the last exception is kept, but any one is enough to fail the test.
                    failure = ex;
                }
            })).ToArray();
            foreach (Thread thread in threads)
                thread.Start();
            foreach (Thread thread in threads)
                thread.Join();
            // The logger is closed before its files are read.
            AppLogger.Close();
            // Numbers 1 to 4 are checked and missing files are skipped, so lines spread over
            // several numbered files are all counted.
            string[] lines = Enumerable.Range(1, 4).Where(n => File.Exists(LogFile(n)))
                .SelectMany(n => File.ReadAllLines(LogFile(n))).Where(l => l.Contains(tag)).ToArray();
            typeof(AppLogger).TypeInitializer.Invoke(null, null);

            Assert.Null(failure);
            Assert.Equal(8000, lines.Length);
            Assert.All(lines, l => Assert.EndsWith(" end", l));
        }

        [Fact]
        public void ChangedProductVersionResetsTheSettings()
        {
            AppReg reg = TestEnv.FreshAppReg();
            reg.HideFormFadingTimeout = 9000;
            // This stores a product version that differs from the running one.
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\CorporateDirectory\System\Internal", true))
                key.SetValue("REG_PRODUCT_VERSION", "0.9-older");

            AppReg next = TestEnv.ReloadAppReg();

            Assert.True(next.IsFirstInstallation);
            // The changed version makes AppReg start as a first installation, and 9000 falls back
            // to the default of 15000.
            Assert.Equal(15000, next.HideFormFadingTimeout);
        }
    }
}
