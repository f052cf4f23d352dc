/*
 * Turns any exception that reaches the UI thread or the application domain into a logged shutdown
 * of the process. The constructor hooks both handlers, and both pass the exception to
 * UnhandledExceptionHandler. That handler first checks the static trial flag, then marks that
 * handling is under way, raises the trace level and logs the message and stack. It then calls
 * RestartApplication, which runs the registered callback and starts the executable again if the
 * application is marked stable. In every case it finally kills the current process.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Diagnostics;
using System.Threading;

namespace ADFinder.AppForm
{
    public class AppUnhandledException
    {
        /// <summary>
        /// Chooses whether RestartApplication starts a new instance. It starts false, so there is
        /// no restart until a caller sets it true, and a nested exception sets it back to false.
        /// </summary>
        private bool m_ApplicationStable;
		/// <summary>
		/// Set on the first entry to the handler and only cleared through the public setter, so any
		/// later exception is treated as a nested one.
		/// </summary>
		private bool m_UnHandledExceptionInProcess; // protecting double call/entry
		/// <summary>
		/// Static, so it is shared by every instance and can be set before the handler object
		/// exists.
		/// </summary>
		static bool m_TrialExpeired = false;
		public delegate void OnExceptionDelegate(bool bShutdownOnexception, bool bExceptionInEcxeption);
		OnExceptionDelegate OnExceptionCallback; // Delegate itself used in this class (no event concept used here)

		public bool ApplicationStable
		{
			get { return m_ApplicationStable; }
			set { m_ApplicationStable = value; }
		}
		public bool UnHandledExceptionInProcess
		{
			get { return m_UnHandledExceptionInProcess; }
			set { m_UnHandledExceptionInProcess = value; }
		}

		public static bool TrialExpeired
		{
			get { return m_TrialExpeired; }
			set { m_TrialExpeired = value; }
		}



        public AppUnhandledException()
        {
            AppDomain currentDomain = AppDomain.CurrentDomain;
            currentDomain.UnhandledException += new UnhandledExceptionEventHandler(currentDomain_UnhandledException);
            Application.ThreadException += new ThreadExceptionEventHandler(Application_ThreadException);
			// CatchException routes UI-thread exceptions to Application_ThreadException instead of
			// the domain event.
			Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);
        }

        void Application_ThreadException(object sender, ThreadExceptionEventArgs e)
        {
            AppLogger.LogMsgErr0("\n\rApplication_ThreadException: Main Thread");
            UnhandledExceptionHandler(e.Exception.Message, e.Exception);
        }
        void currentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs args)
        {
            AppLogger.LogMsgErr0("\n\rCurrent.Domain_UnhandledException: Other Threads than Main");
            UnhandledExceptionHandler(((Exception)args.ExceptionObject).Message.ToString(), (Exception)args.ExceptionObject);
        }

        void UnhandledExceptionHandler(string exMessage, Exception ex)
        {
			bool bUnhandledExceptionWithinHandler = false;

			// Check Trial expiration: Exception triggered to stop entering tool
			// Kill App after Trial Msg-Form
			if(TrialExpeired)
			{
			    // ShowDialog blocks until the form closes, and Kill then ends the process, so no
			    // logging or restart happens after an expired trial.
			    var trialExForm =  new TrialExpirationForm();
				trialExForm.ShowDialog();
				Process thisProcess = Process.GetCurrentProcess();
				thisProcess.Kill();

			}

			// check also for second execption entry
			if (m_UnHandledExceptionInProcess)
			{
				AppLogger.LogMsgErr0("Unhandled Execption within Exception: " + exMessage + "\r\n");
				bUnhandledExceptionWithinHandler = true;
				ApplicationStable = false;
			}
			m_UnHandledExceptionInProcess = true;

			// Stays -1000 in the log line only if raising the trace level throws.
			int nLogLevel = -1000;
			try
			{
				// Raises the level to at least 3 without lowering it: a level of 1 becomes 3, and
				// a level of 5 stays 5.
				AppLogger.LoggerTraceLevel = Math.Max(AppLogger.LoggerTraceLevel, 3);
				nLogLevel = AppLogger.LoggerTraceLevel;
				AppReg.Instance.LoggerTraceLevel = nLogLevel;
			}
			catch
			{}

            AppLogger.LogMsgErr0("Application unhandled (Trace Level:" + nLogLevel + ")Execption: " + exMessage + "\r\n");

			LogExceptionStackTrachInfo(ex);

			RestartApplication(true, bUnhandledExceptionWithinHandler);
        }

        public void RestartApplication(bool bShutdownOnexception, bool bExceptionInEcxeption)
        {
            // The first element is the program path, so the restart runs the same executable
            // without the other arguments.
            string[] Parameter = Environment.GetCommandLineArgs();
            string task = Parameter[0].ToString();

            if (ApplicationStable)
                AppLogger.LogMsgErr0("Application Restart... : " + task);
            else
                AppLogger.LogMsgErr0("Application is in unstable phase; don't restart");

            if (OnExceptionCallback != null)
			{
				try
				{
					// Always passes true for the shutdown flag. Exceptions from the callback are
					// swallowed so that the kill below still runs.
					OnExceptionCallback(true, bExceptionInEcxeption);
				}
				catch
				{}
			}

            Process thisProcess = Process.GetCurrentProcess();

            // exec command only if application was stable when error appeared
            if (m_ApplicationStable)
				Process.Start(task);
			else
				AppLogger.LogMsgErr0("Application is in unstable phase; don't restart");

 			AppLogger.LogMsgErr0("Kill current Process");
            // Kill ends the process at once, without a normal form shutdown.
            thisProcess.Kill();
        }


		/// <summary>
		/// Stores a single callback, so each call replaces the previous one.
		/// </summary>
		public void RegisterOnException(OnExceptionDelegate onExceptionDel)
		{
			OnExceptionCallback = onExceptionDel;
		}

		public void LogExceptionStackTrachInfo(Exception e)
		{
			// Get StackTrace
			try
			{
				// Passing true asks for file and line data. Without symbols, the file name is null
				// and the line number is 0.
				StackTrace st = new StackTrace(e,true);
				for(int i=0; i < st.FrameCount; i++)
				{
					StackFrame sf =st.GetFrame(i);
					AppLogger.LogMsgErr0("Stack Trace: Method: " + sf.GetMethod().ToString() + " FileName:" + sf.GetFileName() + " Line: " + sf.GetFileLineNumber().ToString());
				}
			}
			catch
			{}
		}
	}

}
