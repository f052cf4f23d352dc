using System;
using System.IO;
using System.Threading;
using System.Collections;
using System.Data;
using System.Windows.Forms; 

/// <summary>
/// SyncManager.cs:   This classs handle the local db synchronization with the  remote db and.
///             must be a signelton class
/// 
///         Thread sync. There will be 2 local DBS. At the beginning of the sync prcess, 
///         the local Db to start sync is determined (and returned as the first element).
///         
///         At the end of the sync process teh sync Local Db marked as current.
///         The application aleways uses the current sync Db.
///         
///         This scheme has 2 advatages:
///              1. No data contention. The background is accessed by one thred
///              2. task switching is independant of sync process. Once sync process has 
///                  finished, the sync DB is marked as the new current.
///         
///         0: there my be situation where both local db are busy with write operation. Then sync must be
///         aborted. Sync will start again after the "sync interval".
///         
///         
/// </summary>
namespace ADFinder.DBS
{
    internal class SyncManager : System.IDisposable
    {
        #region Sync Manager Event Constants
        public class SyncMgrMsgEventArgs : EventArgs
        {
            public enum MsgType
            {
                /// <summary>
                /// The sync button displays a red image and 'Attention' message is shown
                /// </summary>
                NoneOftheLocalDbsIsSynced,

                /// <summary>
                /// The Sync button show green image and the 'Sync' message flashes 
                /// </summary>
                LocalDbsIsSyncedAndReady,

                /// <summary>
                /// The AD domain control name was not found. Attempting to search
                ///  again
                /// </summary>
                AdDomainNotFound,

                /// <summary>
                /// Sent for each remote source that opens during a sync.
                /// </summary>
                AdDomainFound,

                /// <summary>
                /// Continuous sync progress message 
                /// </summary>
                SyncInProgress
            }

            /// <summary>
            /// Contains the rete sent via the sync event
            /// </summary>
            public readonly MsgType m_eMsgType;
            /// <summary>
            /// -1 means the message carries no progress value. The ready message sends 1000.
            /// </summary>
            public readonly int m_progressPercent = -1;

            /// <summary>
            /// SyncMgrMsgEventArgs()
            /// </summary>
            /// <param name="eMsgType"></param>
            /// <param name="progressPercent"></param>
            public SyncMgrMsgEventArgs(MsgType eMsgType, int progressPercent)
            {
                this.m_eMsgType = eMsgType;
                m_progressPercent = progressPercent;
            }
        };

        #endregion

        #region Sync Class Public Constants

        /// <summary>
        /// enum for handling sync thread comand
        /// </summary>
        public enum eTheardCmd
        {
            None,           // No command
            StartSync,      // Start sync comand
            Abort,          // Abort sync command
            Suspend,        // Suspend sync command
            Retry           // Retry sync operation
        }
        #endregion

        #region Sync Thread Members

        /// <summary>
        /// Host the sync thread process
        /// </summary>
        private Thread m_SyncThread;

        /// <summary>
        /// Trigger the Sync event
        /// </summary>
        private ManualResetEvent m_SyncThreadCmdEvent;

        /// <summary>
        /// SyncThreadProc() command specifier
        /// </summary>
        private eTheardCmd m_eThreadCommand;

        /// <summary>
        /// If sync is aborted then pospone the UI response
        /// </summary>
        private bool m_AbortSyncProcess;

        /// <summary>
        /// Calculated sync progress bar message
        /// </summary>
        private int m_progressBarMaxRow;

        #endregion

        #region Sync Manager Private Members

        /// <summary>
        /// Local db services
        /// </summary>
        private LocalDbSync LocalDB;

        /// <summary>
        /// Local variables
        /// </summary>
        private static AppReg _AppReg;


        /// <summary>
        /// Common Sync manager reference
        /// </summary>
        private static SyncManager refSyncManager;
        #endregion

        #region Sync Manager Protected Date Members

        /// <summary>
        /// Remote ldap data handler services
        /// </summary>
        private ArrayList RemoteDbsList = new ArrayList();

        /// <summary>
        /// local db services
        /// </summary>
        private LocalDbSync[] LocalDbPool = { new LocalDbSync(), new LocalDbSync() };

        #endregion

        #region Sync Manager Private Date Members

        /// <summary>
        /// Synchronization busy flag
        /// </summary>
        private bool m_localDbsAreBusy;

        /// <summary>
        /// Sync in process verifycation
        /// </summary>
        private bool _SyncInProcess;

        /// <summary>
        /// This skips the sync operation, while information is not accessible.
        /// </summary>
        private bool m_bAvoidSyncRemoteSourceNotAccessible;

        #endregion

        #region Sync Properties

        public bool LocalDbsAreBusy
        {
            get { return m_localDbsAreBusy; }
            set { m_localDbsAreBusy = value; }
        }

        #endregion

        #region Sync Manager Static and Public Methods

        public void RequestSyncProcess()
        {
            // A start request is ignored while a sync is running.
            if (!SyncInProcess)
            {
                m_eThreadCommand = eTheardCmd.StartSync;
                m_SyncThreadCmdEvent.Set();
            }
        }

