/*
 * Keeps a service and its companion processes alive, reports a heartbeat to a web form, and
 * carries out orders dropped into a command file. OnStart must run first: it fixes the install
 * paths and reads the serial number, password and proxy from an ini file into static fields that
 * every other method reads. It then starts two background threads and a FileSystemWatcher. The
 * heartbeat thread posts the host name and IPv4 addresses each minute, writes a flag file on
 * success and may save files sent back into Prog. The checker thread uses that flag, a JMR-new.exe
 * file and the JMT service state to decide on restarts. Orders in Prog\JMR.cmd run an update with
 * rollback, a JMT restart or a reboot, and OnStop ends both thread loops through a shared flag.
 */
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceProcess;
using System.Threading;
using Microsoft.Win32;
using System.Net;
using System;
using System.Text;

namespace JMR
{
    /// <summary>
    /// All state is static, so the two threads and the watcher callback share it. The paths are
    /// filled in once, by OnStart.
    /// </summary>
    public class JMR_Code 
    {
        /// <summary>
        /// Read from the NornedexSettings section of jms.ini and sent URL-encoded in the heartbeat
        /// form.
        /// </summary>
        private static string     SerialNr, Password;
        /// <summary>
        /// A proxy is used only when ProxyServer is non-empty. ProxyPort goes through
        /// Convert.ToInt32, so a non-numeric port throws inside the callers' try blocks.
        /// </summary>
        private static string     ProxyServer, ProxyPort;
        /// <summary>
        /// Every path ends in a backslash, because OnStart builds them by appending folder names to
        /// a root that it forces to end with one.
        /// </summary>
        private static string     PathNornedexRoot, PathProg, PathJmtBin, PathTempRoot, PathWork;
        private static IniFile    ini;

        /// <summary>
        /// One shared watcher. Its Filter also marks it as configured: the default "*.*" has length
        /// 3 and "JMR.cmd" has length 7, so the setup in OnStart runs only once even if OnStart is
        /// called again.
        /// </summary>
        private static FileSystemWatcher fileWatcher        = new FileSystemWatcher();
        /// <summary>
        /// Set only by OnStop. Both loops test it at the top of each pass, so they end within about
        /// one minute of sleep.
        /// </summary>
        private static bool              ServerShuttingDown = false;

        /// <summary>
        /// Thin wrappers over user32 window lookup and messaging. Each send is skipped when the
        /// window handle is not positive.
        /// </summary>
        public class MessageHelper 
        {
            /// <summary>
            /// Must keep the Win32 COPYDATASTRUCT field order. lpData is marshalled as an ANSI
            /// string, so cbData has to count ANSI bytes and not chars.
            /// </summary>
            public struct COPYDATASTRUCT
            {
                public System.IntPtr dwData;
                public int       cbData;

                [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)]
                public string lpData;
            }

            /// <summary>
            /// Standard Windows message numbers. WM_COPYDATA carries a COPYDATASTRUCT in lParam.
            /// </summary>
            public const int WM_USER     = 1024; 
            public const int WM_COPYDATA = 74;

            [System.Runtime.InteropServices.DllImport("User32.dll")]
            static extern int RegisterWindowMessage(string lpString);
            [System.Runtime.InteropServices.DllImport("User32.dll")]
            public static extern int FindWindow(string lpClassName, string lpWindowName);
            [System.Runtime.InteropServices.DllImport("User32.dll")]
            public static extern int GetParent(int hWnd);
            [System.Runtime.InteropServices.DllImport("User32.dll")]
            public static extern int GetWindow(int hWnd, uint uCmd);
            [System.Runtime.InteropServices.DllImport("user32.dll")]
            public static extern uint GetWindowThreadProcessId(int hWnd, out uint lpdwProcessId);

            //   LParam may be a pointer to a structure
            [System.Runtime.InteropServices.DllImport("User32.dll")]
            public static extern 
                int SendMessage(int hWnd, int Msg, int wParam, ref COPYDATASTRUCT lParam);
            [System.Runtime.InteropServices.DllImport("User32.dll")]
            public static extern 
                int PostMessage(int hWnd, int Msg, int wParam, ref COPYDATASTRUCT lParam);

            //   LParam may be an int value
            [System.Runtime.InteropServices.DllImport("User32.dll")]
            public static extern 
                int SendMessage(int hWnd, int Msg, int wParam, int lParam);
            [System.Runtime.InteropServices.DllImport("User32.dll")]
            public static extern 
                int PostMessage(int hWnd, int Msg, int wParam, int lParam);

            [System.Runtime.InteropServices.DllImport("User32.dll")]
            public static extern bool SetForegroundWindow(int hWnd);
            [System.Runtime.InteropServices.DllImport("user32.dll")]
            public static extern bool ShowWindow(int hWnd, int nCmdShow);
            [System.Runtime.InteropServices.DllImport("user32.dll")]
            public static extern int GetWindowText(int hWnd, StringBuilder text, int count);
            /// <summary>
            /// The result of the target window arrives in the out parameter, and the return value
            /// only tells whether the call completed before the timeout.
            /// </summary>
            [System.Runtime.InteropServices.DllImport("user32.dll", SetLastError=true, CharSet=System.Runtime.InteropServices.CharSet.Auto)]
            public static extern int SendMessageTimeout(int windowHandle, int Msg, int wParam, int lParam, int flags, uint timeout, out int result);

            public bool bringAppToFront(int hWnd) 
            {
                return SetForegroundWindow(hWnd);
            }

