/*
 * Tests JMT_Code through its service class, its order-file handler, its log method and two forms,
 * reading and setting its private statics by reflection. JMTFixture gives the whole class one
 * temporary root holding Prog with jms.ini and Posts.dat, and points HOME at a new folder. Forms
 * are queued to one shared STA thread, and OnForm blocks the test until its script has run there,
 * rethrowing any failure. The server works on other threads, so results are polled with Wait.For.
 * Mode, ServerDown and the registry key are shared across tests, so each test sets what it relies
 * on.
 */
using System;
using System.IO;
using System.Net;
using System.Reflection;
using System.Threading;
using System.ServiceProcess;
using System.Windows.Forms;
using Microsoft.Win32;
using ServiceHost;
using TestKit;
using Xunit;

namespace JMT.Tests
{
    /// <summary>A test root for JMT (Prog with jms.ini) and a home folder for the shell32 stand-in.</summary>
    public sealed class JMTFixture
    {
        /// <summary>
        /// Made once per class fixture, so every test in JMTTests shares this root and its jms.ini.
        /// </summary>
        public readonly string Root = StandIn.NewFolder("jmt-root");
        public readonly string CopyPath;

        public JMTFixture()
        {
            string home = StandIn.NewFolder("jmt-home");
            // HOME is set for the whole process, and its Desktop folder is made ahead of the
            // tests.
            Environment.SetEnvironmentVariable("HOME", home);
            Directory.CreateDirectory(Path.Combine(home, "Desktop"));
            // CopyPath is only named here; the ManInstall test creates and deletes it.
            CopyPath = Path.Combine(Root, "Stick");
            Directory.CreateDirectory(Path.Combine(Root, "Prog"));
            File.WriteAllText(Path.Combine(Root, "Prog/Posts.dat"), "posts");
            // Starts every test class with PostCount=1 until a test calls Prepare itself.
            Prepare(1);
        }

        /// <summary>Writes jms.ini with the given PostCount, and takes the copy of Prog away from Work.</summary>
        public void Prepare(int postCount)
        {
            // For Prepare(3) the file holds "PostCount=3", which PostCount() later reads back from
            // JMT_Code once the server has loaded it.
            File.WriteAllText(Path.Combine(Root, "Prog/jms.ini"),
                "[NornedexSettings]\r\nSerialNr=S-1001\r\nPassword=secret\r\nPostCount=" + postCount + "\r\n[CopySettings]\r\nCopyPath=" + CopyPath + "\r\n");
            // With Work/Posts.dat gone, its reappearance shows that a start copied Prog to Work
            // again.
            File.Delete(Path.Combine(Root, "Work/Posts.dat"));
        }
    }

    public class JMTTests : IClassFixture<JMTFixture>
    {
        private readonly JMTFixture jmt;

        public JMTTests(JMTFixture fixture)
        {
            jmt = fixture;
        }

        /// <summary>
        /// The static initializer starts the UI thread once for all tests in the class.
        /// </summary>
        private static readonly System.Collections.Concurrent.BlockingCollection<Action> uiWork = StartUiThread();

        /// <summary>One STA thread runs every form of these tests: Mono's timers tick on the first UI thread only.</summary>
        private static System.Collections.Concurrent.BlockingCollection<Action> StartUiThread()
        {
            var work = new System.Collections.Concurrent.BlockingCollection<Action>();
            // GetConsumingEnumerable blocks until work is added and runs actions one at a time in
            // order; IsBackground keeps it from holding the test process open.
            Thread thread = new Thread(() => { foreach (Action action in work.GetConsumingEnumerable()) action(); }) { IsBackground = true };
            // Windows Forms expects an STA thread.
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            return work;
        }

        /// <summary>Shows a form as Application.Run would, and runs the script on it.</summary>
        private static void OnForm(Func<Form> create, Action<Form, Action> script)
        {
            // The failure is written on the UI thread and read only after done is set, which
            // orders the two.
            Exception failure = null;
            ManualResetEvent done = new ManualResetEvent(false);
            uiWork.Add(() =>
            {
                try
                {
                    Form form = create();
                    form.Show();
                    // Eight rounds of DoEvents with 50 ms sleeps give about 400 ms of message
                    // pumping, enough for Load and at least one 250 ms timer tick; scripts call it
                    // again after clicks.
                    Action pump = () => { for (int i = 0; i < 8; i++) { Application.DoEvents(); Thread.Sleep(50); } };
                    pump();
                    script(form, pump);
                    // Close raises FormClosing, so a Start-mode panel stops its server here.
                    form.Close();
                    form.Dispose();
                }
                catch (Exception ex)
                {
                    // Caught so the UI thread survives to run later tests, and done.Set is still
                    // reached.
                    failure = ex;
                }
                done.Set();
            });
            done.WaitOne();
            if (failure != null)
                throw new Exception("the form failed", failure);
        }

