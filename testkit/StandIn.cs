using System;
using System.Diagnostics;
using System.IO;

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
}
