using System;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using ADFinder.AppForm;

namespace ADFinder.SrlzTimerDataProvider
{
    /// <summary>
    /// What the trial timer keeps: the time of the first start.
    /// </summary>
    [Serializable]
    public class TrialTimerData
    {
        public DateTime FirstStart;
    }

    /// <summary>
    /// The evaluation period: the first start is serialized to a file in the user's application
    /// data folder and kept across versions; the period ends TrialDays after it.
    /// </summary>
    public class TrialTimer
    {
        public const int TrialDays = 30;

        public static string DefaultFilePath
        {
            get
            {
                return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                    "CorporateDirectory"), "TrialTimer.dat");
            }
        }

        private readonly string m_filePath;

        public TrialTimer(string filePath)
        {
            m_filePath = filePath;
        }

        /// <summary>The stored first start; written now when there is none.</summary>
        public DateTime FirstStart()
        {
            BinaryFormatter formatter = new BinaryFormatter();
            if (File.Exists(m_filePath))
            {
                using (FileStream fs = File.OpenRead(m_filePath))
                    return ((TrialTimerData)formatter.Deserialize(fs)).FirstStart;
            }
            TrialTimerData data = new TrialTimerData();
            data.FirstStart = DateTime.Now;
            Directory.CreateDirectory(Path.GetDirectoryName(m_filePath));
            using (FileStream fs = File.Create(m_filePath))
                formatter.Serialize(fs, data);
            return data.FirstStart;
        }

        /// <summary>
        /// Past the period, sets AppUnhandledException.TrialExpeired and throws, so that the
        /// unhandled-exception handler shows the expiration form and ends the process.
        /// </summary>
        public void CheckTrialPeriod()
        {
            if (DateTime.Now > FirstStart().AddDays(TrialDays))
            {
                AppUnhandledException.TrialExpeired = true;
                throw new ApplicationException("The evaluation period has ended.");
            }
        }
    }
}
