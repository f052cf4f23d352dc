using System;
using System.Threading;
using System.Windows.Forms;

using ADFinder.AppForm;
using ADFinder.DBS;
using ADFinder.SrlzTimerDataProvider;
using ADFinder.Utils;

namespace ADFinder
{
	internal static class Program
	{
		private const string SZ_SINGLE_INSTANCE_MUTEX = "CorporateDirectory/SingleInstanceMutex";

		[STAThread]
		private static void Main()
		{
			AppUnhandledException appUnhandledException = new AppUnhandledException();
			// Past the evaluation period this throws, and the handler shows TrialExpirationForm
			// and ends the process.
			new TrialTimer(TrialTimer.DefaultFilePath).CheckTrialPeriod();

			GuiHelper.SetAppProcessDPIAware();
			Application.EnableVisualStyles();
			Application.SetCompatibleTextRenderingDefault(false);

			bool bFirstInstance;
			using (Mutex singleInstance = new Mutex(true, SZ_SINGLE_INSTANCE_MUTEX, out bFirstInstance))
			{
				if (!bFirstInstance)
				{
					InterProcessNotifications.SimulateIconClickFromExternalProcess();
					return;
				}

				AppReg appReg = AppReg.Instance;
				AppLogger.LoggerTraceLevel = appReg.LoggerTraceLevel;
				TrialSendInfo.Instance.SendUserInfo(appReg.IsFirstInstallation);
				SyncManager.CreateInstance();

				frmMain mainForm = new frmMain();
				appUnhandledException.RegisterOnException(new AppUnhandledException.OnExceptionDelegate(mainForm.Shutdown));
				mainForm.Shown += delegate { appUnhandledException.ApplicationStable = true; };
				mainForm.Show();

				// Asks again, or resends a stored request, once TrialSendInfo says it is due (an hour
				// after "Remind me later" or a failed send). Stopped meanwhile, so that a tick inside
				// the dialog's own message loop cannot open a second dialog.
				System.Windows.Forms.Timer userInfoTimer = new System.Windows.Forms.Timer();
				userInfoTimer.Interval = 60 * 1000;
				userInfoTimer.Tick += delegate
				{
					userInfoTimer.Stop();
					TrialSendInfo.Instance.SendUserInfo(appReg.IsFirstInstallation);
					userInfoTimer.Start();
				};
				userInfoTimer.Start();
				Application.Run();
			}
		}
	}
}
