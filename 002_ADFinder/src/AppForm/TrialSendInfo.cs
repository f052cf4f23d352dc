/*
 * Collects a trial user's name, email and country once and posts them to a configured URL,
 * tracking progress in the registry string AppReg.Instance.TrialUserDetails. SendUserInfo reads
 * that string: empty or "Default" shows the form when it is due, "Done" stops all further work,
 * and a stored request that passes the substring check is resent on a new thread. A successful
 * transmit writes "Done" and sets the in-memory flag. A failed one stores the request string so a
 * later call retries it. A time gate, set at construction and pushed an hour ahead after a cancel
 * or an async resend, limits how often this happens.
 */
using System;
using System.Threading;
using System.Text;
using System.Net;
using System.IO;
using System.Windows.Forms;
using ADFinder.SrlzTimerDataProvider;
namespace ADFinder.AppForm
{

    // singleton class: TrialSendInfo
    internal class TrialSendInfo
    {
        /// <summary>
        /// Lazily created single instance, built on the first read of Instance.
        /// </summary>
        private static TrialSendInfo    refTrialSendUserInfo = null;
        /// <summary>
        /// Once true, SendUserInfo returns at once; set when the registry already says "Done" or
        /// after a successful transmit.
        /// </summary>
        private bool                    m_bIsTrialSendInfoDone = false;
        /// <summary>
        /// Earliest moment the next prompt or resend may happen; the constructor sets it to now, so
        /// the first check in a session is already due.
        /// </summary>
        private DateTime                m_TrialSendUserInfoDateTime; 

        public static TrialSendInfo Instance
        {
            get
            {
                if (refTrialSendUserInfo == null)
                {
                    refTrialSendUserInfo = new TrialSendInfo();
                 }
                return refTrialSendUserInfo;
            }
        }


        private TrialSendInfo()
        {
            m_TrialSendUserInfoDateTime = System.DateTime.Now;
        }

        public void SendUserInfo(bool bFirstInstallation)
        {
            if (m_bIsTrialSendInfoDone == true) 
            {
                return;
            }
            
            string szUserInfo = AppReg.Instance.TrialUserDetails;
            switch (szUserInfo)
            {
                // Nothing stored yet: prompt only if the time gate has passed.
                case "Default": 
                case "":
                    if (IsTimeForUserDetails() == false)
                    {
                        break;
                    }

                    SendUserInfoDialog();
                    break;

                case "Done": 
                    m_bIsTrialSendInfoDone = true;
                    break;

                // Any other value is taken to be a request string saved by an earlier failed
                // transmit.
                default: 
                    if (IsRequestStringValid(szUserInfo) == true) 
                    {
                        if (IsTimeForUserDetails() == true) 
                        {
                            // Resends with a single attempt on a separate thread, so this call
                            // does not wait for the network.
                            TransimtUserInfoAsync(szUserInfo, 1);
                            // The next time is pushed ahead as soon as the thread starts, whatever
                            // the outcome of the send.
                            SetNextTimeForUserDetails();
                        }
                        break;
                    }
                    SendUserInfoDialog();
                    break;
            }
        }

        private bool IsTimeForUserDetails()
        {
            // CompareTo >= 0 makes the gate due at exactly the stored time as well as after it.
            if (System.DateTime.Now.CompareTo(m_TrialSendUserInfoDateTime) >= 0)
            {
                return true;
            }
            return false;
        }

        private void SetNextTimeForUserDetails()
        {
            m_TrialSendUserInfoDateTime = System.DateTime.Now.AddHours(1);
        }

        /// <summary>
        /// Checks only that each fragment appears somewhere, not their order or values; any string
        /// built by ComposeUserInfoHttpRequest contains all of them.
        /// </summary>
        private bool IsRequestStringValid(string szRequest)
        {
            bool bRes = szRequest.Contains(AppConfig.urlCorpDir_trialSendInfoUrl)
                && szRequest.Contains("name=")
                && szRequest.Contains("&email=")
                && szRequest.Contains("&country=")
                && szRequest.Contains("&version=");
            return bRes;
        }

        private void SendUserInfoDialog()
        {
            TrialSendInfoForm dlg = new TrialSendInfoForm();    
            string szUserInfoHttpRequest = string.Empty;

            // OK sends synchronously with 2 attempts and leaves the time gate alone, so after a
            // failure the stored request is resent by the next due SendUserInfo call.
            switch (dlg.ShowDialog())
            {
                case DialogResult.OK:
                    // save user info

                    szUserInfoHttpRequest = ComposeUserInfoHttpRequest(
                        dlg.UserName,
                        dlg.UserEmail,
                        dlg.UserCountry,
                        Application.ProductVersion);

                    if (TransimtUserInfo(szUserInfoHttpRequest, 2) == false)
                    {
                        break;
                    }
                    break;
                case DialogResult.Cancel:
                default:
                    // Cancel and any other result leave the registry unchanged and only delay the
                    // next prompt by an hour.
                    SetNextTimeForUserDetails();                    
                    break;
            }
        }