        private static T Find<T>(Form form, string name) where T : Control
        {
            // Searches nested controls too; a missing name throws from [0] and fails the test.
            return (T)form.Controls.Find(name, true)[0];
        }

        private static int PostCount()
        {
            // Reads the private static PostCount and unboxes it.
            return (int)typeof(JMT_Code).GetField("PostCount", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
        }

        [Fact]
        public void ServiceStartCopiesProgToWorkReadsPostCountAndStops()
        {
            jmt.Prepare(2);
            // ServiceManager.Start also writes PathNornedexRoot to the registry before OnStart.
            ServiceBase service = ServiceManager.Start(typeof(JMTService), jmt.Root);
            Assert.True(Wait.For(() => File.Exists(Path.Combine(jmt.Root, "Work/Posts.dat"))));
            Assert.True(Wait.For(() => PostCount() == 2));
            Assert.False(JMT_Code.ServerDown);

            // The order file is taken away and each of its orders is done: STOP, then START reads jms.ini again.
            jmt.Prepare(4);
            string orders = Path.Combine(jmt.Root, "Prog/JMT.cmd");
            File.WriteAllText(orders, "STOP\r\nSTART\r\n");
            MethodInfo obey = typeof(JMT_Code).GetMethod("OnCommandFileCreated", BindingFlags.NonPublic | BindingFlags.Static);
            // The handler is invoked on a task with a null sender, so the test can watch its
            // effects while it runs; it need only finish within 30 s of the service stopping.
            System.Threading.Tasks.Task obeying = System.Threading.Tasks.Task.Run(() => obey.Invoke(null, new object[] { null, EventArgs.Empty }));
            // PostCount 4 proves START read the jms.ini that Prepare(4) wrote, and Posts.dat
            // proves a fresh copy, as Prepare deleted it.
            Assert.True(Wait.For(() => PostCount() == 4 && File.Exists(Path.Combine(jmt.Root, "Work/Posts.dat"))));
            Assert.False(File.Exists(orders));
            Assert.False(JMT_Code.ServerDown);

            ServiceManager.Stop(service);
            Assert.True(obeying.Wait(30000));
            Assert.True(Wait.For(() => JMT_Code.ServerDown));
            Assert.False(JMT_Code.ServerRunning);
        }

        [Fact]
        public void LoggedEventsReachTheLogPage()
        {
            string state = StandIn.NewFolder("jmt-page");
            StandIn.MakeCertificates(state, "-");
            FieldInfo serialNr = typeof(JMT_Code).GetField("SerialNr", BindingFlags.NonPublic | BindingFlags.Static);
            FieldInfo password = typeof(JMT_Code).GetField("Password", BindingFlags.NonPublic | BindingFlags.Static);
            MethodInfo log = typeof(JMT_Code).GetMethod("Nornedex360Log", BindingFlags.NonPublic | BindingFlags.Static);
            // Restored in the finally block so later tests see these statics and the proxy
            // unchanged.
            object[] saved = { serialNr.GetValue(null), password.GetValue(null), JMT_Code.ServerShuttingDown, WebRequest.DefaultWebProxy };
            using (StandIn page = new StandIn("servicepage.py", state, state, state, Path.Combine(state, "server.pem"), Path.Combine(state, "server.key")))
            {
                try
                {
                    serialNr.SetValue(null, "S-1001");
                    // The + and & check that the password reaches the page unchanged through form
                    // encoding.
                    password.SetValue(null, "se+cr&t");
                    JMT_Code.ServerShuttingDown = false;
                    // Every web request goes through the page's port, whatever host it names.
                    WebRequest.DefaultWebProxy = new WebProxy("127.0.0.1", page.Port);
                    log.Invoke(null, new object[] { "JMS & JMH + restarted" });
                    // A page without __EVENTVALIDATION takes the message too.
                    File.WriteAllText(Path.Combine(state, "novalidation"), "");
                    log.Invoke(null, new object[] { "no validation" });
                }
                finally
                {
                    serialNr.SetValue(null, saved[0]);
                    password.SetValue(null, saved[1]);
                    JMT_Code.ServerShuttingDown = (bool)saved[2];
                    WebRequest.DefaultWebProxy = (IWebProxy)saved[3];
                }
            }
            // The page writes each post it receives to posts.log; both messages must appear, with
            // boxCMD ERROR for the first.
            string posts = File.ReadAllText(Path.Combine(state, "posts.log"));
            Assert.Contains("\"boxPassword\": \"se+cr&t\", \"boxCMD\": \"ERROR\", \"boxMessage\": \"JMS & JMH + restarted\"", posts);
            Assert.Contains("\"boxMessage\": \"no validation\"", posts);
        }

        [Fact]
        public void ManInstallShowsAndSwitchesTheDesktopMode()
        {
            // Mono "0" starts the form with no desktop mode installed.
            Registry.LocalMachine.CreateSubKey(@"Software\Solvetra\JMS").SetValue("Mono", "0");
            Directory.CreateDirectory(jmt.CopyPath);
            JMTInstall.PathNornedexRoot = jmt.Root + "/";
            OnForm(() => new ManInstall(), (form, pump) =>
            {
                // No mode installed: every group may be chosen.
                Assert.False(Find<CheckBox>(form, "chkMono").Checked);
                Assert.True(Find<GroupBox>(form, "grpBoxService").Enabled && Find<GroupBox>(form, "grpBoxLogon").Enabled);
                Assert.True(Find<Button>(form, "btnMonoInstall").Enabled);
                Assert.True(Find<Button>(form, "btnUSBStick").Enabled);

                // PerformClick runs the handler; pump lets the form refresh before the asserts.
                Find<Button>(form, "btnMonoInstall").PerformClick();
                pump();
                Assert.Equal("1", Registry.LocalMachine.OpenSubKey(@"Software\Solvetra\JMS").GetValue("Mono"));
                Assert.True(Find<CheckBox>(form, "chkMono").Checked);
                Assert.False(Find<GroupBox>(form, "grpBoxService").Enabled || Find<GroupBox>(form, "grpBoxLogon").Enabled);
                Assert.True(Find<Button>(form, "btnMonoStart").Enabled && Find<Button>(form, "btnMonoRemove").Enabled);
                Assert.False(Find<Button>(form, "btnMonoInstall").Enabled);

                Find<Button>(form, "btnMonoRemove").PerformClick();
                // btnUSBStick follows CopyPath: enabled while it exists, disabled once it is
                // deleted and the form refreshes.
                Directory.Delete(jmt.CopyPath);
                pump();
                Assert.Equal("0", Registry.LocalMachine.OpenSubKey(@"Software\Solvetra\JMS").GetValue("Mono"));
                Assert.False(Find<CheckBox>(form, "chkMono").Checked);
                Assert.True(Find<GroupBox>(form, "grpBoxService").Enabled);
                Assert.False(Find<Button>(form, "btnUSBStick").Enabled);
            });
        }

        [Fact]
        public void ControlPanelInStartModeRunsTheServerUntilItCloses()
        {
            // The panel's JMT_Code finds the root through this key, as ServiceManager sets it in
            // the service test.
            Registry.LocalMachine.CreateSubKey(@"Software\Solvetra\JMS").SetValue("PathNornedexRoot", jmt.Root);
            jmt.Prepare(3);
            // Set before the form loads so Load starts the server; it stays "Start" for later
            // tests.
            JMTControlPanel.Mode = "Start";
            OnForm(() => new JMTControlPanel(), (form, pump) =>
            {
                Assert.Equal("Solvetra Server", form.Text);
                Assert.True(Wait.For(() => PostCount() == 3 && File.Exists(Path.Combine(jmt.Root, "Work/Posts.dat"))));
                pump();
                // The copy is done yet ServerRunning is still false while ServerDown is false, so
                // the label reads "Starting".
                Assert.Equal("Starting", Find<Label>(form, "lblServerState").Text);
            });
            // OnForm closed the form, which stopped the server.
            Assert.True(Wait.For(() => JMT_Code.ServerDown));
        }
    }
}
