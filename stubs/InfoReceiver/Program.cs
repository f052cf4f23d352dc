// Stand-in for the product web site that receives the trial user details (the POST to
// urlCorpDir_trialSendInfoUrl). Listens on 127.0.0.1 only, appends each request it receives
// (method, path, query and body) to a file and answers 200. Runs until killed.
// Usage: mono InfoReceiver.exe [port] [log file]  (defaults: 8931, requests.log next to the exe)
using System;
using System.IO;
using System.Net;
using System.Text;

namespace InfoReceiver
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8931;
            string log = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "requests.log");

            HttpListener listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("Listening on http://127.0.0.1:" + port + "/, recording to " + log);

            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                HttpListenerRequest request = context.Request;
                string body;
                using (StreamReader reader = new StreamReader(request.InputStream, Encoding.UTF8))
                    body = reader.ReadToEnd();

                string entry = DateTime.Now.ToString("s") + " " + request.HttpMethod + " " + request.Url.AbsolutePath
                    + " query=" + request.Url.Query + " body=" + body + Environment.NewLine;
                File.AppendAllText(log, entry);
                Console.Write(entry);

                byte[] answer = Encoding.UTF8.GetBytes("OK");
                context.Response.StatusCode = 200;
                context.Response.ContentLength64 = answer.Length;
                context.Response.OutputStream.Write(answer, 0, answer.Length);
                context.Response.Close();
            }
        }
    }
}
