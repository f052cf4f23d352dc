using System;
using System.IO;

namespace ADFinder.DBS
{
    /// <summary>
    /// The two local database files in the program's folder: one is searched (foreground) while
    /// the sync fills the other (background), then they swap. Background = 1 - foreground; the
    /// index is shared by the UI and the sync threads.
    /// </summary>
    internal static class LocalDbHandling
    {
        private static readonly string[] m_dbsNames =
        {
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ADFinder0.mdb"),
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ADFinder1.mdb")
        };
        private static readonly object m_lock = new object();
        private static int m_foregroundIndex = 0;

        public static string GetConnectString(string szLocalDbsName)
        {
            return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + szLocalDbsName;
        }

        public static int ForegroundDbsIndex
        {
            get { lock (m_lock) return m_foregroundIndex; }
        }

        public static int BackgroundIndex
        {
            get { lock (m_lock) return 1 - m_foregroundIndex; }
        }

        /// <summary>Any index other than 1 selects file 0.</summary>
        public static void SetForegroundDbs(int index)
        {
            lock (m_lock) m_foregroundIndex = (index == 1) ? 1 : 0;
        }

        /// <summary>Makes index the background and returns its file name.</summary>
        public static string SetBackgroundDbs(int index)
        {
            lock (m_lock)
            {
                m_foregroundIndex = (index == 1) ? 0 : 1;
                return m_dbsNames[1 - m_foregroundIndex];
            }
        }

        public static string GetForegroundDbsName()
        {
            lock (m_lock) return m_dbsNames[m_foregroundIndex];
        }

        public static string GetBackgroundDbsName()
        {
            lock (m_lock) return m_dbsNames[1 - m_foregroundIndex];
        }
    }
}
