using System;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace TestKit
{
    /// <summary>Starts a stand-in of stubs/ on 127.0.0.1 and reads the port it listens on.</summary>
    public sealed class StandIn : IDisposable
    {
        public readonly int Port;
        private readonly Process process;

        public StandIn(string script, params string[] args)
        {
            ProcessStartInfo info = new ProcessStartInfo("/usr/bin/python3") { UseShellExecute = false, RedirectStandardOutput = true };
            info.Arguments = Quote(Path.Combine(Top, "stubs", script));
            foreach (string arg in args)
                info.Arguments += " " + Quote(arg);
            process = Process.Start(info);
            Port = int.Parse(process.StandardOutput.ReadLine());
        }

        /// <summary>The checkout's top folder, the one that holds Backend.slnx.</summary>
        public static string Top
        {
            get
            {
                string folder = AppDomain.CurrentDomain.BaseDirectory;
                while (!File.Exists(Path.Combine(folder, "Backend.slnx")))
                    folder = Path.GetDirectoryName(folder);
                return folder;
            }
        }

        /// <summary>
        /// Runs make-test-certs.sh for the folder. Mono keeps its trust store in the home folder it
        /// started with, so the script gets that one even where a test has changed HOME.
        /// </summary>
        public static void MakeCertificates(string folder, string password)
        {
            ProcessStartInfo info = new ProcessStartInfo("bash", Quote(Path.Combine(Top, "testkit", "make-test-certs.sh")) + " " + Quote(folder) + " " + Quote(password)) { UseShellExecute = false };
            info.EnvironmentVariables["HOME"] = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
            Process.Start(info).WaitForExit();
        }

        public static string NewFolder(string name)
        {
            string folder = Path.Combine(Path.GetTempPath(), name + "-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        private static string Quote(string arg)
        {
            return "\"" + arg.Replace("\"", "\\\"") + "\"";
        }

        public void Dispose()
        {
            try { process.Kill(); } catch { }
        }
    }

    public static class Wait
    {
        /// <summary>Waits up to the given time for the condition, and gives its last value.</summary>
        public static bool For(Func<bool> condition, int seconds = 30)
        {
            for (int i = 0; i < seconds * 10 && !condition(); i++)
                Thread.Sleep(100);
            return condition();
        }
    }
}
