/*
 * Tests the trial features. These cover TrialSendInfo's rules for the user-details form, the
 * background sending of a stored request to a local HttpListener, and TrialTimer's period check
 * against a file of serialized first-start data. NextStart clears TrialSendInfo's singleton so
 * that a call acts like a new program start. Reusing TrialSendInfo.Instance keeps the same object,
 * and with it the hourly limit between sends. Receiver records each HTTP request as method, path
 * with query, and body, and answers with the status the test sets.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.Serialization.Formatters.Binary;
using ADFinder.AppForm;
using ADFinder.SrlzTimerDataProvider;
using Xunit;

namespace ADFinder.Tests
{
    public class TrialTests
    {
        /// <summary>
        /// This query is appended to the trial address. The space in the name later shows up
        /// URL-encoded in the received request.
        /// </summary>
        private const string Details = "name=Jane Tester&email=jane@corp.example&country=Germany&version=1.0";

        [Fact]
        public void TheUserDetailsRulesAcceptAFilledFormAndRejectEachBadField()
        {
            // An empty result means all three fields passed.
            Assert.Equal("", Rejected("Jane Tester", "jane@corp.example", "Germany"));
            Assert.Equal("name", Rejected("  ", "jane@corp.example", "Germany"));
            // Each rejected email is empty, has no @, has nothing on one side of the @, or has
            // only spaces around it.
            foreach (string email in new[] { "", "jane", "@corp.example", "jane@", " @ " })
                Assert.Equal("email", Rejected("Jane Tester", email, "Germany"));
            // The country box starts with "<Select Country> ", which counts as missing.
            foreach (string country in new[] { "", "<Select Country> " })
                Assert.Equal("country", Rejected("Jane Tester", "jane@corp.example", country));
        }

        [Fact]
        public void AStoredRequestIsResentInTheBackgroundAtMostHourlyUntilDone()
        {
            // The test project's App.config points the address at the listener below.
            Assert.Equal("http://127.0.0.1:18931/trial/userinfo?", AppConfig.urlCorpDir_trialSendInfoUrl);
            // The stored request is the full address followed by the details.
            string request = AppConfig.urlCorpDir_trialSendInfoUrl + Details;
            AppReg reg = TestEnv.FreshAppReg();
            reg.TrialUserDetails = request;

            using (Receiver site = new Receiver("http://127.0.0.1:18931/"))
            {
                // The first send receives a 500, which must leave the request stored.
                site.Status = 500;
                NextStart().SendUserInfo(false);
                // Sending happens in the background, so the test waits up to 5 s for the site to
                // see one request.
                Assert.True(MainWindowTests.PumpUntil(() => site.Count == 1, 5000));
                // Within the hour a further call sends nothing, and the request stays stored.
                TrialSendInfo.Instance.SendUserInfo(false);
                // False here means no second request arrived within 1 s.
                Assert.False(MainWindowTests.PumpUntil(() => site.Count > 1, 1000));
                Assert.Equal(request, reg.TrialUserDetails);

                site.Status = 200;
                // A new instance counts as a new start, so the stored request is sent again
                // despite the hour. The 200 answer then turns the stored text into "Done".
                NextStart().SendUserInfo(false);
                Assert.True(MainWindowTests.PumpUntil(() => reg.TrialUserDetails == "Done", 5000));
                // The request arrives as a POST with the details in the query, and "Jane Tester"
                // is encoded as Jane%20Tester.
                Assert.StartsWith("POST /trial/userinfo?name=Jane%20Tester&email=jane@corp.example&country=Germany", site.Last);
            }
        }

        [Fact]
        public void ASendToAPortWhereNothingListensKeepsTheRequestForTheRetry()
        {
            AppReg reg = TestEnv.FreshAppReg();
            // FreePort returns a port it has just released, so nothing listens there.
            string request = "http://127.0.0.1:" + FreePort() + "/trial/userinfo?" + Details;
            // The non-public overload is picked by its (string, int) parameters, and 2 is passed
            // as the int.
            MethodInfo send = typeof(TrialSendInfo).GetMethod("TransimtUserInfo",
                BindingFlags.NonPublic | BindingFlags.Instance, null, new[] { typeof(string), typeof(int) }, null);

            // The send must report failure and leave the request stored for a later retry.
            Assert.False((bool)send.Invoke(NextStart(), new object[] { request, 2 }));
            Assert.Equal(request, reg.TrialUserDetails);
        }

        [Fact]
        public void TheTrialTimerLetsAStartInsideThePeriodThroughAndStopsOneAfterIt()
        {
            // A unique temp file keeps this test's trial data apart from any other.
            string file = Path.Combine(Path.GetTempPath(), "TrialTimer-" + Guid.NewGuid().ToString("N") + ".dat");
            try
            {
                // The first start writes the file; 29 days on is still inside the period.
                new TrialTimer(file).CheckTrialPeriod();
                Assert.True(File.Exists(file));
                // Back-dating the first start by 29 days passes, while 31 days (below) fails.
                WriteFirstStart(file, DateTime.Now.AddDays(-29));
                new TrialTimer(file).CheckTrialPeriod();
                Assert.False(AppUnhandledException.TrialExpeired);

                WriteFirstStart(file, DateTime.Now.AddDays(-31));
                // Past the period, the check throws ApplicationException and sets the static
                // TrialExpeired flag.
                Assert.Throws<ApplicationException>(() => new TrialTimer(file).CheckTrialPeriod());
                Assert.True(AppUnhandledException.TrialExpeired);
            }
            finally
            {
                // The flag is static, so it is reset here to keep later tests from seeing an
                // expired trial.
                AppUnhandledException.TrialExpeired = false;
                File.Delete(file);
            }
        }

        /// <summary>The fields that TrialSendInfo's rules reject, by name.</summary>
        private static string Rejected(string name, string email, string country)
        {
            TrialSendInfo.ValidationInfo info = new TrialSendInfo.ValidationInfo();
            info._szName = name;
            info._szEmail = email;
            info._szCountry = country;
            // The info is passed by ref so the rules can set a flag per field. The result joins
            // the names of the failed fields; for example, a bad email alone gives "email".
            bool valid = TrialSendInfo.Instance.ValidateUserDataInfo(ref info);
            string rejected = (info._bNameValid ? "" : "name") + (info._bEmailValid ? "" : "email")
                + (info._bCountryValid ? "" : "country");
            // The overall result must be true exactly when no field failed.
            Assert.Equal(rejected.Length == 0, valid);
            return rejected;
        }

        /// <summary>A new TrialSendInfo, as the next start makes: a stored request is due at once.</summary>
        private static TrialSendInfo NextStart()
        {
            // Clearing refTrialSendUserInfo makes Instance build a new object.
            TestEnv.SetStatic(typeof(TrialSendInfo), "refTrialSendUserInfo", null);
            return TrialSendInfo.Instance;
        }

        internal static void WriteFirstStart(string file, DateTime firstStart)
        {
            // The data is serialized with BinaryFormatter so that TrialTimer sees the chosen
            // first-start time.
            TrialTimerData data = new TrialTimerData();
            data.FirstStart = firstStart;
            using (FileStream fs = File.Create(file))
                new BinaryFormatter().Serialize(fs, data);
        }

        private static int FreePort()
        {
            // Port 0 makes the system pick a free port, which is read and then released.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        /// <summary>The web site: records each request and answers it with Status.</summary>
        private sealed class Receiver : IDisposable
        {
            private readonly HttpListener m_listener = new HttpListener();
            private readonly List<string> m_requests = new List<string>();
            /// <summary>
            /// Status is volatile because the listener callback reads it on another thread while
            /// the test changes it.
            /// </summary>
            public volatile int Status = 200;

            public Receiver(string prefix)
            {
                m_listener.Prefixes.Add(prefix);
                m_listener.Start();
                // This starts a chain of asynchronous accepts, in which each OnRequest begins the
                // next one.
                m_listener.BeginGetContext(OnRequest, null);
            }

            public int Count
            {
                get { lock (m_requests) return m_requests.Count; }
            }

            public string Last
            {
                // Last is read under the same lock that OnRequest takes when adding.
                get { lock (m_requests) return m_requests[m_requests.Count - 1]; }
            }

            private void OnRequest(IAsyncResult result)
            {
                HttpListenerContext context;
                try
                {
                    // EndGetContext throws once Dispose has closed the listener, which ends the
                    // chain.
                    context = m_listener.EndGetContext(result);
                }
                catch (Exception)
                {
                    return; // closed
                }
                // The next accept is begun before this request is handled, so a request arriving
                // meanwhile is still taken.
                m_listener.BeginGetContext(OnRequest, null);
                string body;
                using (StreamReader reader = new StreamReader(context.Request.InputStream))
                    body = reader.ReadToEnd();
                // The answer uses whatever Status holds when the request is handled.
                context.Response.StatusCode = Status;
                context.Response.Close();
                // The request is recorded only after the response is closed. A sender may
                // therefore see its answer before Count rises, which is why the tests poll Count.
                lock (m_requests)
                    m_requests.Add(context.Request.HttpMethod + " " + context.Request.Url.PathAndQuery + " " + body);
            }

            public void Dispose()
            {
                // Closing the listener ends the pending accept, and its callback returns without
                // recording anything.
                m_listener.Close();
            }
        }
    }
}