        /// <summary>
        /// Fire-and-forget: the bool result of the threaded transmit is not returned to the caller.
        /// </summary>
        private void TransimtUserInfoAsync(string szUserInfoHttpRequest, int nRetries)
        {
            transInfo ti = new transInfo();

            ti.szUserInfoHttpRequest = szUserInfoHttpRequest;
            ti.nRetries = nRetries;
            
            Thread newThread = new Thread(new ParameterizedThreadStart(TransimtUserInfo));
            newThread.Start(ti);
        }

        /// <summary>
        /// Bundles both arguments into the single object that ParameterizedThreadStart accepts.
        /// </summary>
        private struct transInfo
        {
            public string szUserInfoHttpRequest;
            public int nRetries;
        };

        private void TransimtUserInfo(object ti)
        {
            // Clamps the count so zero or a negative value still makes one attempt.
            int n = Math.Max(1, ((transInfo)ti).nRetries);
            string szUserInfoHttpRequest = ((transInfo)ti).szUserInfoHttpRequest;
            TransimtUserInfo(szUserInfoHttpRequest, n);
        }


        /// <summary>
        /// Tries up to nRetries times and stops at the first success; with nRetries of 0 nothing is
        /// sent, so the request is simply written back to the registry.
        /// </summary>
        private bool TransimtUserInfo(string szUserInfoHttpRequest, int nRetries)
        {
            bool bRes = false;

            for (int i = 0; i < nRetries; i++)
            {
                if (TransmitWebRequest(szUserInfoHttpRequest) == true)
                {
                    bRes = true;
                    break;
                }
            }

            if (bRes == true)
            {
                AppReg.Instance.TrialUserDetails = "Done";
                m_bIsTrialSendInfoDone = true;
            }
            else
            {
                AppReg.Instance.TrialUserDetails = szUserInfoHttpRequest;
            }

            return bRes;
        }

        #region ValidationInfo

        /// <summary>
        /// Carries the raw form inputs in and the per-field validity flags out.
        /// </summary>
        public class ValidationInfo
        {
            public string _szName;
            public bool _bNameValid;
            public string _szEmail;
            public bool _bEmailValid;
            public string _szCountry;
            public bool _bCountryValid;

            public ValidationInfo()
            {
                _szName = string.Empty; _bNameValid = false;
                _szEmail = string.Empty; _bEmailValid = false;
                _szCountry = string.Empty; _bCountryValid = false;
            }
        }
        #endregion
             
        public bool ValidateUserDataInfo(ref ValidationInfo vInfo)
        {
            vInfo._bNameValid = false;
            vInfo._bEmailValid = false;
            vInfo._bCountryValid = false;

            {   // validate USER NAME
                if (vInfo._szName.Trim().Length > 0)
                {
                    vInfo._bNameValid = true;
                }
            }
            {   // validate USER EMAIL
                string szEmail;

                szEmail = vInfo._szEmail.Trim();
                if ((szEmail.Length > 0) && (szEmail.Contains("@")))
                {
                    string[] two = szEmail.Split(new string[] { "@" }, System.StringSplitOptions.RemoveEmptyEntries);
                    if (two.Length >= 2)
                    {
                        vInfo._bEmailValid = true;
                    }
                }
            }
            {   // validate COUNTRY
                string szCountry = vInfo._szCountry.Trim();
                // A country is accepted if it is non-blank after trimming and contains no '<'.
                if ((szCountry.Length > 0) && (!szCountry.Contains("<")))
                {
                    vInfo._bCountryValid = true;
                }
            }

            return (vInfo._bNameValid && vInfo._bEmailValid && vInfo._bCountryValid);
        }

        /// <summary>
        /// Values are appended exactly as given, with no encoding step, after the configured base
        /// URL.
        /// </summary>
        private string ComposeUserInfoHttpRequest(string userName, string userEmail, string userCountry, string productVersion)
        {
            string szUserInfoHttpRequest;

            szUserInfoHttpRequest = AppConfig.urlCorpDir_trialSendInfoUrl +
                "name=" + userName +
                "&email=" + userEmail +
                "&country=" + userCountry +
                "&version=" + productVersion;

            return szUserInfoHttpRequest;
        }

        /// <summary>
        /// The full request string serves both as the URL and, in UTF-8, as the POST body. Any
        /// exception is logged and returns false; a response obtained without throwing counts as
        /// success.
        /// </summary>
        private bool TransmitWebRequest(string szHttpRequest)
        {
            bool bRes = false;

            try
            {
                WebRequest request = WebRequest.Create(szHttpRequest);
                request.Method = "POST";

                byte[] byteArray = StrToByteArray(szHttpRequest);
                // ContentLength is set to the byte count before the request stream is opened and
                // written.
                request.ContentLength = byteArray.Length;
                Stream datastream = request.GetRequestStream();
                datastream.Write(byteArray, 0, byteArray.Length);
                datastream.Close();

                WebResponse response = request.GetResponse();
                response.Close();

                bRes = true;

            }
            catch (Exception ex)
            {
                AppLogger.LogMsgInfo1("SendWebRequest Exception:" + ex.Message.ToString());
                bRes = false;
            }

            return bRes;
        }

        /// <summary>
        /// Encodes with a fresh UTF8Encoding; GetBytes adds no byte-order mark.
        /// </summary>
        public static byte[] StrToByteArray(string str)
        {
            System.Text.UTF8Encoding encoding = new System.Text.UTF8Encoding();
            return encoding.GetBytes(str);
        }
    }
}