        public void RequestRetrySyncProcess()
        {
            // Unlike a start request, Retry is stored even while a sync is running.
            m_eThreadCommand = eTheardCmd.Retry;
            m_SyncThreadCmdEvent.Set();
        }

        /// <summary>
        /// Singleton
        /// </summary>
        /// <returns></returns>
        public static SyncManager CreateInstance()
        {
            // The first call builds the instance, which also starts the sync thread.
            if (refSyncManager == null)
            {
                refSyncManager = new SyncManager();
            }
            return refSyncManager;
        }

        /// <summary>
        /// SyncManager()
        /// </summary>
        private SyncManager()
        {
            _AppReg = AppReg.Instance;      // Common data

            m_SyncThreadCmdEvent = new ManualResetEvent(false);     // Sync request event

            InitSyncProcess();
        }



        /// <summary>
        /// ~SyncManager()
        /// </summary>
        ~SyncManager()
        {
        }

        /// <summary>
        /// Dispose()
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Dispose()
        /// </summary>
        /// <param name="disposing"></param>
        private void Dispose(bool disposing)
        {
            if (disposing)
            {
                AppLogger.LogMsgInfo3("SyncMAnager.cs:Dispose: #1");
                // Remote sources are aborted first so that a blocked read can return. Then the
                // thread is stopped, and the local databases are closed before the remote sources
                // are disposed.
                foreach (RemoteDbIntfc remDB in RemoteDbsList)
                {
                    remDB.Abort();
                }

                AppLogger.LogMsgInfo3("SyncMAnager.cs:Dispose: #2");
                AbortSyncProcess();             // Abort sync theard

                AppLogger.LogMsgInfo3("SyncMAnager.cs:Dispose: #3");
                foreach (LocalDbSync locDb in LocalDbPool)
                {
                    locDb.Close(true);          // Close all connections
                }

                AppLogger.LogMsgInfo3("SyncMAnager.cs:Dispose: #4");
                foreach (RemoteDbIntfc remDB in RemoteDbsList)
                {
                    remDB.Dispose(true);
                }
            }
            AppLogger.LogMsgInfo3("SyncMAnager.cs:Dispose: #5");
        }

        /// <summary>
        /// IsAbortSyncProcess()
        /// </summary>
        /// <returns></returns>
        private bool IsAbortSyncProcess()
        {
            return m_AbortSyncProcess; // we may sync process in progress...but user exit		
        }
        #endregion


        #region Sync methods


        /// <summary>
        /// /// <summary>
        /// Status nortification
        /// </summary> SyncInProcess()
        /// </summary>
        private bool SyncInProcess
        {
            // Starting sends SyncInProgress with 0 and stopping sends it with -1. Once Abort has
            // been stored, neither is sent, so the screen is not updated during shutdown.
            set
            {
                _SyncInProcess = value;

                // Do not update Sync message if Sync was aborted
                if (m_eThreadCommand != eTheardCmd.Abort)
                {
                    // Only if aborting is not in process
                    if (_SyncInProcess)
                        NotifySyncProgress(SyncMgrMsgEventArgs.MsgType.SyncInProgress, 0);
                    else
                        NotifySyncProgress(SyncMgrMsgEventArgs.MsgType.SyncInProgress, -1);
                }
            }
            get { return _SyncInProcess; }
        }


        /// <summary>
        /// AbortSync()
        /// </summary>
        /// <returns></returns>
        private bool AbortSyncProcess()
        {
            AppLogger.LogMsgInfo0("SyncMAnager.cs:AbortSyncProcess: #1");
            bool bRes = false;

            // Set before signaling. It makes SyncDbs stop between batches even while the thread is
            // busy and not waiting on the event.
            m_AbortSyncProcess = true;
            if (m_SyncThread != null)
            {
                AppLogger.LogMsgInfo0("SyncMAnager.cs:AbortSyncProcess: #2");
                // The command must be stored before the event is signaled, so that the waking
                // thread reads Abort and leaves its loop.
                m_eThreadCommand = eTheardCmd.Abort;   // request abort
                m_SyncThreadCmdEvent.Set();            // signal abort

                Thread.Sleep(500);                  // Time for sync thread to settle

                AppLogger.LogMsgInfo0("SyncMAnager.cs:AbortSyncProcess: #3");
                // Waits up to 45 seconds for a clean exit. Otherwise Interrupt raises
                // ThreadInterruptedException once the thread blocks in a wait, sleep or join.
                // SyncThreadProc logs it in its catch and the thread ends.
                if (m_SyncThread.Join(45000))
                {
                    AppLogger.LogMsgInfo0("SyncMAnager.cs:AbortSyncProcess: #4");
                    bRes = true;
                }
                else                                // kill the thread
                {
                    m_SyncThread.Interrupt();
                    Thread.Sleep(500);
                    m_SyncThread.Join(5000);
                }
            }
            AppLogger.LogMsgInfo0("SyncMAnager.cs:AbortSyncProcess: #5");
            return bRes;
        }

