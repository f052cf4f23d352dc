using System;
using System.IO;
using System.Threading;
using System.Windows.Forms;  //SystemInformation.VirtualScreen
using ADFinder.Utils;          //SystemHelper

namespace ADFinder
{
    /// *******************************************
    /// Class AppLogger
    /// ******************************************
    class AppLogger
    {
        /// <summary>
        /// Each Windows user gets a separate folder, LogFiles\&lt;UserName&gt;, under the
        /// application base directory.
        /// </summary>
        static string logFilePath = System.AppDomain.CurrentDomain.BaseDirectory + "LogFiles\\" + System.Environment.UserName;
        static StreamWriter m_logWriter = null;

        static int m_numOflinesBeforeFlush = 4;

        /// <summary>
        /// This is 5 * 1024 * 1024. Sizes are compared as counted characters, not bytes on disk.
        /// </summary>
        private const int LOG_FILE_FULL_SIZE = 5242880;
        static long m_LogFileSize      = 0;

        /// <summary>
        /// This always refers to one entry of LoggerFilePool. m_logWriter and m_LogFileSize mirror
        /// that entry's fields.
        /// </summary>
        static PoolElement m_CurrentLogFile = null;
        /// <summary>
        /// Higher values let more message levels through. Levels of 1000 and above also change
        /// which Info and Data levels pass.
        /// </summary>
        static int m_LogTraceLevel = 1; // 0 Err only level
        static int m_PoolIdx = 0;

        /// <summary>
        /// Log file pool of files
        ///  safe guard for abnormal log file termination
        /// </summary>
        static PoolElement[] LoggerFilePool = new PoolElement[]
        { 
            new PoolElement(logFilePath+@"\CdLogFile1.txt", null, 0),
            new PoolElement(logFilePath+@"\CdLogFile2.txt", null, 0),
            new PoolElement(logFilePath+@"\CdLogFile3.txt", null, 0),
            new PoolElement(logFilePath+@"\CdLogFile4.txt", null, 0)
        };

        /// <summary>
        /// Sets the logger trace level
        /// </summary>
        public static int LoggerTraceLevel
        {
            get
            {
                return m_LogTraceLevel;
            }
            set
            {
                m_LogTraceLevel = value;
            }
        }
        
        /// <summary>
        /// Class constructor, creates the logger files and selects the current one
        /// </summary>
        static AppLogger()
        {
            //set default log trace level, use Set method for real sets
            LoggerTraceLevel = 5;
            // The writers must be opened before the pool is scanned, because selection copies the
            // entry's existing writer into m_logWriter.
            CreateLoggerFiles();
            SelectFileFromPool(true);
        }

        /// <summary>
        /// Selects a 1st log file from pool  that is less than LOG_FILE_FULL_SIZE
        /// That is done in the class constructor
        /// </summary>
        /// <param name="bFirsTime"> true - selects 1st entry in pool, false selcet the next file in pool</param>
        static void SelectFileFromPool(bool bFirsTime)
        {
            m_CurrentLogFile = null;

            if (bFirsTime)
            {
                m_PoolIdx = 0;
                foreach (PoolElement poolEntry in LoggerFilePool)
                {
                    FileInfo fi = new FileInfo(poolEntry.logFileNamePath);
                    // The length is in bytes, plus 2 for the leading CRLF. For example, an empty
                    // file, or one that could not be created, counts as 2.
                    poolEntry.m_logFileSize = (fi.Exists ? fi.Length : 0) + 2;
                    // Selection accepts files below the limit minus 50, while rollover happens at
                    // the limit plus 50. A file that triggered rollover therefore is not picked
                    // again on the next start.
                    if (poolEntry.m_logFileSize < (LOG_FILE_FULL_SIZE - 50))
                    {
                        // set current item in pool by params
                        m_CurrentLogFile = poolEntry;
                        m_logWriter      = m_CurrentLogFile.m_logWriter;
                        m_LogFileSize = m_CurrentLogFile.m_logFileSize;

                        // The loop stops with m_PoolIdx holding the index of the chosen entry.
                        break;
                    } //if filesize < max

                    m_PoolIdx++;
                }  //foreach
                // When every file is near full, the first file is reused and truncated.
                if (m_CurrentLogFile == null)
                {
                    //we are overflowing, first entry is the final forced it to be 0
                    SetCurrentLogFile(0);
                }

            }
            else
            {
                // The index wraps around the pool. With 4 files, index 3 rolls over to 0.
                SetCurrentLogFile((m_PoolIdx + 1) % LoggerFilePool.Length);
            }
        }  //SelectFileFromPool