            /// <summary>
            /// Returns the result of the receiving window, or 0 when hWnd is 0 or negative, for
            /// example when getWindowId found no window.
            /// </summary>
            public int sendWindowsStringMessage(int hWnd, int wParam, string msg) 
            {
                int result = 0;

                //   findout the size of the string and work out the bytes used
                if (hWnd > 0) 
                {
                    // Encoding.Default is the system ANSI code page, which matches the LPStr
                    // marshalling. The +1 below counts the terminating null: "ABC" is 3 bytes, so
                    // cbData is 4.
                    int msgLen = Encoding.Default.GetBytes(msg).Length;

                    //   Create structure
                    COPYDATASTRUCT cds;
                    cds.dwData = (System.IntPtr) 100;
                    cds.lpData = msg;
                    cds.cbData = msgLen+1;

                    //   Sends string
                    result = SendMessage(hWnd, WM_COPYDATA, wParam, ref cds);
                }

                return result;
            }

            public int sendWindowsMessage(int hWnd, int Msg, int wParam, int lParam) 
            {
                int result = 0;

                if (hWnd > 0) 
                {
                    result = SendMessage(hWnd, Msg, wParam, lParam);
                }

                return result;
            }

            /// <summary>
            /// FindWindow returns 0 when no window matches, and the send methods treat 0 as nothing
            /// to send to.
            /// </summary>
            public int getWindowId(string className, string windowName) 
            {
                return FindWindow(className, windowName);
            }
        }

        /// <summary>
        /// Starts the heartbeat thread first and the checker thread 5 s later, then arms the
        /// command-file watcher.
        /// </summary>
        public void OnStart() 
        {

            //   Set these paths if not already set.
            if (PathNornedexRoot == null || PathNornedexRoot.Length == 0)
            {
                // CreateSubKey opens the key, or creates it when it is absent. A missing value
                // gives null, which falls through to the executable-path fallback below.
                PathNornedexRoot = (string) Registry.LocalMachine.CreateSubKey(
                        @"Software\Solvetra\JMS", RegistryKeyPermissionCheck.ReadSubTree).GetValue("PathNornedexRoot");

                if (PathNornedexRoot == null || PathNornedexRoot.Length == 0)
                {
                    // Keeps the part of the executable path before the last "\JMT\", including its
                    // backslash. For example, C:\X\JMT\Bin\jmr.exe gives k = 4 and the root
                    // "C:\X\". When there is no match the root is a fixed folder.
                    string p = System.Windows.Forms.Application.ExecutablePath;
                    int k = p.ToUpper().LastIndexOf("\\JMT\\");
                    if (k > 0)
                        PathNornedexRoot = p.Substring(0, k+1);
                    else
                        PathNornedexRoot = "c:\\Solvetra";
                }

                // Forces a trailing backslash, so that the folder concatenations below form valid
                // paths.
                if (PathNornedexRoot.Substring(PathNornedexRoot.Length-1) != "\\")
                    PathNornedexRoot += "\\";

                PathProg    = PathNornedexRoot + "Prog\\";
                PathJmtBin  = PathNornedexRoot + "JMT\\Bin\\";
                PathTempRoot = PathNornedexRoot + "Spool\\Temp\\";
                PathWork = PathNornedexRoot + "Work\\";
            }

            // IniReadValue returns "" for a missing key or file. An absent ProxyServer is
            // therefore empty, not null, and turns the proxy off.
            ini          = new IniFile(PathNornedexRoot + "prog\\jms.ini");
            SerialNr     = ini.IniReadValue("NornedexSettings", "SerialNr");
            Password     = ini.IniReadValue("NornedexSettings", "Password");
            ProxyServer  = ini.IniReadValue("NornedexSettings", "ProxyServer");
            ProxyPort    = ini.IniReadValue("NornedexSettings", "ProxyPort");

            // Background threads do not keep the process alive once the service host ends.
            thdJMR              = new Thread(new ThreadStart(JMRRun));
            thdJMR.Name         = "Watch if all processes are alive";
            thdJMR.IsBackground = true;
            thdJMR.Start();

            // The checker starts later, so the first heartbeat can write JMRHB.FLG before the
            // first check looks for it.
            Thread.Sleep(5000);

            thdJMRc             = new Thread(new ThreadStart(JMRRunChecks));
            thdJMRc.Name        = "Watch if JMR works";
            thdJMRc.IsBackground = true;
            thdJMRc.Start();

            // Discards a stale command file from before start without running it. Only files
            // written after this point raise events.
            if (fileWatcher.Filter.Length < 6) 
            {
                if (File.Exists(PathProg + "JMR.cmd"))
                    File.Delete(PathProg + "JMR.cmd");

                fileWatcher.Path    = PathProg;
                fileWatcher.Filter  = "JMR.cmd";
                // Created, Changed and Renamed all go to one handler, and a single write can raise
                // several of them. The handler deletes the file after reading it, so the later
                // events fail to open it and return.
                fileWatcher.NotifyFilter = NotifyFilters.LastWrite | NotifyFilters.FileName | NotifyFilters.DirectoryName;
                fileWatcher.Created += OnCommandFileCreated;
                fileWatcher.Changed += OnCommandFileCreated;
                fileWatcher.Renamed += OnCommandFileCreated;
                fileWatcher.EnableRaisingEvents = true;
            }
        }