        /// <summary>
        /// SyncThreadProc()
        /// </summary>
         private void SyncThreadProc()       // SyncThreadProc
        {
            AppLogger.LogMsgInfo0("SyncMAnager.cs:SyncThreadProc: #1 : Thread ID:" + Thread.CurrentThread.ManagedThreadId.ToString());

            // The interval is read once when the thread starts, so later changes to the setting
            // take effect only on a new instance.
            int nSyncPeroidMilisec = _AppReg.Sync_Interval;
            int nSyncPeroidMilisecTemp = nSyncPeroidMilisec;
            bool bContinue = true;
            bool bIsTimeout;

            try
            {
                // An Abort stored before the next wait ends the loop without waiting.
                while (bContinue && m_eThreadCommand != eTheardCmd.Abort)
                {
                    // The normal interval is used only when a remote source was not found
                    // unreachable last run and at least one local database is ready. Otherwise the
                    // thread checks again after 60 seconds.
                    if (m_bAvoidSyncRemoteSourceNotAccessible == false && CheckAndNotifySyncStatus())
                    {
                        nSyncPeroidMilisecTemp = nSyncPeroidMilisec;
                        AppLogger.LogMsgInfo0("SyncMAnager.cs: SyncThreadProc: #1.1: Waiting for Sync Event");
                    }
                    else
                    {
                        nSyncPeroidMilisecTemp = 60000; // 60 seconds
                        AppLogger.LogMsgInfo0("SyncMAnager.cs: SyncThreadProc: #1.2: Waiting for Sync Event");
                    }

                    // A false result means the interval elapsed with no request. That case is then
                    // treated as a StartSync, so syncs also run periodically without any request.
                    bIsTimeout = !m_SyncThreadCmdEvent.WaitOne(
                                                                nSyncPeroidMilisecTemp,
                                                                true                    // Wait for sync request
                                                                );

                    // A ManualResetEvent stays signaled until it is reset. Without this Reset,
                    // every later WaitOne would return at once and the loop would spin.
                    m_SyncThreadCmdEvent.Reset();               // Wait for event again
                    if (bIsTimeout && m_eThreadCommand != eTheardCmd.Abort)
                    {
                        // A timeout replaces whatever command was stored last, None or Retry, but
                        // not an Abort stored meanwhile.
                        m_eThreadCommand = eTheardCmd.StartSync;
                    }

                    switch (m_eThreadCommand)
                    {
                        case eTheardCmd.StartSync:
                             // Refreshes the ready or attention state on screen before syncing. It
                             // never switches databases here.
                             CheckAndNotifySyncStatus();
                             AppLogger.LogMsgInfo3(
                                "SyncMAnager.cs: SyncThreadProc: #2.1: eTheardCmd.StartSync event Timeout:" +
                                bIsTimeout
                                );
                            SyncProcessing();
                            
                            break;
                        // Retry only wakes the thread. No sync runs for it, and the wait interval
                        // is worked out again at the top of the loop.
                        case eTheardCmd.Retry:
                            nSyncPeroidMilisecTemp = 60000;
                            AppLogger.LogMsgInfo3("SyncMAnager.cs: SyncThreadProc: #2.2: eTheardCmd.Retry event");
                            break;
                        case eTheardCmd.Abort:
                            bContinue = false;
                            AppLogger.LogMsgInfo3("SyncMAnager.cs: SyncThreadProc: #2.3: eTheardCmd.Abort event");
                            break;
                    }
                }
            }
            catch (Exception exception)
            {
                AppLogger.LogMsgErr0("SyncManage.cs: SyncThreadProc exception.\r\n" + exception.ToString());
            }

            AppLogger.LogMsgInfo3("SyncMAnager.cs: SyncThreadProc: #6: exiting thread");
        }

        /// <summary>
        /// InitSyncProcess()
        /// </summary>
        private void InitSyncProcess()
        {
            AppLogger.LogMsgInfo3("SyncMAnager.cs:InitSyncProcess: #1");
            m_AbortSyncProcess = false;

            SyncInProcess = false;


            // Restores the persisted foreground index before checking readiness, so the check
            // tests the database used last time.
            LocalDbHandling.SetForegroundDbs(_AppReg.LocalDbsForegroundIndex);

            // Should we swap? Try Db0, and if false, try Db1

            SelectPreferredForgroundDbs(true);

            // Validate all local Dbs files in Database name does not exist or is structurally damaged,
            // it is re-created
            AppLogger.LogMsgInfo3("SyncMAnager.cs:InitSyncProcess: #2");
            LocalDb.ValidateLocalDbsFile(LocalDbHandling.GetForegroundDbsName(), false);
            AppLogger.LogMsgInfo3("SyncMAnager.cs:InitSyncProcess: #3");
            LocalDb.ValidateLocalDbsFile(LocalDbHandling.GetBackgroundDbsName(), false);

            AppLogger.LogMsgInfo3("SyncMAnager.cs:InitSyncProcess: #4");
            // The thread starts last, after both database indices are settled and both files are
            // validated.
            m_SyncThread = new Thread(new ThreadStart(SyncThreadProc));
            m_SyncThread.Start();
            AppLogger.LogMsgInfo3("SyncMAnager.cs:InitSyncProcess: #5");      
        }

