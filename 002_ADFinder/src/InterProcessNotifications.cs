using System.Threading;
using Microsoft.Win32;


namespace ADFinder
{
    /// <summary>
    /// Links running copies of the tool through named events. One instance listens on a worker
    /// thread, and another process calls the static methods to signal it.
    /// </summary>
    class InterProcessNotifications 
    {
        // Event to indicate that we should exit gracefully
        public const string SZ_EXTERNAL_PROCESS_GRACFULL_EXIT_REQUEST_EVENT = "CorporateDirectory/ExitProcessExternalRequestEvent";
        // Event to request that icon simulate click event ( show Search Dialog
        public const string SZ_EXTERNAL_PROCESS_SIMULATE_ICON_CLICK_REQUEST_EVENT = "CorporateDirectory/ReactivateProcessEvent";

        // Event to indicate that that our form is closed and it's safe to destroy our process
        public const string SZ_INTERPROCESS_DONE_EVENT = "CorporateDirectory/InterProcDoneEvent";

        private frmMain m_parentForm;

            // Made with the object, so a call to exitInterProcessThread before the worker thread
            // waits on it is not lost.
            private ManualResetEvent m_exitInterProcessThreadEvent = new ManualResetEvent(false);   // This event signals that this thread needs to end

        public void exitInterProcessThread()
        {
            if (m_exitInterProcessThreadEvent != null)
                m_exitInterProcessThreadEvent.Set();

        }
        public static void SimulateIconClickFromExternalProcess()
        {
            bool bCreated; 
            // Opens the event if the listener made it, otherwise creates it. Being manual-reset,
            // it stays set until the listener resets it, so the request is not lost if no one is
            // waiting yet.
            EventWaitHandle simulateClickEvent = new EventWaitHandle(false, EventResetMode.ManualReset, SZ_EXTERNAL_PROCESS_SIMULATE_ICON_CLICK_REQUEST_EVENT, out bCreated);
            if (simulateClickEvent != null)
                simulateClickEvent.Set();
        }
        public static void ExternalExitProcessRequest(int delayAfterClose_ms)
        {
            bool bCreated; 
            EventWaitHandle exitExternalRequestEvent = new EventWaitHandle(false, EventResetMode.ManualReset, SZ_EXTERNAL_PROCESS_GRACFULL_EXIT_REQUEST_EVENT,out bCreated);
            EventWaitHandle interProcessDoneEvent = new EventWaitHandle(false, EventResetMode.ManualReset, SZ_INTERPROCESS_DONE_EVENT, out bCreated);
            if (exitExternalRequestEvent != null)
            {
                // Clearing the done event first stops a signal left from an earlier request from
                // passing as this shutdown's completion.
                interProcessDoneEvent.Reset(); 
                exitExternalRequestEvent.Set();
            }
            // Wait 10 sec for the other process to gracefully shutdown
            for (int waitCount = 0; waitCount < 200; waitCount++)
            {
                // Loop until event signals that it's safe to proceed OR we timeout waiting for the event
                if (interProcessDoneEvent.WaitOne(50))
                    break;
            }
            // Runs whether or not the done event arrived; delays outside 1 to 49999 ms are
            // skipped.
            if(delayAfterClose_ms>0 && delayAfterClose_ms <50000)
                System.Threading.Thread.Sleep(delayAfterClose_ms);
        }

        public InterProcessNotifications(frmMain parentForm)
        {
            m_parentForm = parentForm;

            // The thread is foreground by default, so the process cannot end until
            // exitInterProcessThread lets this loop finish.
            System.Threading.Thread interProcessThread = new System.Threading.Thread(new System.Threading.ThreadStart(InterProcessNotificationsThreadProc));
            interProcessThread.Start();
        }
        private void InterProcessNotificationsThreadProc()
        {
            bool bContinueWaiting = true;

            // Create events if they were not there
            bool bCreated;
            // This holds the done event that ExternalExitProcessRequest waits on.
            EventWaitHandle interProcessDoneEvent = new EventWaitHandle(false, EventResetMode.ManualReset, SZ_INTERPROCESS_DONE_EVENT, out bCreated);
            EventWaitHandle simulateClickEvent = new EventWaitHandle(false, EventResetMode.ManualReset, SZ_EXTERNAL_PROCESS_SIMULATE_ICON_CLICK_REQUEST_EVENT, out bCreated);
            EventWaitHandle exitExternalRequestEvent = new EventWaitHandle(false, EventResetMode.ManualReset, SZ_EXTERNAL_PROCESS_GRACFULL_EXIT_REQUEST_EVENT, out bCreated);
            WaitHandle[] waitHandles;

            // The array order fixes the switch cases below. WaitAny returns the lowest signalled
            // index, so a click request is handled before an exit request when both are set.
            waitHandles = new WaitHandle[] { simulateClickEvent, exitExternalRequestEvent, m_exitInterProcessThreadEvent };
            while (bContinueWaiting )
            {
                int ret = WaitHandle.WaitAny(waitHandles);  // This is our wait statement that waits until some event is singled.
                switch (ret)
                {

                    case 0:
                        // Simu click event is set, sim click and stole the focus, and reset the event
                        simulateClickEvent.Reset();
                       m_parentForm.notifyIcon1_Click(null,null);
                       // A waiting ExternalExitProcessRequest therefore also returns after a click
                       // request.
                       interProcessDoneEvent.Set(); 
                        break;

                    case 1:
                        exitExternalRequestEvent.Reset();
                        // The done event is not set here; it is set only after a click request or
                        // when the loop ends.
                        m_parentForm.Shutdown(false,false);
                        break;
                    case 2:
                        exitExternalRequestEvent.Reset();
                        bContinueWaiting = false;
                        break;
                }
            }

            // Signal that everything is done and it's safe to destroy our process
            interProcessDoneEvent.Set();
        }
    }
}