        /// <summary>
        /// For a given pool index
        /// set general settings for current log file
        /// inits default values for the file elememnt and call log start program details
        /// </summary>
        /// <param name="poolIdx">Pool array inex</param>
        static void SetCurrentLogFile(int poolIdx)
        {
            // The previous index is kept so it can be restored if the switch fails.
            int previousPoolIdx = m_PoolIdx;
            try
            {
                m_PoolIdx = poolIdx;
                m_CurrentLogFile = LoggerFilePool[poolIdx];
                // The writer is closed first because it holds the file open, and File.Open with
                // Truncate needs access to the file. Truncate also requires the file to already
                // exist.
                m_CurrentLogFile.m_logWriter.Close();
                FileStream fs = File.Open(m_CurrentLogFile.logFileNamePath, FileMode.Truncate);
                fs.Close();

                // A new writer is opened at the now empty file.
                m_CurrentLogFile.m_logWriter = File.AppendText(m_CurrentLogFile.logFileNamePath);
            }
            catch
            {
                // On failure the index goes back to the old value, but the current entry is still
                // the one requested.
                m_PoolIdx = previousPoolIdx;
                m_CurrentLogFile = LoggerFilePool[poolIdx];

            }
            finally
            {
                // The finally block runs on success and on failure. It resets the size count and
                // writes a new profile header either way.
                m_CurrentLogFile.m_logFileSize = 2; //chars are 2 bytes, unicode
                m_logWriter = m_CurrentLogFile.m_logWriter;
                m_LogFileSize = m_CurrentLogFile.m_logFileSize;

                //for new file, log the header of the file profile
                LogStartProgramProfile();
            }
            
        }  //SetCurrentLogfile

        /// <summary>
        /// Public methods for calls with messages of various trace levels
        ///  E = Error , I=Information, D=Debug
        /// Output is according to the set trace level
        /// </summary>
        /// <param name="logMessage">Text to be written to log</param>
        public static void LogMsgErr0(string logMessage)
        {
            if (LoggerTraceLevel >= 0)
            {
                LogMsg(" E0: ", logMessage);
            }
        }
        public static void LogMsgErr1(string logMessage) 
        {
            if (LoggerTraceLevel >= 1)
            {
                LogMsg(" E1: ", logMessage);
            }
        }
        public static void LogMsgErr2(string logMessage) 
        {
            if (LoggerTraceLevel >= 2)
            {
                LogMsg(" E2: ", logMessage);
            }
        }
        public static void LogMsgErr3(string logMessage) 
        {
            if (LoggerTraceLevel >= 3)
            {
                LogMsg(" E3: ", logMessage);
            }
        }
        public static void LogMsgErr4(string logMessage) 
        {
            if (LoggerTraceLevel >= 4)
            {
                LogMsg(" E4: ", logMessage);
            }
        }
        public static void LogMsgErr5(string logMessage) 
        {
            if (LoggerTraceLevel >= 5)
            {
                LogMsg(" E5: ", logMessage);
            }
        }

        public static void LogMsgInfo0(string logMessage)
        {
            if (LoggerTraceLevel >= 0)
            {
                LogMsg(" I0: ", logMessage);
            }
        }
        public static void LogMsgInfo1(string logMessage) 
        {
            if (LoggerTraceLevel >= 1)
            {
                LogMsg(" I1: ", logMessage);
            }
        }
        public static void LogMsgInfo2(string logMessage) 
        {
            // Levels 1000 and above suppress Info2 to Info4 and Data2 to Data4. Levels 0, 1 and 5
            // still pass.
            if (LoggerTraceLevel >= 2 && LoggerTraceLevel < 1000)
            {
                LogMsg(" I2: ", logMessage);
            }
        }
        public static void LogMsgInfo3(string logMessage) 
        {
            if (LoggerTraceLevel >= 3 && LoggerTraceLevel < 1000)
            {
                LogMsg(" I3: ", logMessage);
            }
        }
        public static void LogMsgInfo4(string logMessage) 
        {
            if (LoggerTraceLevel >= 4 && LoggerTraceLevel < 1000)
            {
                LogMsg(" I4: ", logMessage);
            }
        }
        public static void LogMsgInfo5(string logMessage) 
        {
            if (LoggerTraceLevel >= 5)
            {
                LogMsg(" I5: ", logMessage);
            }
        }
        public static void LogMsgData0(string logMessage)
        {
            if (LoggerTraceLevel >= 0)
            {
                LogMsg(logMessage);
            }
        }
        public static void LogMsgData1(string logMessage)
        {
            if (LoggerTraceLevel >= 1)
            {
                LogMsg(logMessage);
            }
        }
        public static void LogMsgData2(string logMessage)
        {
            if (LoggerTraceLevel >= 2 && LoggerTraceLevel <1000)
            {
                LogMsg(logMessage);
            }
        }
        public static void LogMsgData3(string logMessage)
        {
            if (LoggerTraceLevel >= 3 && LoggerTraceLevel < 1000)
            {
                LogMsg(logMessage);
            }
        }
        public static void LogMsgData4(string logMessage)
        {
            if (LoggerTraceLevel >= 4 && LoggerTraceLevel < 1000)
            {
                LogMsg(logMessage);
            }
        }
        public static void LogMsgData5(string logMessage)
        {
            if (LoggerTraceLevel >= 5)
            {
                LogMsg(logMessage);
            }
        }