        /// <summary>
        /// SyncProcessing()
        /// </summary>
        private bool SyncProcessing()
        {
            AppLogger.LogMsgInfo3("SyncProcessing seq #1");
            // Returns true without syncing while a run is already marked in progress.
            if (SyncInProcess)			// Preserv serialisity
            {
                AppLogger.LogMsgInfo0("SyncProcessing seq #1.1");
                return true;
            }

            SyncInProcess = true;		// Nortification window only!!!
            AppLogger.LogMsgInfo0("*******************************");
            AppLogger.LogMsgInfo0("SyncProcessing: Starting...");
            AppLogger.LogMsgInfo3("SyncProcessing seq #2");

            // Clears an abort request left over from an earlier run.
            m_AbortSyncProcess = false;
            bool bSyncOK = false;

            if (GetDbsToSync(ref RemoteDbsList, ref LocalDB) == true)
            {
                AppLogger.LogMsgInfo0("SyncProcessing: Filename:" + Path.GetFileName(LocalDB.m_szLocalDbsName));

                bool bRes = SyncDbs(ref RemoteDbsList, ref LocalDB);

                if (bRes)
                {
                    AppLogger.LogMsgInfo3("SyncProcessing seq #3");
                    // Only a sync that returned true swaps the databases. After a failed or
                    // aborted sync the application keeps reading the same foreground database.
                    SwapLocalDbsToBeSync();
                    bSyncOK = true;
                }
                AppLogger.LogMsgInfo0(
                    "SyncProcessing: Process End : " +
                    bRes + " " +
                    _AppReg.DbsAD_RemoteDbTotalRows.ToString()
                    );
                AppLogger.LogMsgInfo0("**********************");
            }

            AppLogger.LogMsgInfo3("SyncProcessing seq #4");
            MemControl.FlushMemory();

            AppLogger.LogMsgInfo0("SyncProcessing seq #5 : " + bSyncOK);
            SyncInProcess = false;

            return bSyncOK;
        }

        /// <summary>
        /// GetDbsToSync()
        /// </summary>
        /// <param name="RemoteDbsList"></param>
        /// <param name="LocalDB"></param>
        /// <returns></returns>
        private bool GetDbsToSync(ref ArrayList RemoteDbsList, ref LocalDbSync LocalDB)
        {
            AppLogger.LogMsgInfo3("SyncManager.cs: GetDbsToSync  #1");
            bool bSuccess = false;
            try
            {
                if (FillRemoteDbsList(RemoteDbsList) == false)          // The RemoteDbsList is the LDAP or DB "factory"
                    return false;

                // Index into the two-element LocalDbPool.
                int nPoolSyncIdx = 0;   // 0 or 1. Indicates the DBS to sync

                // Indicates the DBS to sync to establish the sync LocalDB object to work with
                string szLocalDbsNameToSync = GetLocalDbsToBeSync(out nPoolSyncIdx);

                AppLogger.LogMsgInfo3("SyncManager.cs: GetDbsToSync  #2: DBS to Sync:" + Path.GetFileName(szLocalDbsNameToSync));

                if (szLocalDbsNameToSync != null)
                {
                    // The background slot of the pool becomes the database written by this sync.
                    LocalDB = LocalDbPool[nPoolSyncIdx];           // Use this pool as the local diversion
                    bSuccess = true;

                    LocalDB.szLocalDbsName = szLocalDbsNameToSync;
                }
                else
                {
                    bSuccess = false;
                }
            }
            catch
            {
                bSuccess = false;
            }

            AppLogger.LogMsgInfo3("SyncManager.cs: GetDbsToSync  #3: return:" + bSuccess);
            return bSuccess;
        }