        /// <summary>
        /// Only raises the flag. The threads stop at their next loop check, and the watcher stays
        /// enabled.
        /// </summary>
        public void OnStop() 
        {
            ServerShuttingDown = true;
        }

        private const int WM_CLOSE = 16;

        private static void JMRRun ()
        {
            while (!ServerShuttingDown) 
            {
                string hostAndAddresses = Dns.GetHostName();
                IPAddress[] addrs   = Dns.GetHostEntry(hostAndAddresses).AddressList;
                int i;
                for (i=0; i < addrs.Length; i++)
                {
                    if (addrs[i].AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                        hostAndAddresses += "|" + addrs[i].ToString();
                }
                Nornedex360JmrHB(hostAndAddresses);
                Thread.Sleep(60000);
            }
        }
        private static Thread thdJMR;
        /// <summary>
        /// iJmrHB counts minutes since the heartbeat flag was last seen. A flag resets it to 0 and
        /// is deleted, and the count then climbs by one each pass. At 30 passes without a flag, and
        /// again at 90, 150 and so on, RestartJMR runs. The JMT service check runs only when
        /// iMinutes is 3, 6 and so on up to 30, which is ten times after the thread starts.
        /// </summary>
        private static void JMRRunChecks() 
        {
            int iJmrHB, iMinutes=0;

            iJmrHB = 0;
            while (!ServerShuttingDown)
            {
                if (File.Exists(PathProg + "JMRHB.FLG"))
                    iJmrHB = 0;
                // True only in the pass that just reset the counter, so a present flag is
                // consumed. With no flag, 0 % 60 is not 30, so the first pass never restarts.
                if (iJmrHB == 0 && File.Exists(PathProg + "JMRHB.FLG"))
                    File.Delete(PathProg + "JMRHB.FLG");
                else if ((iJmrHB % 60) == 30)
                    RestartJMR();
                iJmrHB ++;

                Thread.Sleep(60000);
                iMinutes++;
                // Removes the batch file that RestartJMR left behind, one minute after it was
                // launched.
                string s = PathJmtBin + "JMRRstrt.bat";
                if (File.Exists(s))
                    File.Delete(s);
                // While JMR-new.exe exists, a restart batch is launched every minute. The batch
                // itself deletes that file once it has copied it.
                if (File.Exists(PathJmtBin + "JMR-new.exe")) 
                {
                    // restart this program
                    RestartJMR();
                }
                // Skips the service check unless iMinutes is a multiple of 3 and at most 30.
                if (iMinutes > 30 || (iMinutes % 3) != 0)
                    continue;

                ServiceController sc = null;
                try 
                {
                    // Creating the controller does not check that the service exists. Reading
                    // ServiceName or Status throws when there is no JMT service, and the catch
                    // turns that into a skipped check.
                    sc = new System.ServiceProcess.ServiceController("JMT");
                    string runningServiceName = sc.ServiceName;
                    if(sc.Status.Equals(ServiceControllerStatus.Stopped)) 
                    {
                        sc.Start();
                    }
                }
                catch  
                {
                    // Processor or service not found
                }
            }
        }

        private static Thread thdJMRc;

        /// <summary>
        /// When a LastGood folder exists but any of JMT.OK, JMS.OK, JMH.OK or JAMACON.SER is
        /// missing, the current install is not snapshotted and the old snapshot is kept. Otherwise
        /// Prog and JMT replace LastGood\Prog and LastGood\JMT, and FailedUpdate is removed. It
        /// returns true on every path that does not throw.
        /// </summary>
        private static bool BackupLastGoodConfig()
        {
            if (Directory.Exists(PathNornedexRoot + "LastGood")) 
            {
                if (!File.Exists(PathProg + "JMT.OK") || !File.Exists(PathProg + "JMS.OK")
                        || !File.Exists(PathProg + "JMH.OK") || !File.Exists(PathProg + "JAMACON.SER"))
                    return true;        //  Something wrong with old version
            }

            // The old copies are deleted first, so files that no longer exist in the install do
            // not linger in the snapshot, because DirectoryCopy only adds and overwrites.
            if (Directory.Exists(PathNornedexRoot + "LastGood\\Prog"))
                Directory.Delete(PathNornedexRoot + "LastGood\\Prog", true);
            if (Directory.Exists(PathNornedexRoot + "LastGood\\JMT"))
                Directory.Delete(PathNornedexRoot + "LastGood\\JMT", true);

            DirectoryCopy(PathProg,               PathNornedexRoot + "LastGood\\Prog", true);
            DirectoryCopy(PathNornedexRoot + "JMT",   PathNornedexRoot + "LastGood\\JMT", true);

            if (Directory.Exists(PathNornedexRoot + "FailedUpdate"))
                Directory.Delete(PathNornedexRoot + "FailedUpdate", true);

            return true;
        }
        /// <summary>
        /// Finds out how JMT runs and stops it, downloads the installer and runs it silently, then
        /// clears the marker files and restarts JMT. It waits up to 180 s for the markers to come
        /// back. If they do not, the install goes to FailedUpdate and LastGood is restored. It
        /// returns false when the download leaves no file or the restore fails, and true otherwise.
        /// </summary>
        private static bool UpdateJMSFull()
        {
            int i;
            bool     isMono  = false;
            bool     jmtIsUp = false;
            bool     jmtIsOn = false;
            bool     jmtIsService = false;

            ServiceController sc   = null;
            string runningServiceName = "";
            try 
            {
                // ServiceName throws when no service named JMT exists, which leaves jmtIsService
                // false.
                sc                      = new System.ServiceProcess.ServiceController("JMT");
                runningServiceName      = sc.ServiceName;
                jmtIsService            = true;
            }
            catch 
            {
                //  Processor or service not found
            }

            // Without a service, a running JMT process is asked to end by writing WM_ENDSESSION
            // into JMT.CMD. When no such process runs, the Mono registry value decides whether the
            // install is restarted through JMT.CMD later.
            if (!jmtIsService) 
            {
                //   JMT is not running as service (e.g. is_mono)
                if (System.Diagnostics.Process.GetProcessesByName("JMT").Count() > 0) 
                {
                    jmtIsOn = true;
                    jmtIsUp = true;
                    if (File.Exists(PathNornedexRoot + "WaitRestartJMT.flg"))
                        File.Delete(PathNornedexRoot + "WaitRestartJMT.flg");
                    StreamWriter fl         = new StreamWriter(PathProg + "JMT.CMD");
                    fl.Write("WM_ENDSESSION");
                    fl.Close();
                } 
                else if((string) Registry.LocalMachine.CreateSubKey(@"Software\Solvetra\JMS", RegistryKeyPermissionCheck.ReadWriteSubTree).GetValue("Mono", "0") == "1")
                    isMono          = true;
            } 
            else 
            {
                //  JMT is running as service

                if(sc.Status.Equals(ServiceControllerStatus.Running)) 
                {
                    jmtIsUp = true;
                    sc.Stop();
                }
            }


            try 
            {
                // The old installer is removed first, so the File.Exists check after the download
                // reflects only this download.
                if (File.Exists(PathTempRoot + "setup-jms-exe.exe"))
                    File.Delete(PathTempRoot + "setup-jms-exe.exe");

                WebClient myWebClient = new WebClient();
                if (ProxyServer.Length > 0)
                    myWebClient.Proxy = new WebProxy(ProxyServer, Convert.ToInt32(ProxyPort));
                // An exception here, or anywhere in this try, is swallowed. Execution then
                // continues with the marker cleanup below, so JMT is still restarted and checked
                // as it would be after an install.
                myWebClient.DownloadFile("https://updates.example", PathTempRoot + "setup-jms-exe.exe");

                // No file arrived: JMT is put back as it was and the update reports failure.
                if (!File.Exists(PathTempRoot + "setup-jms-exe.exe"))
                {
                    if (jmtIsService) 
                    {
                        if (jmtIsUp)
                            sc.Start();
                    } 
                    else
                    {
                        if (jmtIsOn && File.Exists(PathNornedexRoot + "WaitRestartJMT.flg"))
                            File.Delete(PathNornedexRoot + "WaitRestartJMT.flg");
                    }
                    return false;
                }

                // Polls once a second for up to 60 s for every JMT process to exit. If i reaches
                // 60, JMT is still running, so the installer is skipped but the restart steps
                // still follow.
                for (i = 0; i < 60; i++) 
                {
                    Thread.Sleep(1000);
                    if (System.Diagnostics.Process.GetProcessesByName("JMT").Count() == 0)
                        break;
                }

                if (i < 60)
                {
                    // Run setup-jms-exe.exe
                    Process procSet = new Process();
                    procSet.StartInfo.FileName = PathTempRoot + "setup-jms-exe.exe";
                    // Waits up to 120 s for the installer to exit and deletes it once it has. If
                    // it is still running after that, the code goes on anyway.
                    procSet.StartInfo.Arguments = "/silent /NORESTART";
                    procSet.Start();
                    // and wait for it up to two minutes
                    for (i=0; i<120; i++) 
                    {
                        Thread.Sleep(1000);
                        if (!procSet.HasExited)
                            continue;
                        if (File.Exists(PathTempRoot + "setup-jms-exe.exe"))
                            File.Delete(PathTempRoot + "setup-jms-exe.exe");
                        break;
                    }
                }
                // A mono install is restarted by writing RESTART into JMT.CMD, and success is
                // reported without waiting for any marker file.
                if (isMono) 
                {
                    string fn;
                    fn = PathProg + "JMT.CMD";
                    if (File.Exists(fn))
                        File.Delete(fn);
                    File.WriteAllText(fn, "RESTART");
                    return true;
                }
            }  
            catch  
            {
                // Processor or service not found
            }

            // The markers are removed, so the wait below counts only markers written again by the
            // freshly started components.
            if (File.Exists(PathProg + "JMT.OK"))
                File.Delete(PathProg + "JMT.OK");
            if (File.Exists(PathProg + "JMS.OK"))
                File.Delete(PathProg + "JMS.OK");
            if (File.Exists(PathProg + "JMH.OK"))
                File.Delete(PathProg + "JMH.OK");
            if (File.Exists(PathProg + "JMC.OK"))
                File.Delete(PathProg + "JMC.OK");
            if (File.Exists(PathProg + "JAMACON.SER"))
                File.Delete(PathProg + "JAMACON.SER");

            // JMT was not running before the update, so it is left stopped and the update counts
            // as done.
            if (!jmtIsUp) 
            {
                return true;
            }

            if (jmtIsService) 
            {
                sc.Start();
            } 
            else 
            {
                // Without a service, it waits in stages: up to 60 s for a JMT process, then 60 s
                // for JMS, 120 s for JMH and 60 s for JMC. Each stage runs only if the one before
                // saw its process, so the worst case is about 300 s.
                if (File.Exists(PathNornedexRoot + "WaitRestartJMT.flg"))
                    File.Delete(PathNornedexRoot + "WaitRestartJMT.flg");
                for (i = 0; i < 60; i++)
                {
                    Thread.Sleep(1000);
                    if (System.Diagnostics.Process.GetProcessesByName("JMT").Count() > 0)
                        break;
                }
                if (i < 60) 
                {
                    for (i = 0; i < 60; i++) 
                    {
                        Thread.Sleep(1000);
                        if (System.Diagnostics.Process.GetProcessesByName("JMS").Count() > 0)
                            break;
                    }
                    if (i < 60) 
                    {
                        for (i = 0; i < 120; i++) 
                        {
                            Thread.Sleep(1000);
                            if (System.Diagnostics.Process.GetProcessesByName("JMH").Count() > 0)
                                break;
                        }
                        if (i < 120) 
                        {
                            for (i = 0; i < 60; i++) 
                            {
                                    Thread.Sleep(1000);
                                    if (System.Diagnostics.Process.GetProcessesByName("JMC").Count() > 0)
                                        break;
                            }
                        }
                    }
                }   
            }
            // Success needs JMT.OK, JMS.OK, JMH.OK and JAMACON.SER within 180 s. JMC.OK is not
            // part of this test.
            for (i = 0; i < 180; i++) 
            {
                Thread.Sleep(1000);
                if (File.Exists(PathProg + "JMT.OK") && File.Exists(PathProg + "JMS.OK") && File.Exists(PathProg + "JMH.OK")
                        && File.Exists(PathProg + "JAMACON.SER")) 
                {
                    if (File.Exists(PathNornedexRoot + "WaitRestartJMT.bat"))
                        File.Delete(PathNornedexRoot + "WaitRestartJMT.bat");
                    return true;
                }
            }

            // The markers did not all appear, so JMT is stopped again before the rollback.
            if (File.Exists(PathNornedexRoot + "WaitRestartJMT.bat"))
                File.Delete(PathNornedexRoot + "WaitRestartJMT.bat");
            if (jmtIsService) 
            {
                // A new controller reads the current status, not values cached in the earlier
                // object.
                sc = new ServiceController("JMT");
                if(sc.Status.Equals(ServiceControllerStatus.Running)) 
                {
                    sc.Stop();
                }
            } 
            else if (jmtIsOn) 
            {
                StreamWriter fl         = new StreamWriter(PathProg + "JMT.CMD");
                fl.Write("WM_ENDSESSION");
                fl.Close();
            }

            try 
            {
                // The restore runs only if JMT exits within 120 s. Otherwise the method falls
                // through and returns false.
                for (i = 0; i < 120; i++) 
                {
                    // Wait for JMT.exe to stop
                    Thread.Sleep(1000);
                    if (System.Diagnostics.Process.GetProcessesByName("JMT").Count() == 0)
                        break;
                }
                if (i < 120) 
                {
                    // Do a restore
                    if (Directory.Exists(PathNornedexRoot + "FailedUpdate"))
                        Directory.Delete(PathNornedexRoot + "FailedUpdate", true);
                    // The failed install is kept in FailedUpdate, then LastGood is copied over
                    // Prog and JMT. The copy only overwrites, so files that the update added stay
                    // in place.
                    Directory.CreateDirectory(PathNornedexRoot + "FailedUpdate");
                    DirectoryCopy(PathNornedexRoot + "Prog", PathNornedexRoot + "FailedUpdate\\Prog", true);
                    DirectoryCopy(PathNornedexRoot + "JMT",  PathNornedexRoot + "FailedUpdate\\JMT",  true);
                    DirectoryCopy(PathNornedexRoot + "LastGood\\Prog", PathProg, true);
                    DirectoryCopy(PathNornedexRoot + "LastGood\\JMT",  PathNornedexRoot + "JMT",  true);

                    //  Check and delete old OK and SER files
                    if (File.Exists(PathProg + "JMT.OK"))
                        File.Delete(PathProg + "JMT.OK");
                    if (File.Exists(PathProg + "JMS.OK"))
                        File.Delete(PathProg + "JMS.OK");
                    if (File.Exists(PathProg + "JMH.OK"))
                        File.Delete(PathProg + "JMH.OK");
                    if (File.Exists(PathProg + "JMC.OK"))
                        File.Delete(PathProg + "JMC.OK");
                    if (File.Exists(PathProg + "JAMACON.SER"))
                        File.Delete(PathProg + "JAMACON.SER");
                    // JMT is started again, and the restore counts as recovered when all four
                    // markers appear within 300 s.
                    if (jmtIsService) 
                    {
                        sc.Start();
                    } 
                    else 
                    {
                        if (File.Exists(PathNornedexRoot + "WaitRestartJMT.flg"))
                            File.Delete(PathNornedexRoot + "WaitRestartJMT.flg");
                    }
                    for (i = 0; i < 300; i++) 
                    {
                        Thread.Sleep(1000);
                        if (File.Exists(PathProg + "JMT.OK") && File.Exists(PathProg + "JMS.OK") && File.Exists(PathProg + "JMH.OK")
                                && File.Exists(PathProg + "JAMACON.SER"))
                            break;
                    }
                    if (File.Exists(PathNornedexRoot + "WaitRestartJMT.bat"))
                        File.Delete(PathNornedexRoot + "WaitRestartJMT.bat");
                    if (i < 300)
                        return true;    // successfull recovered
                }
            }  
            catch  
            {
                // whatever went wrong
            }

            return false;
        }

        /// <summary>
        /// Copies sourceDirName into destDirName recursively, overwriting files that already exist.
        /// A missing source does nothing. An error on one file or subfolder is swallowed, so the
        /// rest is still copied.
        /// </summary>
        private static void DirectoryCopy(string sourceDirName, string destDirName, bool copySubDirs)
        {
            DirectoryInfo dir       = new DirectoryInfo(sourceDirName);

            if (!dir.Exists)
                return;

            // Get the subdirectories for the specified directory.
            DirectoryInfo[] dirs    = dir.GetDirectories();

            // If the destination directory doesn't exist, create it.
            if (!Directory.Exists(destDirName))
                Directory.CreateDirectory(destDirName);

            // Get the files in the directory and copy them to the new location.
            FileInfo[] files = dir.GetFiles();
            foreach (FileInfo file in files)
                try 
                {
                    string temppath = System.IO.Path.Combine(destDirName, file.Name);
                    file.CopyTo(temppath, true);
                } 
                catch {}

            // If copying subdirectories, copy them and their contents to new location.
            if (copySubDirs) 
            {
                foreach (DirectoryInfo subdir in dirs)
                    try 
                    {
                        string temppath = System.IO.Path.Combine(destDirName, subdir.Name);
                        DirectoryCopy(subdir.FullName, temppath, copySubDirs);
                    } 
                    catch {}
            }
        }

        /// <summary>
        /// Reads the whole command file and deletes it. If the read fails, for example because a
        /// writer still holds it or an earlier event already removed it, the handler returns. Each
        /// line's first word is an order; the rest of the line is ignored. For example,
        /// "JMSUPDATE\r\nreboot\r\n" runs JmsUpdate and then RebootComputer. Orders run one after
        /// another on the watcher thread, and unknown words are skipped.
        /// </summary>
        private static void OnCommandFileCreated (Object sender, EventArgs e) 
        {
            string orders; 
            int i;
            try 
            {
                StreamReader sr = new StreamReader(PathProg + "JMR.cmd");
                orders          = sr.ReadToEnd();
                sr.Close();
                File.Delete(PathProg + "JMR.cmd");
            }  
            catch  
            {
                return;
            }

            // Stops when fewer than 4 chars remain, so a short trailing fragment is dropped.
            while (orders.Length > 3) 
            {
                // The word ends at the first space, or else at CR, or else at LF, or else at the
                // end of the text. It is upper-cased, so orders ignore case.
                i               = orders.IndexOf(' ');
                if (i < 0)
                    i           = orders.IndexOf('\r');
                if (i < 0)
                    i           = orders.IndexOf('\n');
                if (i < 0)
                    i           = orders.Length;
                string order    = orders.Substring(0, i).ToUpper();
                // Moves to the end of the current line, so any arguments after the word are
                // discarded.
                i               = orders.IndexOf('\r');
                if (i < 0)
                    i           = orders.IndexOf('\n');
                if (i < 0)
                    i           = orders.Length;
                // Skips every control char (below ' '), including CR, LF and blank lines, up to
                // the start of the next order.
                while (i < orders.Length) 
                {
                    if (orders[i] >= ' ')
                        break;
                    i           ++;
                }
                orders          = orders.Substring(i);

                // Perform the order
                if (order.CompareTo("JMSUPDATE") == 0) 
                {
                    JmsUpdate();
                } 
                else if (order.CompareTo("REBOOT") == 0) 
                {
                    RebootComputer();
                } 
                else if (order.CompareTo("JMSRESTART") == 0) 
                {
                    JmsRestart();
                }
            }
        } // End of OnCommandFileCreated

        /// <summary>
        /// The snapshot is taken before updating, so LastGood holds the install that last passed
        /// the marker check. Both return values are ignored.
        /// </summary>
        private static void JmsUpdate()
        {
            // Save current install
            BackupLastGoodConfig();

            // Refresh installation
            UpdateJMSFull();
        }
        /// <summary>
        /// Without a JMT service, and when a particular shortcut is missing from the all-users
        /// Startup folder, it runs jmt.exe --install and waits up to 60 s. With the service, it
        /// stops JMT if it is running, polls every second for up to 120 s for Stopped, and then
        /// starts it.
        /// </summary>
        private static void JmsRestart() 
        {
            int i;
            // The constructor does not touch the service manager. The ServiceName read below is
            // what throws when JMT does not exist.
            ServiceController sc = new ServiceController("JMT");
            string runningServiceName = "";
            bool jmtIsService = false;
            try 
            {
                runningServiceName  = sc.ServiceName;
                jmtIsService        = true;
            }
            catch 
            {
                //  Processor or service not found
            }

            if (!jmtIsService) 
            {
                if (!File.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup)
                        + "\\Solvetra Server.lnk")) 
                {
                    Process p = new Process();
                    p.StartInfo.FileName = PathJmtBin + "jmt.exe";
                    p.StartInfo.WorkingDirectory = PathJmtBin;
                    p.StartInfo.Arguments = "--install";
                    p.Start();
                    p.WaitForExit(60000);
                }
            } 
            else 
            {
                if (sc.Status.Equals(ServiceControllerStatus.Running))
                    sc.Stop();
                try 
                {
                    for (i = 0; i < 120; i++) 
                    {
                        Thread.Sleep(1000);
                        // A new controller each second gives fresh status instead of cached
                        // values.
                        sc       = new ServiceController("JMT");
                        if (sc.Status.Equals(ServiceControllerStatus.Stopped))
                            break;
                    }
                    if (i < 120) 
                        sc.Start();
                } 
                catch  
                {
                    // Processor or service not found
                }
            }
        }
        /// <summary>
        /// Well-known shutdown.exe switches: -g restarts and relaunches registered applications, -f
        /// forces applications to close, and -t 20 waits 20 seconds. The call returns at once.
        /// </summary>
        private static void RebootComputer() 
        {
            Process.Start("shutdown.exe", "-g -f -t 20");
        }

        /// <summary>
        /// Writes a batch file that stops the JMR service and waits about 5 s (ping -n 6 sends six
        /// echoes one second apart). It then copies jmr-new.exe over jmr.exe, deletes the new file
        /// and starts the service again. The working directory is PathJmtBin, so those relative
        /// names resolve there. The batch runs hidden through the shell, and a failure to launch it
        /// is ignored.
        /// </summary>
        private static void RestartJMR() 
        {
            // Make de batch file
            string batch = "net stop JMR\r\n";
            batch        += "ping -n 6 127.0.0.1 >nul\r\n";
            batch        += "copy jmr-new.exe jmr.exe /Y\r\n";
            batch        += "del jmr-new.exe\r\n";
            batch        += "net start JMR\r\n";

            string s = PathJmtBin + "JMRRstrt.bat";
            if (File.Exists(s))
                File.Delete(s);
            File.WriteAllText(s, batch);
            Process prcBatch = new Process();
            prcBatch.StartInfo.FileName = s;
            prcBatch.StartInfo.WorkingDirectory = PathJmtBin;
            prcBatch.StartInfo.UseShellExecute = true;
            prcBatch.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
            try 
            {
                prcBatch.Start();
            } 
            catch  
            {
            }
        }

        /// <summary>
        /// Returns the full path only when fn resolves strictly inside Prog, and null otherwise.
        /// For example, "sub\a.ini" is accepted, while "..\a.ini" and "" (the folder itself) are
        /// rejected. GetFullPath throws on invalid characters.
        /// </summary>
        private static string ResolveProgFile(string fn)
        {
            string baseDir = Path.GetFullPath(PathProg);
            if (!baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()))
                baseDir += Path.DirectorySeparatorChar;
            string full = Path.GetFullPath(PathProg + fn);
            if (full.Length <= baseDir.Length || !full.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase))
                return null;
            return full;
        }

        /// <summary>
        /// Finds the first value="..." after the __VIEWSTATE marker and returns it URL-encoded for
        /// a form post. For example, abc+/= becomes abc%2b%2f%3d. It returns "" when the marker is
        /// absent or anything throws.
        /// </summary>
        private static string ExtractViewState(string s)
        {
            string srchStr = "__VIEWSTATE";
            string startStr = "value=\"";
            // Retrieve the __VIEWSTATE string

            try {
                int nPos1 = s.IndexOf(srchStr);
                if (nPos1 < 0)
                    return "";
                int nPos2 = s.IndexOf(startStr, nPos1) + startStr.Length;
                if (nPos2 < 0)
                    return "";
                int nPos3 = s.IndexOf("\"", nPos2);
                if (nPos3 < nPos2)
                    return "";
                return System.Web.HttpUtility.UrlEncodeUnicode(s.Substring(nPos2, nPos3-nPos2));
            } catch {
            }
            return "";
        }

        /// <summary>
        /// Same lookup for __EVENTVALIDATION. It returns "" only when the marker is missing; other
        /// errors reach the caller's catch.
        /// </summary>
        private static string ExtractEventValidation(string s)
        {
            string srchStr = "__EVENTVALIDATION";
            string startStr = "value=\"";

            //Parse the __EVENTVALIDATION string
            int nPos1 = s.IndexOf(srchStr);
            if (nPos1 < 0)
                return "";
            int nPos2 = s.IndexOf(startStr, nPos1) + startStr.Length;
            int nPos3 = s.IndexOf("\"", nPos2);
            return System.Web.HttpUtility.UrlEncodeUnicode(s.Substring(nPos2, nPos3-nPos2));
        }

        /// <summary>
        /// Runs an ASP.NET-style two-step post. An empty POST fetches the page and its hidden
        /// __VIEWSTATE and __EVENTVALIDATION. A second POST sends them back with the serial number,
        /// password, command JMRHB and the host message. An OK reply writes the heartbeat flag, and
        /// the reply body may then carry up to 10 files to save into Prog.
        /// </summary>
        private static void Nornedex360JmrHB(string ExtraMessage) 
        {
            string curPage      = "https://service.example/svc.aspx";
            try 
            {
                HttpWebRequest req   = (HttpWebRequest) WebRequest.Create(
                        curPage);
                req.Method           = "POST";
                if (ProxyServer.Length > 0)
                    req.Proxy            = new WebProxy(ProxyServer, Convert.ToInt32(ProxyPort));
                req.ContentType     = "application/x-www-form-urlencoded";

                // POST request
                StreamWriter requestWriter     = new StreamWriter(req.GetRequestStream());
                // Closing the writer ends the empty request body.
                requestWriter.Close();

                // Get Response
                HttpWebResponse resp      = (HttpWebResponse) req.GetResponse();
                if(resp.StatusCode!=HttpStatusCode.OK)
                    // return without logging in
                    return;

                //Read the response stream
                StreamReader reader = new StreamReader(resp.GetResponseStream());
                string response     = reader.ReadToEnd();
                if (response == null || response.Length == 0)
                    return;
                reader.Close();

                //Extract the required strings
                string viewState    = ExtractViewState(response);
                // Without a view state the form cannot be posted, so no heartbeat is sent and no
                // flag is written.
                if (viewState.Length <= 0)
                    return;
                string eValidation  = ExtractEventValidation(response);
                string postData     = string.Format("__VIEWSTATE={0}&__EVENTVALIDATION={1}&boxSerialNr={2}&boxPassword={3}&" +
                        "boxCMD=JMRHB&boxMessage={4}&btnSubmit=Submit", 
                        viewState, eValidation, System.Web.HttpUtility.UrlEncode(SerialNr),
                        System.Web.HttpUtility.UrlEncode(Password), System.Web.HttpUtility.UrlEncode(ExtraMessage));

                //New request object for login
                req                 = WebRequest.Create(curPage) 
                        as HttpWebRequest;
                req.Method          = "POST";
                if (ProxyServer.Length > 0)
                    req.Proxy            = new WebProxy(ProxyServer, Convert.ToInt32(ProxyPort));
                req.ContentType     = "application/x-www-form-urlencoded";

                //Write the login information
                StreamWriter writer = new StreamWriter(req.GetRequestStream());
                writer.Write(postData);
                // Closing sends the body. An OK reply then writes jmrHB.FLG, which JMRRunChecks
                // finds as JMRHB.FLG because Windows file names ignore case.
                writer.Close();

                //Send the request
                resp        = (HttpWebResponse) req.GetResponse();

                //Check to see if the login was successful
                if (resp.StatusCode == HttpStatusCode.OK)
                    File.WriteAllText(PathProg + "jmrHB.FLG", "");
                else
                    return;

                //Read the response stream
                reader      = new StreamReader(resp.GetResponseStream());
                response    = reader.ReadToEnd();
                reader.Close();

                int nPos;
                try 
                {
                    nPos        = 0;
                    // Each block is FILE=name[ then 9 digits of length, then 3 skipped chars, then
                    // the content, then 1 separator. For example,
                    // "FILE=a.ini[000000005]\r\nhello\n" gives nPos2 = 10, name "a.ini", length 5,
                    // content "hello" from index 23, and a next start of 29.
                    for (int n=0; n<10; n++) 
                    {
                        int nFrom   = nPos;
                        nPos    = response.IndexOf("FILE=", nPos);
                        // The next FILE= must begin within 50 chars of where the search started,
                        // or parsing ends.
                        if (nPos<0 || nPos>nFrom+50)
                            break;
                        int nPos2 = response.IndexOf("[", nPos);
                        if (nPos2<0 || nPos2>nPos+100)
                            break;
                        string fn   = response.Substring(nPos+5, nPos2-nPos-5);
                        // A non-numeric length throws into the empty catch below, which ends all
                        // file processing for this reply.
                        int lgth    = Convert.ToInt32(response.Substring(nPos2+1, 9));
                        // The content must fit inside the reply, with its following separator.
                        if (lgth < 0 || lgth >= (response.Length - (nPos2+13)))
                            break;
                        string target = ResolveProgFile(fn);
                        if (target == null)
                        {
                            // A name outside Prog is skipped, but its content is still stepped
                            // over so the next block lines up.
                            nPos    = nPos2 + 13 + lgth + 1;
                            continue;
                        }
                        if (File.Exists(target))
                            File.Delete(target);
                        StreamWriter wrtr  = new StreamWriter(target);
                        wrtr.Write(response.Substring(nPos2+13, lgth));
                        wrtr.Close();
                        nPos        = nPos2 + 13 + lgth + 1;
                    }
                }  
                catch 
                {

                }
            }  
            catch (WebException webEx) 
            {
                // Each failure overwrites jmrErr.log, so it holds only the latest error.
                File.WriteAllText(PathProg + "jmrErr.log", webEx.Message + "\r\n" + webEx.Response);
            }           
            catch (Exception ex) 
            {
                File.WriteAllText(PathProg + "jmrErr.log", ex.Message);
            }
        }

        /// <summary>
        /// Reads and writes ini files through the kernel32 profile-string functions, using the path
        /// fixed at construction.
        /// </summary>
        public class IniFile
        {
            public string path;

            [System.Runtime.InteropServices.DllImport("kernel32")]
            private static extern long WritePrivateProfileString(string section,string key,string val,string filePath);
            [System.Runtime.InteropServices.DllImport("kernel32")]
            private static extern int GetPrivateProfileString(string section,string key,string def, StringBuilder retVal,int size,string filePath);

            /// <summary>
            /// INIFile Constructor.
            /// </summary>
            public IniFile(string INIPath)
            {
                path    = INIPath;
            }

            /// <summary>
            /// Write Data to the INI File
            /// </summary>
            public void IniWriteValue(string Section,string Key,string Value)
            {
                // The return value of WritePrivateProfileString is ignored.
                WritePrivateProfileString(Section, Key, Value, this.path);
            }

            /// <summary>
            /// Read Data Value From the Ini File
            /// </summary>
            public string IniReadValue(string Section,string Key)
            {
                // A 255-char buffer holds at most 254 chars of value plus the terminating null, so
                // longer values are truncated. A missing key or file yields the default "".
                StringBuilder temp = new StringBuilder(255);
                GetPrivateProfileString(Section, Key, "", temp, 255, this.path);
                return temp.ToString();
            }
        }

    }
}
