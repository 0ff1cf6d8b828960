/*
 * Tests run JMR's service end to end against a page process that logs each post. The fixture
 * builds one root with Prog, JMT/Bin and Spool/Temp and writes jms.ini with a serial number,
 * password and proxy settings that point at that process. It starts JMRService once through
 * ServiceManager for the whole class. The tests read the page's posts.log and the files that
 * appear under the root, and they reach JMR_Code's private static heartbeat method and fields by
 * reflection. Marker files in the page's folder change how the page answers for a single call, and
 * each is deleted in a finally block so later calls get the normal answer.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using System.Threading.Tasks;
using JMR;
using ServiceHost;
using TestKit;
using Xunit;

namespace JMR.Tests
{
    /// <summary>
    /// JMR's service, started once through JMRService by the stand-in service host, with a test
    /// root and the service page stand-in; JMR_Code's state is static, so one start serves all.
    /// </summary>
    public sealed class JMRFixture : IDisposable
    {
        /// <summary>
        /// The service's root, the page's working folder (its log and marker files) and the files
        /// the page sends are kept in separate folders.
        /// </summary>
        public readonly string Root = StandIn.NewFolder("jmr-root");
        public readonly string State = StandIn.NewFolder("jmr-page");
        public readonly string Payload = StandIn.NewFolder("jmr-payload");
        public readonly string Setup;
        public readonly StandIn Page;
        public readonly ServiceBase Service;
        public readonly bool FlagSeen;

        public JMRFixture()
        {
            // This is the file the page serves for a JMSUPDATE command; the update test compares
            // its content with the downloaded copy.
            Setup = Path.Combine(State, "setup.bin");
            File.WriteAllText(Setup, "setup program");
            File.WriteAllText(Path.Combine(Payload, "hello.txt"), "Hello from the page");
            File.WriteAllText(Path.Combine(Payload, "about.txt"), "A second file, sent first, as the page sends its files by name.");
            // The name steps up one folder, so the start test can check that no file sent by the
            // page is written outside Prog.
            File.WriteAllText(Path.Combine(Payload, "..\\evil.txt"), "outside Prog");
            StandIn.MakeCertificates(State, "-");
            Page = new StandIn("servicepage.py", State, Payload, Setup, Path.Combine(State, "server.pem"), Path.Combine(State, "server.key"));
            // Setting http_proxy sends the service's default web requests to the page process.
            Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" + Page.Port + "/");

            foreach (string folder in new[] { "Prog", "JMT/Bin", "Spool/Temp" })
                Directory.CreateDirectory(Path.Combine(Root, folder));
            File.WriteAllText(Path.Combine(Root, "JMT/Bin/JMT.exe"), "jmt");
            // ProxyPort is also the page's port, so the ini proxy on its own reaches the page when
            // the default proxy is cleared later.
            File.WriteAllText(Path.Combine(Root, "Prog/jms.ini"),
                "[NornedexSettings]\r\nSerialNr=S-1001\r\nPassword=se+cr&t=1\r\nProxyServer=127.0.0.1\r\nProxyPort=" + Page.Port + "\r\n");

            // The heartbeat writes jmrHB.FLG at once; the watchdog takes it away when it starts.
            Task<ServiceBase> start = Task.Run(() => ServiceManager.Start(typeof(JMRService), Root));
            // Start runs on another task while this loop checks every 20 ms, because the heartbeat
            // flag appears and is removed again during start; the |= keeps one sighting true.
            while (!start.IsCompleted)
            {
                FlagSeen |= File.Exists(Path.Combine(Root, "Prog/jmrHB.FLG"));
                Thread.Sleep(20);
            }
            // Result rethrows, wrapped, any exception that Start threw.
            Service = start.Result;
        }

        public void Dispose()
        {
            // Only the page process is disposed here; the service is stopped only by
            // StopShutsTheServiceDown.
            Page.Dispose();
        }
    }

    public class JMRServiceTests : IClassFixture<JMRFixture>
    {
        private readonly JMRFixture jmr;

        public JMRServiceTests(JMRFixture fixture)
        {
            jmr = fixture;
        }

        [Fact]
        public void StartPostsTheHeartbeatAndStoresThePayloadInProg()
        {
            string log = Path.Combine(jmr.State, "posts.log");
            Assert.True(Wait.For(() => File.Exists(log)));
            // The first logged post is the heartbeat sent during start.
            string post = File.ReadLines(log).First();
            string host = Dns.GetHostName();
            string addresses = string.Concat(Dns.GetHostEntry(host).AddressList
                .Where(a => a.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork).Select(a => "|" + a));
            Assert.Contains("\"boxCMD\": \"JMRHB\"", post);
            Assert.Contains("\"boxSerialNr\": \"S-1001\"", post);
            Assert.Contains("\"boxPassword\": \"se+cr&t=1\"", post);
            Assert.Contains("\"boxMessage\": \"" + host + addresses + "\"", post);
            Assert.True(jmr.FlagSeen);

            Assert.True(Wait.For(() => File.Exists(Path.Combine(jmr.Root, "Prog/hello.txt"))));
            Assert.Equal("Hello from the page", File.ReadAllText(Path.Combine(jmr.Root, "Prog/hello.txt")));
            // The name with a parent step must not end up in the root beside Prog, while the
            // ordinary files do reach Prog.
            Assert.False(File.Exists(Path.Combine(jmr.Root, "evil.txt")));
            Assert.True(File.Exists(Path.Combine(jmr.Root, "Prog/about.txt")));
        }

        private static void Heartbeat(string message)
        {
            // Any exception in the heartbeat comes back wrapped in a TargetInvocationException.
            typeof(JMR_Code).GetMethod("Nornedex360JmrHB", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { message });
        }

        [Fact]
        public void HeartbeatWithoutEventValidationAndThroughTheIniProxyAlone()
        {
            string log = Path.Combine(jmr.State, "posts.log"), novalidation = Path.Combine(jmr.State, "novalidation");
            // The page process reads whether this file exists during the call; the finally block
            // removes it so other calls are answered normally.
            File.WriteAllText(novalidation, "");
            try
            {
                Heartbeat("no validation");
            }
            finally
            {
                File.Delete(novalidation);
            }
            Assert.Contains("\"boxMessage\": \"no validation\"", File.ReadAllText(log));

            IWebProxy proxy = WebRequest.DefaultWebProxy;
            // An empty WebProxy makes default requests go direct, so only the proxy from jms.ini
            // can reach the page.
            WebRequest.DefaultWebProxy = new WebProxy();
            try
            {
                Heartbeat("ini proxy");
            }
            finally
            {
                WebRequest.DefaultWebProxy = proxy;
            }
            Assert.Contains("\"boxMessage\": \"ini proxy\"", File.ReadAllText(log));
        }

        [Fact]
        public void ServerErrorIsLoggedToJmrErrLog()
        {
            string fail = Path.Combine(jmr.State, "fail");
            // With this file present the page answers with an error that the service writes to
            // jmrErr.log, as the "500" check shows.
            File.WriteAllText(fail, "");
            try
            {
                Heartbeat("test");
            }
            finally
            {
                File.Delete(fail);
            }
            string errors = Path.Combine(jmr.Root, "Prog/jmrErr.log");
            Assert.Contains("500", File.ReadAllText(errors));

            // A proxy port that is no number is logged as well.
            FieldInfo port = typeof(JMR_Code).GetField("ProxyPort", BindingFlags.NonPublic | BindingFlags.Static);
            // ProxyPort is a shared static, so its value is saved and restored in finally. The log
            // is deleted first so that its existence afterwards proves the empty port was logged.
            object saved = port.GetValue(null);
            File.Delete(errors);
            port.SetValue(null, "");
            try
            {
                Heartbeat("test");
            }
            finally
            {
                port.SetValue(null, saved);
            }
            Assert.True(File.Exists(errors));
        }

        [Fact]
        public void JmsUpdateBacksUpIntoLastGoodAndDownloadsTheSetup()
        {
            // The service picks up this command file, backs Prog and JMT up into LastGood,
            // downloads the setup into Spool/Temp and deletes the command file.
            File.WriteAllText(Path.Combine(jmr.Root, "Prog/JMR.cmd"), "JMSUPDATE\r\n");
            string setup = Path.Combine(jmr.Root, "Spool/Temp/setup-jms-exe.exe");
            // The length check waits until the download has content, not only until the file has
            // been created.
            Assert.True(Wait.For(() => File.Exists(setup) && new FileInfo(setup).Length > 0));
            Assert.Equal("setup program", File.ReadAllText(setup));
            Assert.True(File.Exists(Path.Combine(jmr.Root, "LastGood/Prog/jms.ini")));
            Assert.True(File.Exists(Path.Combine(jmr.Root, "LastGood/JMT/Bin/JMT.exe")));
            Assert.False(File.Exists(Path.Combine(jmr.Root, "Prog/JMR.cmd")));
        }

        [Fact]
        public void StopShutsTheServiceDown()
        {
            // After this stop JMR_Code's static state reports shutting down, and the fixture does
            // not start the service again.
            ServiceManager.Stop(jmr.Service);
            Assert.True((bool)typeof(JMR_Code).GetField("ServerShuttingDown", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null));
        }
    }
}