        /// <summary>
        /// SyncDbs()
        /// </summary>
        /// <param name="RemoteDbsList"></param>
        /// <param name="localDBSync"></param>
        /// <returns></returns>
        private bool SyncDbs( ref ArrayList RemoteDbsList, ref LocalDbSync localDBSync)
        {
            AppLogger.LogMsgInfo3("SyncDbs seq #2.1 : SyncDbs()");
            if (localDBSync == null)
            {
                AppLogger.LogMsgInfo0("SyncDbs seq #2.2");
                return false;
            }
            // Cleared at the start of each run. If a mandatory source is unreachable it is set
            // again. The thread then waits 60 seconds instead of the sync interval and tries again
            // after that wait.
            m_bAvoidSyncRemoteSourceNotAccessible = false;

            // If one of the remote data source is
            // not accessible the syn operation as whole will be aborted
            foreach (RemoteDbIntfc rdb in RemoteDbsList)
            {
                try
                {
                    // A failure to open a non-mandatory source does not stop the sync.
                    if (rdb.Open() == false && rdb.IsDataSourceMandatoryForSyncOperationAsWhole())
                    {
                        m_bAvoidSyncRemoteSourceNotAccessible = true;
                        NotifySyncProgress(SyncMgrMsgEventArgs.MsgType.AdDomainNotFound, -1);
                    }
                    rdb.Dispose(true);

                    if (m_bAvoidSyncRemoteSourceNotAccessible == true)
                    {
                        return false;
                    }
                }
                catch
                {
                    m_bAvoidSyncRemoteSourceNotAccessible = true;
                    return false;
                }
            }

            AppLogger.LogMsgInfo3("SyncDbs seq #2.3");
            bool bSyncOK = false;

            int localDbPoolDbRowsCount = 0;       // last cccount
            int totalRowsCount = 0;               // total sync
            int rowsAtLastCommit = 0;           // last sync
            int totalTicksTickStart = 0;

            // Masking clears the sign bit, so the start tick is never negative.
            totalTicksTickStart = Environment.TickCount & Int32.MaxValue;

            foreach (RemoteDbIntfc rdb in RemoteDbsList)
            {
                try
                {
                    localDbPoolDbRowsCount = 0;

                    bool openCondition = rdb.Open();

                    string szSourceName;
                    // A null URL is logged as "Default", the name it was given in
                    // FillRemoteDbsList.
                    if (rdb.DataSourceUrl == null)
                    {
                        szSourceName = "Default";
                    }
                    else
                    {
                        szSourceName = rdb.DataSourceUrl;
                    }

                    AppLogger.LogMsgInfo1("RemoteDb Name (Domain): <" + szSourceName + "> Open:" + openCondition);

                    // An unreachable source only sends AdDomainNotFound. The remaining sources are
                    // still processed.
                    if (openCondition == false)
                    {
                        NotifySyncProgress(SyncMgrMsgEventArgs.MsgType.AdDomainNotFound, -1);
                    }
                    else
                    {
                        NotifySyncProgress(SyncMgrMsgEventArgs.MsgType.AdDomainFound, -1);
                        AppLogger.LogMsgInfo0("SyncProcessing: Remote DomainName:" + rdb.DataSourceUrl);

                        // The local database is opened, and its transaction begun, only for the
                        // first source that opens. Every later source writes into that same
                        // connection and transaction. If no source opens, bSyncOK stays false and
                        // the run is rolled back.
                        if (localDBSync.IsConnOpen() == false)              // Open the appropriate db
                        {
                            AppLogger.LogMsgInfo3("SyncDbs seq #2.4");
                            // bSyncOK holds the result of the open, so a failed open leaves the
                            // loop with the sync marked as failed.
                            if ((bSyncOK = localDBSync.Open(true, true, true)) == false)	// Open in read/write mode
                            {
                                AppLogger.LogMsgInfo3("SyncDbs seq #2.5");
                                break;      // Required DBS is not available OR file is locked by other app
                            }

                            AppLogger.LogMsgInfo3("SyncDbs seq #2.6");
                            if ((bSyncOK = localDBSync.TransBegin()) == false)
                            {
                                AppLogger.LogMsgInfo3("SyncDbs seq #2.7");
                                break;
                            }
                        }

                        AppLogger.LogMsgInfo3("SyncDbs seq #2.8");
                        // Calculate row size for progress bar
                        m_progressBarMaxRow = Math.Max(_AppReg.DbsAD_RemoteDbTotalRows, 2000);

                        // Batch size comes from settings, with at least 10 rows per request.
                        int numOfRowsToGet = Math.Max(_AppReg.DbsAD_NumOfRowsToGet, 10);
                        while (rdb.IsEOF() == false && IsAbortSyncProcess() == false)           // Using TDS=512 with LDAP = 128 
                        {
                            AppLogger.LogMsgInfo3("SyncDbs seq #2.9");
                            DataTable dt = rdb.GetRows(numOfRowsToGet);   // Number of rows to get
                            AppLogger.LogMsgInfo3("SyncDbs seq #2.10");
                            // A null table or an abort request marks the sync as failed and leaves
                            // this source's row loop.
                            if (dt == null || IsAbortSyncProcess())
                            {
                                if (dt == null)
                                {
                                    AppLogger.LogMsgErr0(
                                        "*** Sync process: Abort Sync!!! SyncManager.cs: rdb.GetRows() return with: dt=null");
                                }
                                else
                                {
                                    AppLogger.LogMsgInfo0(
                                        "Sync process: Abort Sync; probably due to user request to exit:  IsAbortSyncProcess()=" +
                                        IsAbortSyncProcess().ToString()
                                        );
                                }

                                bSyncOK = false;					// Break includes end of req in AD
                                break;
                            }

                            AppLogger.LogMsgInfo3("SyncDbs seq #2.11");
                            // When PutRows returns false, the batch is lost, so the sync fails as
                            // for a null table.
                            if (localDBSync.PutRows(dt))            // Write result into local db
                            {
                                // Nortify after first sync operation, so base ADOConnectionString can be updated
                                AppLogger.LogMsgInfo3("SyncDbs seq #2.12");
                                bSyncOK = true;
                                totalRowsCount += dt.Rows.Count;
                                localDbPoolDbRowsCount += dt.Rows.Count;
                                int nPercent;                                            //Visualize size fraction actually sync'ed

                                // When aborting sync the progress bar is reset and the 'sync in progress' is not 
                                // displayed as expected
                                if (IsAbortSyncProcess() == false)
                                {
                                    // Percent within the current block of m_progressBarMaxRow
                                    // rows. The remainder wraps to 0 once the count passes the
                                    // maximum. With a maximum of 2000 and 2500 rows written, (2500
                                    // % 2000) * 100 / 2000 = 25.
                                    nPercent = totalRowsCount % m_progressBarMaxRow * 100 / m_progressBarMaxRow;
                                    NotifySyncProgress(SyncMgrMsgEventArgs.MsgType.SyncInProgress, nPercent);
                                }

                                AppLogger.LogMsgInfo3("SyncDbs seq #2.13");
                                // Commits and reopens the transaction after each 1000 or more new
                                // rows, which keeps each transaction bounded. With 128-row batches
                                // the first commit happens at 1024 rows and the next at 2048.
                                if (totalRowsCount >= (rowsAtLastCommit + 1000))  // :-) every 1000 add
                                {
                                    // The rate is computed and logged only at trace level 3 or
                                    // higher.
                                    if (AppLogger.LoggerTraceLevel >= 3)
                                    {
                                        uint tickDif = (uint)(Environment.TickCount) - (uint)totalTicksTickStart;
                                        uint nRatePersecond = (uint)(totalRowsCount * 1000) / tickDif;
                                        AppLogger.LogMsgInfo3(
                                            "Sync process: SyncManager.cs::SyncDbs totalRowsCount=" +
                                            totalRowsCount + "/" + tickDif + " R/s:" + nRatePersecond
                                            );
                                    }

                                    if (localDBSync.TransCommit() == false)	//  write to local db
                                    {
                                        bSyncOK = false;
                                        break;
                                    }
                                    AppLogger.LogMsgInfo3("SyncDbs seq #2.14");
                                    localDBSync.TransBegin();
                                    AppLogger.LogMsgInfo3("SyncDbs seq #2.15");
                                    rowsAtLastCommit = totalRowsCount;
                                }

                            }
                            else
                            {
                                bSyncOK = false;
                                break;
                            }
                            AppLogger.LogMsgInfo3("SyncDbs seq #2.16");
                        }  // while
                        // A source that failed part way fails the whole sync; a later source
                        // must not mark it good again.
                        if (bSyncOK == false)
                            break;
                    } // rdb.Open)==true
                    AppLogger.LogMsgInfo3("SyncDbs seq #2.17");
                    rdb.Dispose(true);
                    AppLogger.LogMsgInfo3("SyncDbs seq #2.18");

                    // An abort request skips the remaining sources.
                    if (IsAbortSyncProcess())
                    {
                        break;
                    }
                }
                catch (Exception exception)
                {
                    AppLogger.LogMsgErr0(
                        "Sync Process: Error: SyncManager: Sync operation per" +
                        rdb.GetType().Name + "Failed.\r\n" + exception.ToString()
                        );
                    // Rows written before the failure make an incomplete copy: it is rolled back.
                    bSyncOK = false;
                    break;
                }
            }  // foreach

            // The commit comes first. The completion info then stores the total row count in the
            // database file. IsLocalDbsReady counts a database as ready only when that stored
            // count is above 0. The result of writing it becomes the return value.
            if (bSyncOK)	// commit and write DB parameters 
            {
                AppLogger.LogMsgInfo3("SyncDbs seq #2.19");
                // commit and write DB parameters 
                bool bCommitted = localDBSync.TransCommit();                // Finalize local db
                AppLogger.LogMsgInfo3("SyncDbs seq #2.20");
                // Becomes the progress bar scale for the next sync.
                _AppReg.DbsAD_RemoteDbTotalRows = totalRowsCount;
                LocalDbServices locDbs = new LocalDbServices(localDBSync.m_szLocalDbsName);

                AppLogger.LogMsgInfo3("SyncDbs seq #2.21");
                bSyncOK = bCommitted && locDbs.SetDbsSyncCompletionInfo(totalRowsCount);

                AppLogger.LogMsgInfo3("SyncDbs seq #2.22 Success: records: " + totalRowsCount );
            }
            else
            {
                IsAbortSyncProcess();       // Probably set by user looking at number or rows processed
                AppLogger.LogMsgInfo3("SyncDbs seq #2.23");
                localDBSync.TransRollback();
                //Continue regardless 
            }

            AppLogger.LogMsgInfo3("SyncDbs seq #2.25");

            //----------------------------------
            // Cleanup data sources objects
            //----------------------------------
            foreach (RemoteDbIntfc rdb in RemoteDbsList)
            {
                // Every source is disposed whatever the outcome, including sources already
                // disposed inside the loop.
                rdb.Dispose(true);
            }

            AppLogger.LogMsgInfo3("SyncDbs seq #2.26");
            // The local database is closed on success and on failure.
            localDBSync.Close(true);

            AppLogger.LogMsgInfo3("SyncDbs seq #2.27 : Return: " + bSyncOK);
            return bSyncOK;
        }



