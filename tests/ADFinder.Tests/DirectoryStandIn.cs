/*
 * Runs an LDAP directory for the length of one test. The constructor runs stubs/ldap/start.sh with
 * an LDIF file and a port, and Dispose runs stop.sh with the same port; either throws when its
 * script exits nonzero. In between, Ldap runs ldap-utils tools against that port, and Domain gives
 * the domain string the sync expects. RepoFile finds files in the repository by walking up from
 * the test binaries to the folder that holds ADFinder.sln.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace ADFinder.Tests
{
    /// <summary>
    /// Starts the directory stand-in (stubs/ldap) for a test from an LDIF file and stops it at the
    /// end. The port is ADFINDER_TEST_LDAP_PORT, 3390 when unset.
    /// </summary>
    internal sealed class DirectoryStandIn : IDisposable
    {
        public readonly int Port;

        public DirectoryStandIn(string ldifFile)
        {
            string port = Environment.GetEnvironmentVariable("ADFINDER_TEST_LDAP_PORT");
            Port = string.IsNullOrEmpty(port) ? 3390 : int.Parse(port);
            // If start.sh fails, the constructor throws and no object exists for a using block to
            // dispose, so stop.sh does not run for that port.
            Run("start.sh", "\"" + ldifFile + "\" " + Port);
        }

        /// <summary>The sync's domain setting for this directory.</summary>
        public string Domain
        {
            get { return "127.0.0.1:" + Port + "/dc=corp,dc=example"; }
        }

        public static string RepoFile(string relativePath)
        {
            DirectoryInfo dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            // Checks the starting folder first and then each parent in turn, so the nearest folder
            // holding ADFinder.sln becomes the base for relativePath.
            while (!File.Exists(Path.Combine(dir.FullName, "ADFinder.sln")))
                dir = dir.Parent;
            return Path.Combine(dir.FullName, relativePath);
        }

        /// <summary>Runs an ldap-utils command against the stand-in and returns what it printed.</summary>
        public string Ldap(string tool, string arguments, string input = null)
        {
            // -x asks for a simple bind, and the URL pins the tool to this port; the caller's
            // arguments follow as given, such as the search base and filter.
            ProcessStartInfo psi = new ProcessStartInfo(tool, "-x -H ldap://127.0.0.1:" + Port + "/ " + arguments);
            psi.UseShellExecute = false;
            psi.RedirectStandardOutput = true;
            // Stdin is redirected only when input is given. Closing it after writing ends the
            // input, so a tool that reads LDIF from stdin can finish.
            psi.RedirectStandardInput = input != null;
            using (Process p = Process.Start(psi))
            {
                if (input != null)
                {
                    p.StandardInput.Write(input);
                    p.StandardInput.Close();
                }
                // The whole output is read before WaitForExit, so the child cannot stall on a full
                // output pipe while the test waits for it to exit.
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output;
            }
        }

        private void Run(string script, string arguments)
        {
            // The script path is quoted so that a repository path with spaces stays one argument;
            // the caller must quote its own arguments, as the constructor does for the LDIF path.
            ProcessStartInfo psi = new ProcessStartInfo("sh", "\"" + RepoFile("stubs/ldap/" + script) + "\" " + arguments);
            psi.UseShellExecute = false;
            using (Process p = Process.Start(psi))
            {
                // There is no time limit: a script that never exits blocks the test here.
                p.WaitForExit();
                if (p.ExitCode != 0)
                    throw new InvalidOperationException(script + " failed with exit code " + p.ExitCode);
            }
        }

        public void Dispose()
        {
            // A failing stop.sh makes Dispose throw, which surfaces at the end of the caller's
            // using block.
            Run("stop.sh", Port.ToString());
        }
    }
}