        /// <summary>
        /// General profile message for the program 
        /// Regardless of message level
        /// </summary>
        /// <param name="logMessage"></param>
        public static void LogMsgInfo1000(string logMessage) 
        {
            // Only levels of 1000 or more produce this message.
            if (LoggerTraceLevel >= 1000)
            {
                LogMsg(" I1000: ", logMessage);
            }
        }

        /// <summary>
        /// Main log cannel message queue
        /// </summary>
        /// <param name="szMsgType"></param>
        /// <param name="logMessage"></param>
        static void LogMsg(string szMsgType, string logMessage)
        {
            // Nothing is written until a writer is selected, and nothing is written after Close.
            if (m_logWriter != null)
            {
                string ManThreadId = " TID:" + Thread.CurrentThread.ManagedThreadId.ToString(); //TID to log
                // The timestamp uses the format year.month.day hour:minute:second:millisecond. It
                // is followed by the managed thread id and the type tag.
                string lm = DateTime.Now.ToString("yyyy.MM.dd HH:mm:ss:fff") +
                    ManThreadId + //TID
                    szMsgType + //Inf 5, Err 0
                    logMessage;
                LogMsg(lm);
            }
        }
        static void LogMsg(string lm)
        {
            // One thread at a time writes, counts and rolls over to the next file.
            lock (LoggerFilePool)
            {
                if (m_logWriter != null)
                {
                    m_logWriter.WriteLine(lm);
                    // The writer is flushed after every line, so a crash loses at most the line being
                    // written.
                    m_logWriter.Flush();
                    // The count adds 2 for the CRLF that WriteLine appends. For example, a 98
                    // character line adds 100.
                    m_LogFileSize += lm.Length + 2;
                    if (m_LogFileSize >= LOG_FILE_FULL_SIZE + 50)
                    {
                        // The final count is stored on the outgoing entry before switching to the next
                        // file.
                        m_CurrentLogFile.m_logFileSize = m_LogFileSize;
                        SelectFileFromPool(false);
                    }
                }
            }
        }

        static bool CreateLoggerFiles()
        {
            try
            {
                System.IO.Directory.CreateDirectory(logFilePath);
                foreach (PoolElement poolEntry in LoggerFilePool)
                {
                    poolEntry.m_logWriter = File.AppendText(poolEntry.logFileNamePath);
	                FileInfo fi = new FileInfo(poolEntry.logFileNamePath);
	                poolEntry.m_logFileSize = fi.Length + 2; //header is 2 chars of CRLF
                }

            }
            catch (Exception ex)
            {
                // m_logWriter is still null while the files are being created, so this message is
                // not written anywhere.
                LogMsgErr0("AppLogger.cs: Failed to Create/Append Log File, Ex=" + ex.Message.ToString());
            }

            // This returns true whether or not creation succeeded.
            return true;
        }  //CreateLogFile


        /// <summary>
        /// Closes all files in the logfiles pool
        /// </summary>
        public static void Close()
        {
            // Taken as LogMsg takes it, so no line is written to a writer being closed.
            lock (LoggerFilePool)
            {
                //try to close all log files in pool
                foreach (PoolElement poolEntry in LoggerFilePool)
                {
                    try
                    {
                        if (poolEntry.m_logWriter != null)
                        {
                            poolEntry.m_logWriter.Close();
                            poolEntry.m_logWriter.Dispose();
                            poolEntry.m_logWriter = null;
                        }
                    }
                    catch { }
                }

                // m_logWriter is the same object as the current entry's writer, which the loop above
                // has already closed. This block only clears the static field.
                if (m_logWriter != null)
                {
                    m_logWriter.Close();
                    m_logWriter.Dispose();
                    m_logWriter = null;
                }
            }
        }  //close
        
        /// <summary>
        /// Sets the number of lines to write before a flush should be issued
        /// </summary>
        /// <param name="numOflineBeforeFlush"></param>
        public void SetFlushThreshold(int numOflineBeforeFlush)
        {
            m_numOflinesBeforeFlush = numOflineBeforeFlush;
        }