        /// <summary>
        /// GetLocalDbsToBeSync()
        /// </summary>
        /// <param name="PoolSyncIdx"></param>
        /// <returns></returns>
        private string GetLocalDbsToBeSync(out int PoolSyncIdx)
        {
            PoolSyncIdx = LocalDbHandling.BackgroundIndex;

            return LocalDbHandling.GetBackgroundDbsName();
        }

        /// <summary>
        /// CheckAndNotifySyncStatus()
        /// </summary>
        /// <returns></returns>
        private bool CheckAndNotifySyncStatus()
        {
            AppLogger.LogMsgInfo0("SyncManager.cs: CheckAndNotifySyncStatus()");
            // True from the check means neither local database holds records.
            if (CheckIfAllLocalDbsAreBusy())
            {
                NotifySyncProgress(SyncMgrMsgEventArgs.MsgType.NoneOftheLocalDbsIsSynced, -1);
                return false;
            }
            else
            {
                // Ready is reported with 1000 as its progress value.
                NotifySyncProgress(SyncMgrMsgEventArgs.MsgType.LocalDbsIsSyncedAndReady, 1000);
                return true;
            }
        }

        /// <summary>
        /// FillRemoteDbsList()
        /// </summary>
        /// <param name="RemoteDbsList"></param>
        /// <returns></returns>
        private bool FillRemoteDbsList(System.Collections.ArrayList RemoteDbsList)
        {
            System.Collections.SortedList RemoteDataSources = null;

            //
            // Gather the remote DataSources info
            //
            RemoteDataSources = _AppReg.htRemoteDataSources;

            // Create a remote DataSource handle and then add the DataSource to the list.
            RemoteDbIntfc remHandle = null;
            string dataSource = null;
            bool bRes = true;
            // The list is rebuilt on every sync, so it always reflects the current settings.
            RemoteDbsList.Clear();

            // Create the remote data source objects. Multiple objects may be created as a result of multiple DataSource.
            // Such as multiple AD domains that need to be queried for the required data as a whole

            foreach (string key in RemoteDataSources.Keys)
            {
                //
                // Create the DataSource handles. The handle is used to reach the DataSource
                //
                if (key.Contains("AD_DOMAIN"))
                {
                    // An AD_DOMAIN key with an empty value adds no source.
                    dataSource = RemoteDataSources[key].ToString().Trim();

                    if (dataSource.Equals("") == false)
                    {
                        remHandle = new RemoteAD();

                        if (remHandle != null)
                        {
                            // "Default" is stored as a null URL for the remote source.
                            if (dataSource.Equals("Default"))
                            {
                                // When this data source os set to "Default"
                                // the data souce is an empty string. Setting 
                                // it to null will create a 'Default" connection string
                                dataSource = null;
                            }

                            remHandle.DataSourceUrl = dataSource;
                            remHandle.DataSourceType = key;
                            RemoteDbsList.Add(remHandle);
                        }
                    }
                }
                else if (key.Contains("EXCEL_FILE") && key.Length <= ("EXCEL_FILE".Length + 2))
                {
                    // Column name
                    string dataColName = null;
                    // The column names key is optional. Without it RemoteExcel gets null.
                    string data_colName = key + "_COLUMNS_NAMES";
                    if (RemoteDataSources.ContainsKey(data_colName))
                    {
                        dataColName = RemoteDataSources[data_colName].ToString();
                    }

                    remHandle = new RemoteExcel(dataColName);

                    if (remHandle != null)
                    {
                        remHandle.DataSourceUrl = RemoteDataSources[key].ToString();
                        remHandle.DataSourceType = key;
                        RemoteDbsList.Add(remHandle);
                    }
                }
            }

            if (bRes == false)		// Delete list
            {
                RemoteDbsList.Clear();
            }

            return bRes;
        }

