using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace RennoRen.Tests
{
    /// <summary>A real server from Debian's packages, started on 127.0.0.1 at a free port.</summary>
    public sealed class LocalServer : IDisposable
    {
        /// <summary>
        /// The port is chosen before the process starts so it can be substituted for {port}.
        /// </summary>
        public readonly int Port = FreePort();
        private readonly Process process;

        public LocalServer(string program, string arguments)
        {
            // Both output streams are redirected and read asynchronously, so a full pipe cannot
            // block the server.
            process = Process.Start(new ProcessStartInfo(program, arguments.Replace("{port}", Port.ToString()))
            { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true });
            process.BeginErrorReadLine();
            process.BeginOutputReadLine();
            // The loop tries up to 100 times, 100 ms apart (about 10 seconds). The first
            // connection that succeeds is closed and the constructor returns.
            for (int i = 0; i < 100; i++)
            {
                try { new TcpClient("127.0.0.1", Port).Close(); return; }
                catch (SocketException) { Thread.Sleep(100); }
            }
            throw new Exception(program + " did not start");
        }

        public static int FreePort()
        {
            // Port 0 makes the system pick a free port, and stopping the listener releases it for
            // the server.
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public void Dispose()
        {
            // Kill errors, for example from a process that has already exited, are ignored.
            try { process.Kill(); } catch { }
        }
    }

    /// <summary>
    /// A small JSON endpoint: it answers each request with the next status of its list (200 once the
    /// list is used up) and a JSON body that tells what it received.
    /// </summary>
    public sealed class JsonEndpoint : IDisposable
    {
        public readonly string Url;
        public readonly Queue<int> Statuses = new Queue<int>();
        public readonly List<string> Received = new List<string>();
        private readonly HttpListener listener = new HttpListener();

        public JsonEndpoint()
        {
            Url = "http://127.0.0.1:" + LocalServer.FreePort() + "/api/";
            listener.Prefixes.Add(Url);
            listener.Start();
            // A background thread does not keep the test process alive after the run.
            new Thread(Serve) { IsBackground = true }.Start();
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                // GetContext throws once Dispose closes the listener, which ends the loop.
                try { context = listener.GetContext(); } catch { return; }
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                // Tests read Received and fill Statuses from other threads, so both are locked.
                lock (Received)
                    Received.Add(context.Request.HttpMethod + " " + context.Request.ContentType + "\n" + body);
                int status = 200;
                lock (Statuses)
                    if (Statuses.Count > 0)
                        status = Statuses.Dequeue();
                // length is the body's character count, so a GET reports 0.
                string reply = status == 200
                    ? "{\"result\":{\"method\":\"" + context.Request.HttpMethod + "\",\"length\":" + body.Length + "}}"
                    : "{\"error\":\"status " + status + "\"}";
                byte[] data = Encoding.UTF8.GetBytes(reply);
                context.Response.StatusCode = status;
                context.Response.ContentType = "application/json";
                context.Response.ContentLength64 = data.Length;
                context.Response.OutputStream.Write(data, 0, data.Length);
                context.Response.Close();
            }
        }

        public void Dispose()
        {
            listener.Close();
        }
    }
}
