/*
    Function:           This class will control the retrieval of system level params like cpu/memory/net etc useful for the app.
 */


namespace ADFinder.Utils
{
    using System;
    using System.Diagnostics;

    using Microsoft.Win32;

    /// <summary>
    /// Reads processor and memory figures from Windows performance counters and lists .NET
    /// Framework setup entries from the registry. The counters are static fields, shared by every
    /// instance.
    /// </summary>
    class SystemHelper
    {
        /// <summary>
        /// Each construction creates new counters and overwrites the static ones, so the newest
        /// instance decides what every instance reads.
        /// </summary>
        public SystemHelper()
        {
            cpuCounter = new PerformanceCounter();
            cpuCounter.CategoryName = "Processor";
            cpuCounter.CounterName = "% Processor Time";
            cpuCounter.InstanceName = "_Total";
            ramCounterMemAvailMB = new PerformanceCounter("Memory", "Available MBytes");
            ramCounterMemCommitLimit = new PerformanceCounter("Memory", "Commit Limit");
            ramCounterMemCommittedBytes = new PerformanceCounter("Memory", "Committed Bytes");
        }
        protected static PerformanceCounter cpuCounter;
        protected static PerformanceCounter ramCounterMemAvailMB;
        protected static PerformanceCounter ramCounterMemCommitLimit;
        protected static PerformanceCounter ramCounterMemCommittedBytes;

        public string getCurrentCpuUsage()
        {
            // "% Processor Time" is a rate counter that needs two samples, so the first NextValue
            // on a new counter returns 0, giving "0%".
            return cpuCounter.NextValue() + "%";
        }

        public float getMemoryAvailableRAM()
        {
            return ramCounterMemAvailMB.NextValue();
        }
        public float getMemoryCommitLimit()
        {
            // Commit Limit is in bytes, and dividing by 1024*1024 gives megabytes: 17179869184
            // becomes 16384.
            return (ramCounterMemCommitLimit.NextValue() / (1024*1024));
        }
        public float getMemoryCommitedBytes()
        {
            return (ramCounterMemCommittedBytes.NextValue() / (1024 * 1024));
        }

        public string[] getDotNetFrameworkVersionsInstalled()
        {
            // Returns null when the NDP key is missing or has no subkeys, and on any error, since
            // all exceptions are swallowed. Each entry reads the subkey's SP value, defaulting to
            // 0, so subkey v2.0 with SP 2 yields "[v2.0][SP2]".
            string[] result = null;
            try
            {
                using (RegistryKey ndpKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\NET Framework Setup\NDP"))
                {
                    string[] subkeyNames;
                    subkeyNames = ndpKey.GetSubKeyNames();
                    if (subkeyNames.Length > 0)
                    {
                        result = new string[subkeyNames.Length];
                        int i = 0;
                        foreach (string versionKeyName in subkeyNames)
                        {
                            int sp;
                            using (RegistryKey versionKey = ndpKey.OpenSubKey(versionKeyName))
                                sp = Convert.ToInt32(versionKey.GetValue("SP", 0));
                            result[i++] = "[" + versionKeyName + "][SP" + sp + "]";
                        }
                    }
                }

            }
            catch
            { }
            return result;
        }
    }
}