        /// <summary>
        /// SwapLocalDbsToBeSync()
        /// </summary>
        /// <returns></returns>
        public string SwapLocalDbsToBeSync()
        {
            // The background database that was just filled becomes the foreground one, and its
            // index is persisted. The other index becomes the new background. For example,
            // background 1 makes 1 the foreground and 0 the background. 1 - index assumes the
            // indices are 0 and 1.
            int nForegroundDbIdx = LocalDbHandling.BackgroundIndex;
            _AppReg.LocalDbsForegroundIndex = nForegroundDbIdx;     // Next background and viceversa
            nForegroundDbIdx = 1 - nForegroundDbIdx;                // Background
            return LocalDbHandling.SetBackgroundDbs(nForegroundDbIdx);  // Background index
        }

        /// <summary>
        /// /// <summary>
        /// Returns true if all the local DBS are not available. Some operation were not completed
        ///  For example, while sync operation was in progress, the dbs were modify.
        ///  In this mode, searches remains operational by the sync will not complete while dbs
        ///  are busy.
        /// </summary> CheckIfAllLocalDbsAreBusy()
        /// </summary>
        /// <returns></returns>
        private bool CheckIfAllLocalDbsAreBusy()
        {
            return SelectPreferredForgroundDbs(false);
        }

        /// <summary>
        /// SelectPreferredForgroundDbs()
        /// </summary>
        /// <param name="switchDbs"></param>
        /// <returns>
        /// Returns true if all the local DBS are not available. Some operation were not completed
        ///  For example, while sync operation was in progress, the dbs were modify.
        ///  In this mode, searches remains operational by the sync will not complete while dbs
        ///  are busy.
        /// </returns>
        private bool SelectPreferredForgroundDbs(bool switchDbs)
        {
            if (switchDbs == true)
            {
                AppLogger.LogMsgInfo0("SyncMAnager.cs: SelectPreferredForgroundDbs");
            }

            // Check if preferred dbs is busy
            string localDbsName = LocalDbHandling.GetForegroundDbsName();
            string lastUpdateTimeDate = string.Empty;
            // A ready foreground is kept as it is. Only a not-ready foreground leads to checking
            // the background.
            if (IsLocalDbsReady(localDbsName, out lastUpdateTimeDate) == true)
            {
                LocalDbsAreBusy = false;
                return false;
            }

            //
            // Check if backup dbs is preferred
            //
            localDbsName = LocalDbHandling.GetBackgroundDbsName();

            if (IsLocalDbsReady(localDbsName, out lastUpdateTimeDate))
            {
                // Switching happens only at start-up. The periodic status check passes false and
                // only reports.
                if (switchDbs == true)
                {
                    LocalDbHandling.SetForegroundDbs(LocalDbHandling.BackgroundIndex);
                    _AppReg.LocalDbsForegroundIndex = LocalDbHandling.ForegroundDbsIndex;
                }
                LocalDbsAreBusy = false;
                return false;
            }

            // True only when neither database file exists with a positive record count.
            LocalDbsAreBusy = true;
            return true;
        }