        /// <summary>
        /// Print a first message in new log file,
        /// information on the execution environment
        /// </summary>
        public static void LogStartProgramProfile()
        {
            string logHearderDetails;

            try
            {
                if (m_logWriter == null)
                {
                    return;
                }

                logHearderDetails = string.Empty;
                // A blank line separates this profile from any earlier content in an appended
                // file.
                m_logWriter.WriteLine();
                LogMsg(" I0: ",  "Corporate Directory Program : [V" + Application.ProductVersion + "] : " + logHearderDetails);
                OperatingSystem osInfo  = Environment.OSVersion;

                SystemHelper sinfo  = new SystemHelper();

                // Any version string without "Microsoft Windows NT 5" is labelled Win 7.
                bool isWinXp = osInfo.VersionString.Contains("Microsoft Windows NT 5");
                string strWinVerType = isWinXp ? "Win XP: " : "Win 7: ";
                LogMsg(" I0: ", strWinVerType + osInfo.VersionString);
                LogMsg(" I0: ", "MachineName: " + Environment.MachineName);
                LogMsg(" I0: ", "User Name  : " + Environment.UserName);
                LogMsg(" I0: ", "User Domain: "     + Environment.UserDomainName);
                LogMsg(" I0: ", "Process Memory Usaege                [KB]: "  + (Environment.WorkingSet / 1024));
                LogMsg(" I0: ", @"System Available Physical RAM        [MB]: " + sinfo.getMemoryAvailableRAM());
                LogMsg(" I0: ", @"System Commit Limit (Swap&Physical)  [MB]: " + sinfo.getMemoryCommitLimit());
                LogMsg(" I0: ", @"System Actual consumed RAM           [MB]: " + sinfo.getMemoryCommitedBytes());

                string[] dotNetVersions = sinfo.getDotNetFrameworkVersionsInstalled();
                foreach (string dotNetVersion in dotNetVersions)
                {
                    LogMsg(" I0: ", @"Installed .NET Framework: "+ dotNetVersion);
                }

                LogMsg(" I0: ", "Screen Size: " + SystemInformation.VirtualScreen.Width +" x " + SystemInformation.VirtualScreen.Height);
                // The "#" line marks the end of the profile block.
                LogMsg(" I0: ", "#"); // this indicates end of program profile info
            }
            catch (Exception ex)
            {
                LogMsg(" E0: ", "Exception in LogStartProgramProfile: " + ex.Message);
            }
        }  //LogStartProgramProfile

        /// <summary>
        /// Reads from the input filename all chars
        /// Prints/appends a header note with decoration as a header of the file content
        /// </summary>
        /// <param name="szFileName"></param>
        /// <param name="szHeaderNote"></param>
        public static void InsertFile(string szFileName, string szHeaderNote, int traceLevel)
        {
            // A larger traceLevel means more detail. The file is copied only when the current
            // level is at least that high.
            if (traceLevel > LoggerTraceLevel)
            {
                return;
            }

            StreamReader fileStream = null; //const
            try
            {
                string readLine;
                int readLines = 0;

                // A missing file is skipped silently, with no header written.
                if (File.Exists(szFileName))
                {
                    fileStream = File.OpenText(szFileName);

                    // make a header to write
                    if (szHeaderNote != null)
                    {
                        // The dashed line is four times the length of the note. For example, a 10
                        // character note gets 40 dashes.
                        string dottedLine = string.Empty.PadRight(szHeaderNote.Length*4, '-');
                        LogMsg(dottedLine);
                        // The note itself passes through LogMsgInfo0, so it is timestamped. The
                        // copied lines are written raw.
                        LogMsgInfo0(szHeaderNote);
                        LogMsg(dottedLine);
                    }
                    while(!fileStream.EndOfStream)
                    {
                        readLine = fileStream.ReadLine();
                        readLines++;
                        LogMsg(readLine);
                    }
                    // The block is closed with "\n\r", which counts as 2 characters plus the 2 for
                    // the line end.
                    LogMsg("\n\r");
                } // if file exists
            }
            catch (Exception)
            {
                //do no exception here ...
            }
            finally 
            { 
                // The reader is closed whether copying succeeded or threw.
                if (fileStream != null)
                {
                    fileStream.Close();
                }
            }

        } //InsertFile

        /// <summary>
        /// Cloass internal descriptor for a log file pool member
        /// </summary>
        private class PoolElement
        {
            public string logFileNamePath;
            public StreamWriter m_logWriter;                //log output file
            public long   m_logFileSize;

            /// <summary>
            /// The size argument is ignored here. m_logFileSize is filled from the file length in
            /// CreateLoggerFiles.
            /// </summary>
            public PoolElement(string filePathName, StreamWriter logWriter, long logFileSize)
            {
                logFileNamePath         = filePathName;
                m_logWriter = logWriter;
            }
        }  //class PoolElement



    } //AppLogger

}
