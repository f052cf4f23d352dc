/*
 * Lets the process shrink its memory use on demand: FlushMemory collects garbage, runs pending
 * finalizers, then on NT-based Windows asks the system to trim the working set.
 */
using System;
using System.Runtime.InteropServices;

namespace ADFinder
{
    public class MemControl
    {
        [DllImport("kernel32.dll")]
        public static extern bool GetProcessWorkingSetSize(IntPtr proc, out int min, out int max);

        [DllImport("kernel32.dll")]
        public static extern bool SetProcessWorkingSetSize(IntPtr proc, int min, int max);

        public static void FlushMemory()
        {
            GC.Collect();
            GC.WaitForPendingFinalizers();
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                System.Diagnostics.Process prs = System.Diagnostics.Process.GetCurrentProcess();

                // Passing -1 for both sizes tells Windows to remove as many pages as it can from
                // the working set.
                SetProcessWorkingSetSize(prs.Handle, -1, -1);
            }
        }
    }
}