        /// <summary>
        /// IsLocalDbsReady()
        /// </summary>
        /// <param name="localDbsName"></param>
        /// <returns></returns>
        private bool IsLocalDbsReady(string localDbsName, out string lastUpdateTimeDate)
        {
            LocalDbServices locDbs = null;
            LocalDbServices.dbsSyncInfoData dbsInfo = null;
            int totalNumOfRecords = -1;
            lastUpdateTimeDate = string.Empty;

            bool bRes = false;
            try
            {
                AppLogger.LogMsgInfo0("SyncManager.cs: IsLocalDbsReady: " + Path.GetFileName(localDbsName));

                //
                // An exception will be thrown if DBS does not exist. This is a valid situation.
                // The Dbs will be created later in the sync operatio
                if (File.Exists(localDbsName) == true)
                {
                    locDbs = new LocalDbServices(localDbsName);
                    dbsInfo = locDbs.LocalDbsInfo;
                    totalNumOfRecords = dbsInfo.dbsTotalNumOfRecords;
                    lastUpdateTimeDate = dbsInfo.dbsLastUpdateTimeDate;
                    // A database whose stored count is 0 or less is not ready.
                    bRes = totalNumOfRecords > 0;
                }
            }
            catch (Exception exception)
            {
                AppLogger.LogMsgErr0(
                    "SyncMnager.cs: IsLocalDbsReady(): Exception:" + exception.Message
                    );
            }

            AppLogger.LogMsgInfo0(
                "SyncManager.cs: IsLocalDbsReady: Total DBS num of Records:" +
                Path.GetFileName(localDbsName) + ":" +
                totalNumOfRecords + " " +
                lastUpdateTimeDate
                );

            return bRes;
        }

        #endregion

        #region Sync Notify Event handling

        /// <summary>
        /// SyncManagerEventHandler()
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public delegate void SyncManagerMsgEventHandler(object sender, SyncMgrMsgEventArgs args);
        public event SyncManagerMsgEventHandler SyncManagerMsg;


        /// <summary>
        /// OnSyncManagerMsg()
        /// </summary>
        /// <param name="e"></param>
        protected virtual void OnSyncManagerMsg(SyncMgrMsgEventArgs e)
        {
            // Handlers run on the calling thread, which is usually the sync thread. A Windows
            // Forms handler must marshal to the UI thread itself. Exceptions from handlers are
            // swallowed so that a failing handler cannot end the sync loop.
            if (SyncManagerMsg != null)
            {
                try
                {
                    SyncManagerMsg(this, e);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// NotifySyncProgress()
        /// </summary>
        /// <param name="eMsgType"></param>
        /// <param name="progressPercent"></param>
        public void NotifySyncProgress( SyncMgrMsgEventArgs.MsgType eMsgType, int progressPercent)
        {
            OnSyncManagerMsg(new SyncMgrMsgEventArgs(eMsgType, progressPercent));
        }

        #endregion

    }
}
