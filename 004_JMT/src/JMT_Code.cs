/*
 * Supervises a group of external processes: one JMS and, for each post up to 40, one JMH and four
 * JMC processes, all launched from a work copy of the program folder. StartServer clears out
 * leftover processes, refreshes that copy, reads settings from jms.ini, starts JMS and waits until
 * it replies to a WM_USER+11 query, then starts every JMH and JMC and launches a scanning thread
 * and a watchdog thread. FindWindowsHandles maps top-level windows to the started processes and
 * introduces each JMH to its JMC windows, while WatchProcsAlive pings every known window once a
 * minute and restarts any that stop answering. Exited handlers restart processes that end, and a
 * FileSystemWatcher on JMT.cmd accepts text commands. Threads share static arrays indexed by post
 * 1..PostCount and screen 1..4, leave index 0 unused, and are steered by the ServerShuttingDown,
 * ServerDown and NotAllWindowHandlesFound flags.
 */
using System;
using System.ServiceProcess;
using System.Management;
using System.Configuration.Install;
using System.IO;
using Microsoft.Win32;
using System.Threading;
using System.Windows.Forms;
using System.DirectoryServices.AccountManagement;
using System.Diagnostics;
using System.Text;
using System.Runtime.InteropServices;
using System.Net;
using System.Web;

namespace JMT
{
    /// <summary>
    /// OnStart, OnStop, OnRestart, OnShutdown and ShowHideJMS are the instance entry points. Almost
    /// all state is static, so every instance drives the same set of processes; only WebServer and
    /// the start/stop thread fields belong to an instance.
    /// </summary>
    public class JMT_Code
    {
        /// <summary>
        /// Window handle of JMS, where 0 means not yet found. JMSStart resets it to 0 and
        /// FindWindowsHandles fills it in, and every message sent to JMS is guarded by a non-zero
        /// check.
        /// </summary>
        private static int JMShWnd;
        /// <summary>
        /// A new FileSystemWatcher has the default filter "*.*", 3 characters long. StartServer
        /// only sets it up while the filter is shorter than 6 characters, and "JMT.cmd" has 7, so
        /// the event handlers are attached once even across restarts.
        /// </summary>
        private static FileSystemWatcher fileWatcher = new FileSystemWatcher();
        /// <summary>
        /// Toggle state for ShowHideJMS. It starts true, so the first plain call shows the window.
        /// </summary>
        private static bool JMSHidden = true;
        /// <summary>
        /// Time of the last positive watchdog reply from JMS. WatchProcsAlive writes it only when
        /// the reply is greater than 0.
        /// </summary>
        private static DateTime JMSdt;
        private static Process JMS;
        private static string SerialNr;
        private static string Password;
        private static string PathNornedexRoot;
        private static string PathProg;
        private static string PathTempRoot;
        private static string PathWork;
        /// <summary>
        /// Read from jms.ini and capped at 40, which matches the 41-slot arrays below, whose valid
        /// indices are 1..40.
        /// </summary>
        private static int PostCount;
        /// <summary>
        /// Per-post and per-screen tables: the first index is PostNr 1..40 and the second is
        /// ScreenNr 1..4. Row 0 and column 0 are never used.
        /// </summary>
        private static int[] JMHhWnd = new int[41];
        private static int[,] JMChWnd = new int[41, 5];
        private static DateTime[] JMHdt = new DateTime[41];
        private static DateTime[,] JMCdt = new DateTime[41, 5];
        private static Process[] JMH = new Process[41];
        /// <summary>
        /// Set by the RESTARTPOST command. When the flag is set, the Exited handler restarts the
        /// process at once, without its usual wait, and clears the flag, and the command loop polls
        /// for that clearing.
        /// </summary>
        private static bool[] JMHReset = new bool[41];
        private static Process[,] JMC = new Process[41, 5];
        private static bool[,] JMCReset = new bool[41,5];
        public const int WM_USER = 0x400;
        private static IniFile ini;
        const int WM_CLOSE = 0x10;
        /// <summary>
        /// 22 is the standard Windows value of WM_ENDSESSION, posted here with wParam 0.
        /// </summary>
        private static int WM_ENDSESSION = 22;
        /// <summary>
        /// Both flags start true, so the first StartServer does not wait for a previous stop.
        /// ServerShuttingDown tells every loop and Exited handler to stop restarting, and
        /// ServerDown becomes true only at the end of StopServer or OnShutdown.
        /// </summary>
        public static bool ServerShuttingDown = true, ServerDown = true, ServerRunning = false;
        Cassini.Server WebServer = null;
        /// <summary>
        /// Held so that OnStart and OnStop start a new start or stop thread only when the previous
        /// one is no longer alive.
        /// </summary>
        System.Threading.Thread thdStartServer = null, thdStopServer = null;
        private static System.Threading.Thread thdWatchProcsAlive = null,thdFindWindowsHandles=null;
        /// <summary>
        /// Stays null if the event source cannot be created or opened, which is why each write
        /// checks it first.
        /// </summary>
        private static System.Diagnostics.EventLog eLog = null;
        /// <summary>
        /// Set to true whenever a process is (re)started; it makes FindWindowsHandles scan the
        /// window list again until every started process has a handle.
        /// </summary>
        private static bool NotAllWindowHandlesFound = true;
        /// <summary>
        /// True only while RELOAD runs: StartServer then skips copying the program files, and
        /// StopServer posts WM_ENDSESSION to JMS instead of WM_CLOSE.
        /// </summary>
        private static bool ReloadOnlyFlag = false;
        /// <summary>
        /// Starts at 9999 hours; FindWindowsHandles sets it to 30 minutes once a scan finds handles
        /// for every started process.
        /// </summary>
        private static TimeSpan TimeWhenServerRunning30Minutes = new TimeSpan(9999,0,0);
        
        /// <summary>
        /// Runs on its own thread from OnStart, or directly from OnRestart and the command handler.
        /// The order is: wait for a previous stop, kill everything, copy files, read settings,
        /// start JMS, wait for JMS to be ready, start JMH/JMC, then start the watchdog and command
        /// watcher.
        /// </summary>
        private static void StartServer()
        {
            // Becomes true if any leftover process was found by name and killed, which adds a
            // 10-second pause before anything is started again.
            bool FindNSTaskBarWindow = false;
            // Raising the flag first makes the old watchdog and scan loops exit. The loop below
            // then waits up to 120 seconds for a running StopServer to set ServerDown, and carries
            // on anyway after that.
            ServerShuttingDown=true;
            for (int i=0;i<120;i++) {
                if (ServerDown) break;
                System.Threading.Thread.Sleep(1000);
            }
    
            // Stop all processes
            JMSStart("KILL");
            // Uses the PostCount from the previous start (0 on the first start) because jms.ini
            // has not been reread yet.
            for (int PostNr = 1; PostNr <= PostCount; PostNr++)
            {
                JMHStart(PostNr, "KILL");
                for (int ScreenNr = 1; ScreenNr <= 4; ScreenNr++)
                {
                    JMCStart(PostNr, ScreenNr, "KILL");
                }
            }
    
            // Kill all possibly lost processes
	        try 
            {
	            // Catches processes that no Process field tracks, for example ones left by an
	            // earlier run. The try wraps the whole loop, so one failing Kill skips the
	            // remaining processes of that name.
	            foreach (Process P in Process.GetProcessesByName("JMC") ) {
                    P.Kill();
                    FindNSTaskBarWindow=true;
                }
	        }
	        catch { }
	        try 
            { 
	            foreach (Process P in Process.GetProcessesByName("JMH") ) {
                    P.Kill();
                    FindNSTaskBarWindow=true;
                }
	        }
	        catch { }
	        try 
            { 
	            foreach (Process P in Process.GetProcessesByName("JMS") ) {
                    P.Kill();
                    FindNSTaskBarWindow=true;
                }
	        }
	        catch { }

            // Ten one-second sleeps give the killed processes time to disappear before new ones
            // start.
            if (FindNSTaskBarWindow) {
                for (int i=0;i<10;i++) {
                    System.Threading.Thread.Sleep(1000);
                }
            }

            // Cleared before anything is started, so the Exited handlers and the watcher threads
            // treat exits as failures to recover from rather than as part of a shutdown.
            ServerShuttingDown = false;
            ServerDown = false;

            // Every process is launched from PathWork, so this copy decides which program files
            // run; RELOAD keeps the existing work copy.
            if (!ReloadOnlyFlag) CopyFromProg2Work();

            ini = new IniFile(PathNornedexRoot + @"prog\jms.ini");
            SerialNr = ini.IniReadValue("NornedexSettings", "SerialNr");
            Password = ini.IniReadValue("NornedexSettings", "Password");
            // IniReadValue returns "" for a missing key, and Convert.ToInt16("") throws; nothing
            // in this method catches it. A value of 0 or less starts no posts at all.
            PostCount = Convert.ToInt16(ini.IniReadValue("NornedexSettings", "PostCount"));
            if (PostCount > 40) PostCount = 40;

            // Start all processes
            JMSStart("");
            // The scan thread is started before the wait loop because the loop can only query JMS
            // once that thread has filled in JMShWnd.
            NotAllWindowHandlesFound = true;
            thdFindWindowsHandles = new System.Threading.Thread(new System.Threading.ThreadStart(FindWindowsHandles));
            thdFindWindowsHandles.Name = "Find all windows handles";
            // A foreground thread, so it keeps the process alive until ServerShuttingDown ends its
            // loop.
            thdFindWindowsHandles.IsBackground = false;
            thdFindWindowsHandles.Start();

            // Polls once a second for up to 1200 seconds, logs a warning at 600 and at 1199, and
            // returns immediately if a stop begins meanwhile.
            for (int t = 0; t < 1200; t++) {      // max 20 minutes, exit if JMS is started, 
                if (ServerShuttingDown) return;
                System.Threading.Thread.Sleep(1000);
                if (t == 600) Nornedex360Log("JMS niet actief na 10 minuten ... wacht nog max. 10 minuten ...");
            
                // Preset to -1 so that a reply of -1 counts as not ready. A non-zero return from
                // SendMessageTimeout means JMS handled the message within 1000 ms; the window is
                // then hidden, and any reply other than -1 leads to a 3-second settle and the end
                // of the wait.
                int TresHold = -1;
                if (JMShWnd != 0)
                {
	                if (MessageHelper.SendMessageTimeout(JMShWnd, WM_USER + 11, 0, 0, 0, 1000, out TresHold) != 0)
                    {
                        MessageHelper.ShowWindow(JMShWnd, 0 /*SW_HIDE*/);
                        if (TresHold != -1)
                        {
                            for (int i = 0; i < 3; i++)
                            {
                                if (ServerShuttingDown) return;
                                System.Threading.Thread.Sleep(1000);
                            }
                            if (eLog != null) eLog.WriteEntry("JMS running ...");
                            break;
                        }
                    }
                }
                if (t == 1199) Nornedex360Log("JMS niet actief na 20 minuten ...");
            }

            // Runs whether or not JMS answered in time. Per post it starts JMH first and then
            // screens 1 to 4, with 200 ms between launches.
            for (int PostNr = 1; PostNr <= PostCount; PostNr++)
            {
                if (ServerShuttingDown) return;
                JMHStart(PostNr, "");
                System.Threading.Thread.Sleep(200);
                for (int ScreenNr = 1; ScreenNr <= 4; ScreenNr++)
                {
                    if (ServerShuttingDown) return;
                    JMCStart(PostNr, ScreenNr, "");
                    System.Threading.Thread.Sleep(200);
                }
            }
            // The new JMH/JMC processes have no handles yet, so the scan thread is told to look
            // again.
            NotAllWindowHandlesFound = true;
            // Start thread to check if processes are always here
            thdWatchProcsAlive = new System.Threading.Thread(new System.Threading.ThreadStart(WatchProcsAlive));
            thdWatchProcsAlive.Name = "Watch if all processes are alive";
            thdWatchProcsAlive.IsBackground = true;
            thdWatchProcsAlive.Start();

            // First start only (see the fileWatcher field). The stale JMT.cmd is deleted before
            // watching starts, so an old command file is not run.
            if (fileWatcher.Filter.Length < 6) {
                File.Delete(PathProg + "JMT.cmd");
                fileWatcher.Path = PathProg;
                fileWatcher.Filter = "JMT.cmd";
                fileWatcher.NotifyFilter = NotifyFilters.LastWrite | NotifyFilters.FileName | NotifyFilters.DirectoryName;
                // Created, Changed and Renamed all go to the same handler. One write can raise
                // several events, but the first handler call deletes the file, so later calls fail
                // to open it and return.
                fileWatcher.Created += new FileSystemEventHandler(OnCommandFileCreated);
                fileWatcher.Changed += new FileSystemEventHandler(OnCommandFileCreated);
                fileWatcher.Renamed += new RenamedEventHandler(OnCommandFileCreated);
                fileWatcher.EnableRaisingEvents=true;
            }

            // The empty JMT.OK file in PathProg is written only after every start step above has
            // completed.
            if (eLog != null) eLog.WriteEntry("Solvetra Server running");
            ServerRunning = true;
            StreamWriter SW = new StreamWriter(PathProg + "JMT.OK");
            SW.Close();
        }
        /// <summary>
        /// Each call flips between showing and hiding the JMS window; ShowNow forces the show
        /// branch. Trace: JMSHidden true → shown, flag becomes false; next call with false →
        /// hidden, flag becomes true.
        /// </summary>
        public void ShowHideJMS(bool ShowNow)
        {
            if (ShowNow) JMSHidden = true;
            if (JMSHidden)
	        {
		        MessageHelper.ShowWindow(JMShWnd, 10 /*SW_SHOWDEFAULT*/);
	        }
	        else 
	        {
                MessageHelper.ShowWindow(JMShWnd, 0 /*SW_HIDE*/); 
	        }
            JMSHidden = !JMSHidden;
        }
        /// <summary>
        /// The path setup runs only while PathNornedexRoot is empty, so only once per process. The
        /// real work is handed to a separate start thread so that OnStart returns at once.
        /// </summary>
        public void OnStart()
        {
            if (eLog == null)
            {
                // Creating an event source needs administrative rights; failures are swallowed and
                // eLog may stay null.
                try { if (!EventLog.SourceExists("JMT")) EventLog.CreateEventSource("JMT","Application"); } catch { }
                try { eLog = new System.Diagnostics.EventLog(); eLog.Source = "JMT"; } catch { }
            }

            if (PathNornedexRoot == null || PathNornedexRoot.Length == 0)
            {
                // CreateSubKey opens the key, or creates it if absent, under HKLM; a missing value
                // yields null and falls through to the executable path.
                RegistryKey RegKey = Registry.LocalMachine.CreateSubKey("Software\\Solvetra\\JMS", RegistryKeyPermissionCheck.ReadSubTree);
                PathNornedexRoot = (string)RegKey.GetValue("PathNornedexRoot");
                if (PathNornedexRoot == null || PathNornedexRoot.Length == 0)
                {
                    string PathStart = System.Windows.Forms.Application.ExecutablePath;
                    // Takes everything up to and including the backslash before "\JMT\". Example:
                    // C:\Apps\JMT\bin\jmt.exe gives PosEnd 7 and root "C:\Apps\". A match at 0 or
                    // no match falls back to the fixed default root.
                    int PosEnd = PathStart.ToUpper().LastIndexOf("\\JMT\\");
                    if (PosEnd > 0) PathNornedexRoot = PathStart.Substring(0, PosEnd + 1);
                    else PathNornedexRoot = @"c:\Solvetra";
                }
                // Guarantees a trailing backslash so that the folder names below can be appended
                // directly.
                if (PathNornedexRoot.Substring(PathNornedexRoot.Length - 1) != @"\") PathNornedexRoot += @"\";
                PathProg = PathNornedexRoot + @"Prog\";
                PathTempRoot = PathNornedexRoot + @"Spool\Temp\";
                PathWork = PathNornedexRoot + @"Work\";
                // CreateDirectory does nothing if the folder exists; any other failure is ignored
                // here and shows up later when files are copied into it.
                try { Directory.CreateDirectory(PathWork); }catch{ }
                if (eLog != null)eLog.WriteEntry("PathNornedexRoot=" + PathNornedexRoot);
                if (eLog != null)eLog.WriteEntry("PathWork=" + PathWork);
            }

            /* Start the JMT-Server */
            if (thdStartServer == null || !thdStartServer.IsAlive)
            {
                thdStartServer = new System.Threading.Thread(new System.Threading.ThreadStart(StartServer));
                thdStartServer.Name = "Starting the JMS-Services";
                if (eLog != null)eLog.WriteEntry("Solvetra Server starting");
                thdStartServer.Start();
            }
        }
        /// <summary>
        /// First asks every process with a known window to close, and kills those without one. It
        /// then waits, force-kills whatever is still tracked, kills leftovers by name, and finally
        /// sets ServerDown so that a waiting StartServer can proceed.
        /// </summary>
        private static void StopServer()
        {
            bool AnyThreadNrLeft = false;

            // With ServerShuttingDown set, the watchdog and scan loops exit. Exited handlers then
            // clear their slot with a KILL call instead of restarting, and that clearing is what
            // the wait loop below watches for.
            ServerShuttingDown = true;
            ServerRunning = false;

            for (int PostNr = 1; PostNr <= PostCount; PostNr++)
            {
                for (int ScreenNr = 1; ScreenNr <= 4; ScreenNr++)
                {
	                // A handle of 0 means the window was never found, so the process is killed
	                // directly instead of being sent WM_CLOSE.
	                if (JMChWnd[PostNr, ScreenNr] != 0) {
                        MessageHelper.PostMessage(JMChWnd[PostNr, ScreenNr], WM_CLOSE, 0, 0); // send close message to jmc-x_y
	                }
	                else 
                    {
		                JMCStart(PostNr, ScreenNr, "KILL");
	                }
                }
                if (JMHhWnd[PostNr] != 0)
                {
                    MessageHelper.PostMessage(JMHhWnd[PostNr], WM_CLOSE, 0, 0); // send close message to jmh-x
                }
                else
                {
	                JMHStart(PostNr, "KILL");
                }
            }
            // Gives JMH and JMC three seconds to close before JMS is told to close.
            System.Threading.Thread.Sleep(3000);

            // Stop all processes
            if (JMShWnd != 0)
            {
                if (ReloadOnlyFlag) MessageHelper.PostMessage(JMShWnd, WM_ENDSESSION, 0, 0);    // send close message to jms, only applications, no database
                else 
                {
                    MessageHelper.PostMessage(JMShWnd, WM_CLOSE, 0, 0);          // send close message to jms
                    MessageHelper.PostMessage(JMShWnd, WM_CLOSE, 0, 0);          // send close message to jms, just to be sure
                }
	        }
	        else 
            {
                JMSStart("KILL");
	        }

            // wait at max 120 seconds till all threads are really closed
            for (int i = 0; i < 120; i++)
            {
                AnyThreadNrLeft = false;
                if (JMS != null) AnyThreadNrLeft = true;
                for (int j = 1; j <= PostCount; j++)
                {
                    if (JMH[j] != null && i<10) AnyThreadNrLeft = true;
                    for (int k = 1; k <= 4; k++)
                    {
                        if (JMC[j, k] != null && i<10) AnyThreadNrLeft = true;
                    }
                }
                if (!AnyThreadNrLeft) break;
                System.Threading.Thread.Sleep(1000);
            }

            // If anything is still tracked after the wait, every tracked process is killed
            // outright.
            if (AnyThreadNrLeft)
            {
	            JMSStart("KILL");
	            for (int PostNr = 1; PostNr <= PostCount; PostNr++)
	            {
		            JMHStart(PostNr, "KILL");
		            for (int ScreenNr = 1; ScreenNr <= 4; ScreenNr++)
		            {
			            JMCStart(PostNr, ScreenNr, "KILL");
		            }
	            }
            }

            // Kill all possibly lost processes
	        try 
            {
	            foreach (Process P in Process.GetProcessesByName("JMC") ) {
                    P.Kill();
                }
	        }
	        catch { }
	        try 
            { 
	            foreach (Process P in Process.GetProcessesByName("JMH") ) {
                    P.Kill();
                }
	        }
	        catch { }
	        try 
            { 
	            foreach (Process P in Process.GetProcessesByName("JMS") ) {
                    P.Kill();
                }
	        }
	        catch { }

            // Set last, after every kill attempt, because StartServer waits on this flag before it
            // starts killing and relaunching.
            ServerDown = true;

            if (eLog != null) eLog.WriteEntry("Solvetra Server fully stopped");
        }

        /// <summary>
        /// Runs on the caller's thread and blocks until the start is complete; the stop step is
        /// skipped when the server is already down.
        /// </summary>
        public void OnRestart()
        {
            if (!ServerDown) StopServer();
            StartServer();
        }
        /// <summary>
        /// The stop itself runs on a separate thread, so OnStop returns before the processes have
        /// exited; a second call while that thread is alive only sends the optional JMS message.
        /// </summary>
        public void OnStop(bool FastCloseJMS)
        {
            // normally, this action should be performed in OnShutdown
            // but at this moment, it seems to be too late
            // a little shutdown may be too fast in closing JMS
            // this function must be used for updates !
            // so a resend shift may not appear where it already was
            if (FastCloseJMS && JMShWnd != 0) MessageHelper.PostMessage(JMShWnd, WM_ENDSESSION, 0, 0);    // send close message to jms, only applications, no database

            if (eLog == null)
            {
                try { if (!EventLog.SourceExists("JMT")) EventLog.CreateEventSource("JMT", "Application"); } catch { }
                try { eLog = new System.Diagnostics.EventLog(); eLog.Source = "JMT"; } catch { }
            }
            // Stops WebServer if one has been assigned; otherwise this step is skipped.
            if (WebServer != null) WebServer.Stop();
            if (thdStopServer == null || !thdStopServer.IsAlive)
            {
                thdStopServer = new System.Threading.Thread(new System.Threading.ThreadStart(StopServer));
                thdStopServer.Name = "Stop the JMS-Server";
                if (eLog != null) eLog.WriteEntry("Solvetra Server stopping");
                thdStopServer.Start();
            }
        }
        /// <summary>
        /// Synchronous and quicker than StopServer. JMH and JMC are killed at once, and JMS gets
        /// WM_ENDSESSION and up to 20 seconds. JMS becomes null when JMS_Exited, seeing
        /// ServerShuttingDown, calls JMSStart("KILL").
        /// </summary>
        public void OnShutdown()
        {
            ServerShuttingDown = true;
            if (JMS != null && JMShWnd != 0)
            {
                MessageHelper.PostMessage(JMShWnd, WM_ENDSESSION, 0, 0); // send close message to jms, only applications, no database
            }
            for (int PostNr = 1; PostNr <= PostCount; PostNr++)
            {
                JMHStart(PostNr, "KILL");
                for (int ScreenNr = 1; ScreenNr <= 4; ScreenNr++)
                {
                    JMCStart(PostNr, ScreenNr, "KILL");
                }
            }

            // Waits up to 20 one-second steps for JMS to exit before JMSStart below kills it
            // unconditionally.
            for (int i = 0; i < 20; i++)
            {
                if (JMS == null) break;
                System.Threading.Thread.Sleep(1000);
            }

            JMSStart("KILL");
            // Kill all possibly lost processes
	        try 
            {
	            foreach (Process P in Process.GetProcessesByName("JMC") ) {
                    P.Kill();
                }
	        }
            catch { }
	        try 
            { 
	            foreach (Process P in Process.GetProcessesByName("JMH") ) {
                    P.Kill();
                }
	        }
	        catch { }
	        try 
            { 
	            foreach (Process P in Process.GetProcessesByName("JMS") ) {
                    P.Kill();
                }
	        }
	        catch { }
            ServerDown = true;
        }
        /// <summary>
        /// Runs until shutdown. After each one-minute pause it sends WM_USER+11 to every known
        /// window, with a 60 s timeout for JMS and JMH and 120 s for JMC. A zero return (timeout or
        /// failure) kills and restarts that process; a positive reply updates its timestamp.
        /// </summary>
        private static void WatchProcsAlive()
        {
            bool ExceptionOccured=false;
            while (!ServerShuttingDown)
            {
                // After a restart the next pass skips the minute's pause. The restarted process
                // has handle 0 until the scan thread finds it, so it is not pinged in that pass.
                if (!ExceptionOccured) {
                    for (int i = 0; i < 60; i++)                 // for 1 minutes
                    {
                        if (ServerShuttingDown) return;
                        System.Threading.Thread.Sleep(1000);
                    }
                }
                ExceptionOccured = false;

                // Now test if every process is still alive

                if (JMShWnd != 0)
                {
                    int TresHold = 0;
                    if (MessageHelper.SendMessageTimeout(JMShWnd, WM_USER + 11, 0, 0, 0, 60000, out TresHold) == 0)
                    {
                        JMSStart("WatchDog for JMS, killed and restarted !");
                        NotAllWindowHandlesFound = true;
                        ExceptionOccured = true;
                    }
                    else if(TresHold>0) {
                        JMSdt=DateTime.Now;
                    }
                }

                if (ServerShuttingDown) return;

                for (int PostNr = 1; PostNr <= PostCount; PostNr++)
                {
                    if (ServerShuttingDown) return;
                    if (JMHhWnd[PostNr] != 0)
                    {
                        int TresHold = 0;
                        if (MessageHelper.SendMessageTimeout(JMHhWnd[PostNr], WM_USER + 11, 0, 0, 0, 60000, out TresHold) == 0)
                        {
                            // The section name uses three digits: PostNr 3 reads the Name key from
                            // [Post-003_Settings].
                            string PostName = ini.IniReadValue(string.Format("Post-{0:d3}_Settings", PostNr), "Name");
                            JMHStart(PostNr, "Watchdog for JMH-" + PostNr.ToString() + " [" + PostName + "], killed and restarted !");
                            NotAllWindowHandlesFound = true;
                            ExceptionOccured = true;
                        }
                        else if (TresHold > 0)
                        {
                            JMHdt[PostNr] = DateTime.Now;
                        }
                    }

                    for (int ScreenNr = 1; ScreenNr <= 4; ScreenNr++)
                    {
                        if (ServerShuttingDown) return;
                        if (JMChWnd[PostNr, ScreenNr] != 0)
                        {
                            int TresHold = 0;
                            if (MessageHelper.SendMessageTimeout(JMChWnd[PostNr, ScreenNr], WM_USER + 11, 0, 0, 0, 120000, out TresHold) == 0)
                            {
                                string PostName = ini.IniReadValue(string.Format("Post-{0:d3}_Settings", PostNr), "Name");
                                JMCStart(PostNr, ScreenNr, "Watchdog for JMC-" + PostNr.ToString() + "_" + ScreenNr.ToString()
                                                                                                    + " [" + PostName + "], killed and restarted !");
                                NotAllWindowHandlesFound = true;
                                ExceptionOccured = true;
                            }
                            else if (TresHold > 0)
                            {
                                JMCdt[PostNr, ScreenNr] = DateTime.Now;
                            }
                        }

                    }
                }
            }
        }
        /// <summary>
        /// Loops until shutdown. While NotAllWindowHandlesFound is set, it walks every top-level
        /// window and fills empty handle slots whose owning process id and window title ("JM" plus
        /// S, H or C, in any case) match a tracked process. Otherwise it sleeps a second at a time.
        /// </summary>
        private static void FindWindowsHandles()
        {
            int i, j;
            bool NewHandlesFound;

            while (!ServerShuttingDown)
            {
                if (NotAllWindowHandlesFound)
                {
                    NewHandlesFound = false;

                    // Find all processes with such title JMS, JMH or JMC and get its windows handle, just to be sure

                    int hWnd = MessageHelper.FindWindow(null, null); // first windows handle

                    while (hWnd != 0)
                    {
                        // Only windows without a parent are considered.
                        if (MessageHelper.GetParent(hWnd) == 0) 
                        {
                            try
                            {

                                uint ProcId;
                                MessageHelper.GetWindowThreadProcessId(hWnd, out ProcId);

                                // Windows belonging to this process are skipped.
                                if (ProcId != Process.GetCurrentProcess().Id)
                                {
                                    StringBuilder sb = new StringBuilder(256);
                                    // GetWindowText returns the copied length; at least 3
                                    // characters are needed because sb[0] to sb[2] are read below.
                                    if (MessageHelper.GetWindowText(hWnd, sb, 256) >= 3)
                                    {
                                        if (sb[0] == 'J' || sb[0] == 'j')
                                        {
                                            if (sb[1] == 'M' || sb[1] == 'm')
                                            {
                                                // JMS.Id throws if the Process object never started;
                                                // the surrounding try swallows that and moves on to
                                                // the next window.
                                                if (JMShWnd == 0 && JMS != null && ProcId == JMS.Id)     // Is the windowname of JMS ?
                                                {
                                                    if (sb[2] == 'S' || sb[2] == 's')     // Is the windowname of JMS ?
                                                    {
                                                        JMShWnd = hWnd;
                                                        NewHandlesFound = true;

                                                        // wait till JMS is running

                                                        for (int t = 0; t < 120; t++)    // max 2 minutes, exit if JMS is started, 
                                                        {
                                                            if (ServerShuttingDown) return;
                                                            System.Threading.Thread.Sleep(1000);

                                                            int TresHold = -1;
                                                            if (JMShWnd != 0)
                                                            {
                                                                if (MessageHelper.SendMessageTimeout(JMShWnd, WM_USER + 11, 0, 0, 0, 1000, out TresHold) != 0)
                                                                {
                                                                    MessageHelper.ShowWindow(JMShWnd, 0 /*SW_HIDE*/);
                                                                    if (TresHold != -1)
                                                                    {
                                                                        for (int jj = 0; jj < 3; jj++) // just to be shure, JMS is running
                                                                        {
                                                                            if (ServerShuttingDown) return;
                                                                            System.Threading.Thread.Sleep(1000);
                                                                        }

                                                                        // refresh tables

                                                                        for (int PostNr = 1; PostNr <= PostCount; PostNr++)
                                                                        {
                                                                            if (ServerShuttingDown) return;
                                                                            if (JMHhWnd[PostNr] != 0)
                                                                            {
                                                                                MessageHelper.PostMessage(JMHhWnd[PostNr], WM_USER + 13, 0, 0);
                                                                                System.Threading.Thread.Sleep(100);
                                                                            }
                                                                        }

                                                                        break;
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }

                                                // Each post is checked in its own try, because
                                                // reading Id of a JMH or JMC Process that failed to
                                                // start throws.
                                                for (i = 1; i <= PostCount; i++) // PostCount
                                                {
                                                    try
                                                    {

                                                        if (JMHhWnd[i] == 0 && JMH[i] != null && ProcId == JMH[i].Id) // Is the windowname of JMH ?
                                                        {
                                                            if (sb[2] == 'H' || sb[2] == 'h') // Is the windowname of JMH ?
                                                            {
                                                                // When a JMH window is found, each JMC of that post
                                                                // already known is paired with it now. The JMC
                                                                // branch below does the same for JMCs found after
                                                                // their JMH, so pairing happens in either discovery
                                                                // order.
                                                                JMHhWnd[i] = hWnd;
                                                                NewHandlesFound = true;
                                                                for (j = 1; j <= 4; j++)     // 4 jmc's
                                                                {
                                                                    if (JMChWnd[i, j] != 0)
                                                                    {
                                                                        // JMH gets the JMC handle in wParam and the
                                                                        // zero-based screen index in lParam (screen 3 → 2);
                                                                        // after 50 ms the JMC gets the JMH handle in wParam.
                                                                        MessageHelper.PostMessage(JMHhWnd[i], WM_USER + 10, JMChWnd[i, j], j - 1);
                                                                        System.Threading.Thread.Sleep(50);
                                                                        MessageHelper.PostMessage(JMChWnd[i, j], WM_USER + 10, JMHhWnd[i], 0);
                                                                    }
                                                                }
                                                            }
                                                        }

                                                        for (j = 1; j <= 4; j++) // 4 jmc's
                                                        {
                                                            try
                                                            {
                                                                if (JMChWnd[i, j] == 0 && JMC[i, j] != null && ProcId == JMC[i, j].Id)    // Is the windowname of JMC ?
                                                                {
                                                                    if (sb[2] == 'C' || sb[2] == 'c')  // Is the windowname of JMC ?
                                                                    {
                                                                        JMChWnd[i, j] = hWnd;
                                                                        NewHandlesFound = true;
                                                                        if (JMHhWnd[i] != 0)
                                                                        {
                                                                            MessageHelper.PostMessage(JMHhWnd[i], WM_USER + 10, JMChWnd[i, j], j - 1);
                                                                            System.Threading.Thread.Sleep(50);
                                                                            MessageHelper.PostMessage(JMChWnd[i, j], WM_USER + 10, JMHhWnd[i], 0);
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                            catch
                                                            {
                                                            }
                                                        } // end for j
                                                    }
                                                    catch
                                                    {
                                                    }
                                                } // end for i
                                            } // second M = jmX
                                        } // Text == Jm
                                    }
                                } // no ownProcess
                            }
                            catch
                            {
                            }
                        } // no child window
                        // GW_HWNDNEXT (2) returns the next window in z-order, or 0 after the last
                        // one, which ends the walk.
                        hWnd = MessageHelper.GetWindow(hWnd, 2 /*GW_HWNDNEXT*/ );
                    }

                    // See if every process is found, exit later

                    if (NewHandlesFound)
                    {

                        // Test if in this scan, all processes are found

                        NotAllWindowHandlesFound = false;
                        // The completeness check runs only after a pass that found something new.
                        // Every started process needs a handle; slots whose Process is null are
                        // not required.
                        if (JMShWnd == 0) NotAllWindowHandlesFound = true;
                        for (i = 1; i <= PostCount; i++) // PostCount
                        {
                            if (JMH[i] != null && JMHhWnd[i] == 0) NotAllWindowHandlesFound = true;
                            for (j = 1; j <= 4; j++) // 4 jmc's
                            {
                                if (JMC[i, j] != null && JMChWnd[i, j] == 0) NotAllWindowHandlesFound = true;
                            } // end for j
                        } // end for i

                        if (!NotAllWindowHandlesFound)
                        {
                            if (eLog != null) eLog.WriteEntry("New windowhandles found !");
                            // Set only when the pass has left no started process without a handle.
                            TimeWhenServerRunning30Minutes = new TimeSpan(0, 30, 0);     // for 30 minutes threadactivetest necessary, need for ok-check
                        }
                    }
                    else
                    {
                        System.Threading.Thread.Sleep(1000);
                    }
                }
                else
                {
                    System.Threading.Thread.Sleep(1000);
                }
            }
        }
        /// <summary>
	    /// Start the selected application
	    /// </summary>
        private static void JMSStart(string Nornedex360Text)
        {
	        // Shared pattern of the three start methods: unhook Exited so that the kill does not
	        // trigger a restart, then kill, dispose, and clear the slot and handle. "KILL" stops
	        // there; any other text starts a fresh process, and non-empty text is logged
	        // afterwards.
	        if (JMS != null) {
		        try 
		        {
			        // A new delegate for the same static method compares equal to the one added,
			        // so this removes the registered handler.
			        JMS.Exited -= new EventHandler(JMS_Exited);
		        }
		        catch
		        {
		        }
	    	
		        try {
			        JMS.Kill();
		        }
		        catch
		        {
		        }
	    	
		        try {
			        JMS.Dispose();
		        }
		        catch
		        {
		        }
		        JMS = null;
		        JMShWnd=0;
	        }
	        if (Nornedex360Text == "KILL") return;
	        JMS=new Process();
	        // Without EnableRaisingEvents the Exited event never fires, and nothing would restart
	        // the process when it ends.
	        JMS.EnableRaisingEvents=true;
	        JMS.StartInfo.FileName=PathWork + @"jms.exe";
	        JMS.StartInfo.Arguments="*";
	        JMS.StartInfo.LoadUserProfile = false;
	        JMS.StartInfo.StandardErrorEncoding = null;
	        JMS.StartInfo.StandardOutputEncoding = null;
	        // The program runs from the work copy, but its working directory is PathProg, so
	        // relative paths it uses resolve against the program folder.
	        JMS.StartInfo.WorkingDirectory = PathProg;
	        JMS.StartInfo.UseShellExecute = true;
            JMS.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
            JMS.Exited += new EventHandler(JMS_Exited);
	        // Cleared so that the scan thread assigns the window of the new process instead of
	        // keeping the old handle.
	        JMShWnd=0;
	        try {
	            JMS.Start();
                // PriorityClass can only be set on a running process; if Start throws, the error
                // is logged and JMS keeps the unstarted Process object.
                JMS.PriorityClass = ProcessPriorityClass.AboveNormal;
	        }
	        catch(Exception ex) 
	        {
                if (eLog != null) eLog.WriteEntry("The JMS could not be started. Error: " + ex.Message, System.Diagnostics.EventLogEntryType.Error);
	        }
            if (Nornedex360Text.Length > 0) Nornedex360Log(Nornedex360Text);
        }
        private static void JMHStart(int PostNr, string Nornedex360Text)
        {
	        // Same pattern as JMSStart for the JMH of one post; the post number is passed as the
	        // only argument.
	        if (JMH[PostNr] != null) {
		        try 
		        {
			        JMH[PostNr].Exited -= new EventHandler(JMH_Exited);
		        }
		        catch
		        {
		        }
	    	
		        try
                {
			        JMH[PostNr].Kill();
		        }
		        catch
		        {
		        }
	    	
		        try
                {
			        JMH[PostNr].Dispose();
		        }
		        catch
		        {
		        }
		        JMH[PostNr] = null;
		        JMHhWnd[PostNr] = 0;
	        }
	        if (Nornedex360Text == "KILL") return;
	        JMH[PostNr]=new Process();
	        JMH[PostNr].EnableRaisingEvents=true;
	        JMH[PostNr].StartInfo.FileName= PathWork + @"JMH.exe";
	        // The post number as text, for example "7" for post 7.
	        JMH[PostNr].StartInfo.Arguments=PostNr.ToString();
	        JMH[PostNr].StartInfo.LoadUserProfile = false;
	        JMH[PostNr].StartInfo.StandardErrorEncoding = null;
	        JMH[PostNr].StartInfo.StandardOutputEncoding = null;
	        JMH[PostNr].StartInfo.WorkingDirectory = PathProg;
	        JMH[PostNr].StartInfo.UseShellExecute = true;
            JMH[PostNr].StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
            JMH[PostNr].Exited += new EventHandler(JMH_Exited);
	        JMHhWnd[PostNr]=0;

	        try
	        {
	            JMH[PostNr].Start();
                JMH[PostNr].PriorityClass = ProcessPriorityClass.AboveNormal;
		    }
		    catch  (Exception ex) 
		    {
                if (eLog != null) eLog.WriteEntry("The JMH-" + PostNr.ToString() + " could not be started. Error: " + ex.Message, System.Diagnostics.EventLogEntryType.Error);
		    }

            if (Nornedex360Text.Length > 0) Nornedex360Log(Nornedex360Text);
        }
        private static void JMCStart(int PostNr, int ScreenNr, string Nornedex360Text)
        {
	        // Same pattern as JMSStart for one screen of one post.
	        if (JMC[PostNr, ScreenNr] != null) {
		        try 
		        {
			        JMC[PostNr, ScreenNr].Exited -= new EventHandler(JMC_Exited);
		        }
		        catch
		        {
		        }
	    	
		        try 
		        {
			        JMC[PostNr, ScreenNr].Kill();
		        }
		        catch
		        {
		        }
	    	
		        try 
		        {
			        JMC[PostNr, ScreenNr].Dispose();
		        }
		        catch
		        {
		        }
		        JMC[PostNr, ScreenNr] = null;
		        JMChWnd[PostNr, ScreenNr] = 0;
	        }
	        if (Nornedex360Text == "KILL") return;
	        JMC[PostNr, ScreenNr]=new Process();
	        JMC[PostNr, ScreenNr].EnableRaisingEvents=true;
	        JMC[PostNr, ScreenNr].StartInfo.FileName=PathWork + @"JMC.exe";
	        // Post 2, screen 3 gives the arguments "2 3 JMC-2_3".
	        JMC[PostNr, ScreenNr].StartInfo.Arguments=PostNr.ToString() + " " + ScreenNr.ToString() + " JMC-" + PostNr.ToString() + "_" + ScreenNr.ToString();
	        JMC[PostNr, ScreenNr].StartInfo.LoadUserProfile = false;
	        JMC[PostNr, ScreenNr].StartInfo.StandardErrorEncoding = null;
	        JMC[PostNr, ScreenNr].StartInfo.StandardOutputEncoding = null;
	        JMC[PostNr, ScreenNr].StartInfo.WorkingDirectory = PathProg;
	        JMC[PostNr, ScreenNr].StartInfo.UseShellExecute = true;
            JMC[PostNr, ScreenNr].StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
            JMC[PostNr, ScreenNr].Exited += new EventHandler(JMC_Exited);
	        JMChWnd[PostNr, ScreenNr]=0;

	        try 
	        {
	            JMC[PostNr, ScreenNr].Start();
                JMC[PostNr, ScreenNr].PriorityClass = ProcessPriorityClass.AboveNormal;
            }
            catch (Exception ex)
	        {
                if (eLog != null) eLog.WriteEntry("The JMC-" + PostNr.ToString() + "_" + ScreenNr.ToString() + " could not be started. Error: " + ex.Message, System.Diagnostics.EventLogEntryType.Error);
            }

            if (Nornedex360Text.Length > 0) Nornedex360Log(Nornedex360Text);
        }
        /// <summary>
        /// Runs on a thread-pool thread when JMS ends. It waits up to 10 seconds, cut short by
        /// shutdown; during shutdown it only clears the slot.
        /// </summary>
        static void JMS_Exited(object sender, EventArgs e)
        {
            // We wait 10 seconds, prevent a loop, exit causes a error log
            for (int i = 0; i < 10; i++)
            {
                if (ServerShuttingDown) break;
                System.Threading.Thread.Sleep(1000);
            }
	        if (ServerShuttingDown)
	        {
		        JMSStart("KILL");
		        return;
	        }
	        // If JMS now refers to a different process, the slot was replaced during the wait, and
	        // the old process's exit is ignored.
	        if ((Process)sender != JMS) return;   // the watchdog has restarted JMS already
	        JMSStart("[JMT] Exit of JMS and restarted process");
	        NotAllWindowHandlesFound=true;
        }
        /// <summary>
        /// Finds the post by comparing the sender with each JMH slot. If the sender is not found,
        /// PostNr ends at PostCount+1 and only the final log line runs.
        /// </summary>
        static void JMH_Exited(object sender, EventArgs e)
        {
            int PostNr = 0, i = 0;
            bool Matched = false;

            for (PostNr = 1; PostNr <= PostCount; PostNr++)
            {
                if (JMH[PostNr] == (Process)sender) { Matched = true; break; }
            }

            // The RESTARTPOST path restarts at once with empty text, so nothing is logged, and
            // clears the flag that the command loop is polling.
            if (Matched && JMHReset[PostNr])
            {
                JMHReset[PostNr] = false;
                JMHStart(PostNr, "");
	            NotAllWindowHandlesFound=true;
                return;
            }

            // We wait 15 seconds, prevent a loop, exit causes a error log, from 10 to 15 just in case ...

            for (i = 0; i < 15; i++)
            {
                if (ServerShuttingDown) break;
                System.Threading.Thread.Sleep(1000);
            }
	        if (Matched)
	        {
		        if (ServerShuttingDown)
		        {
			        JMHStart(PostNr, "KILL");
			        return;
		        }
                string PostName = ini.IniReadValue(string.Format("Post-{0:d3}_Settings", PostNr), "Name");
		        JMHStart(PostNr, "[JMT] Exit of JMH for Post-" + PostNr.ToString() + " [" + PostName + "] and restarted process");
		        NotAllWindowHandlesFound=true;
		        return;
	        }
            Nornedex360Log("[JMT] Exit of JMH but could not locate process !!!");
        }
        /// <summary>
        /// The same logic as JMH_Exited for JMC, searching all posts and screens; the second break
        /// leaves the outer loop as soon as a slot matches.
        /// </summary>
        static void JMC_Exited(object sender, EventArgs e)
        {
	        int PostNr = 0, ScreenNr = 0, i = 0;
            bool Matched = false;

	        for (PostNr=1;PostNr <= PostCount;PostNr++)
	        {
		        for (ScreenNr=1;ScreenNr <= 4;ScreenNr++)
		        {
			        if (JMC[PostNr, ScreenNr] == (Process) sender) { Matched = true; break; }  
		        }
                if (Matched) break;
	        }

	        if (Matched && JMCReset[PostNr, ScreenNr]) 
	        {
		        JMCReset[PostNr, ScreenNr] = false;
                JMCStart(PostNr, ScreenNr, "");
	            NotAllWindowHandlesFound=true;
                return;
	        }
	        // We wait 15 seconds, prevent a loop, exit causes a error log, from 10 to 15 just in case ...
	        for (i=0;i < 15;i++) 
	        {
                if (ServerShuttingDown) break;
                System.Threading.Thread.Sleep(1000);
	        }
	        if (Matched) 
	        {
		        if (ServerShuttingDown)
		        {
			        JMCStart(PostNr, ScreenNr, "KILL");
			        return;
		        }
                string PostName = ini.IniReadValue(string.Format("Post-{0:d3}_Settings", PostNr), "Name");
		        JMCStart(PostNr, ScreenNr, "[JMT] Exit of JMC for Screen-" + ScreenNr.ToString() + " of Post-" + PostNr.ToString() + " [" + PostName + "] and restarted process");
		        NotAllWindowHandlesFound=true;
		        return;
	        }
            Nornedex360Log("[JMT] Exit of JMC but could not find process !!!");
        }

        /// <summary>
        /// Copies only the top-level files of PathProg into PathWork. Each target is deleted first
        /// because File.Copy without overwrite throws on an existing file; a locked target makes
        /// Delete throw, and the exception leaves StartServer uncaught.
        /// </summary>
        private static void CopyFromProg2Work()
        {
            string TargetFile;
            DirectoryInfo dirProg = new DirectoryInfo(PathProg);
            foreach (FileInfo fileSrc in dirProg.GetFiles( "*.*", SearchOption.TopDirectoryOnly ))
            {
                TargetFile = PathWork + fileSrc.Name;
                File.Delete(TargetFile);
                File.Copy(fileSrc.FullName, TargetFile);
            }
        }
        /// <summary>
        /// Reads and deletes JMT.cmd, then handles one command per line. Each handled command runs
        /// on the watcher's thread and blocks it, and START can take up to 20 minutes. If the file
        /// cannot be read, for example because an earlier event already deleted it, the handler
        /// returns silently.
        /// </summary>
        private static void OnCommandFileCreated(object sender, EventArgs e)
        {
            int Pos, PostNr;
            string CmdList;
            try
            {
                StreamReader SR = new StreamReader(PathProg + "JMT.cmd");
                CmdList = SR.ReadToEnd();
                SR.Close();
                File.Delete(PathProg + "JMT.cmd");
            }
            catch { return; }

            string CmdListToLog;
            bool LogMessage = true;
            CmdListToLog = CmdList;

            // The loop ends once 3 or fewer characters remain, so a trailing fragment that short
            // is ignored.
            while (CmdList.Length > 3)
            {
                // Cmd runs up to the first space anywhere in the remaining text, else the first
                // CR, else LF, else the end; CmdOrg is the whole first line. Example: "RESTARTPOST
                // 3 2\r\nRELOAD" gives Cmd "RESTARTPOST" and CmdOrg "RESTARTPOST 3 2".
                Pos = CmdList.IndexOf(' ');
                if (Pos < 0) Pos = CmdList.IndexOf('\r');
                if (Pos < 0) Pos = CmdList.IndexOf('\n');
                if (Pos < 0) Pos = CmdList.Length;
                string Cmd = CmdList.Substring(0, Pos).ToUpper();
                Pos = CmdList.IndexOf('\r');
                if (Pos < 0) Pos = CmdList.IndexOf('\n');
                if (Pos < 0) Pos = CmdList.Length;
                string CmdOrg = CmdList.Substring(0, Pos).ToUpper();
                // Skips the line break and any other characters below a space, so the next pass
                // starts at the next line.
                for (; Pos < CmdList.Length; Pos++) if (CmdList[Pos] >= ' ') break;
                CmdList = CmdList.Substring(Pos);
                if (Cmd.CompareTo("STOP") == 0)
                {
                    StopServer();
                }
                else if (Cmd.CompareTo("START") == 0)
                {
                    StartServer();
                }
                else if (Cmd.CompareTo("RESTART") == 0)
                {
                    // "RESTART UPDATE" is 14 characters long and its characters 8 to 13 are
                    // "UPDATE", so that form is not logged.
                    if (CmdOrg.Length >= 14 && CmdOrg.Substring(8, 6).ToUpper().CompareTo("UPDATE") == 0)
                        LogMessage = false;
                    StopServer();
                    StartServer();
                }
                else if (Cmd.CompareTo("WM_ENDSESSION") == 0)
                {
                    // Interactive use only. A batch file is written that creates
                    // WaitRestartJMT.flg and loops until that file is gone, pausing about a second
                    // per pass with ping. It then starts jmt.exe --start. Next, the top-level
                    // window with the fixed server title is shown and sent WM_ENDSESSION, and a
                    // second later WM_CLOSE.
                    if (Environment.UserInteractive)
                    {
                        string FileBatch = "echo I >WaitRestartJMT.flg\r\n";
                        FileBatch += ":redo\r\n";
                        FileBatch += "if not exist WaitRestartJMT.flg goto end\r\n";
                        FileBatch += "ping -n 2 127.0.0.1 >nul\r\n";
                        FileBatch += "goto redo\r\n";
                        FileBatch += ":end\r\n";
                        FileBatch += "start JMT\\bin\\jmt.exe --start\r\n";
                        FileBatch += "exit\r\n";
                        if (File.Exists(PathNornedexRoot + "WaitRestartJMT.bat")) File.Delete(PathNornedexRoot + "WaitRestartJMT.bat");
                        StreamWriter SW = new StreamWriter(PathNornedexRoot + "WaitRestartJMT.bat");
                        SW.Write(FileBatch);
                        SW.Close();

                        Process PrcBatch = new Process();
                        PrcBatch.StartInfo.FileName = PathNornedexRoot + "WaitRestartJMT.bat";
                        PrcBatch.StartInfo.WorkingDirectory = PathNornedexRoot;
                        PrcBatch.StartInfo.UseShellExecute = true;
                        PrcBatch.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                        try
                        {
                            PrcBatch.Start();
                        }
                        catch { }
                        int hWnd = MessageHelper.FindWindow(null, "Solvetra Server");
                        if (hWnd != 0)
                        {
                            MessageHelper.ShowWindow(hWnd, 1 /*SW_SHOWNORMAL*/);
                            MessageHelper.SetForegroundWindow(hWnd);
                            MessageHelper.SendMessage(hWnd, WM_ENDSESSION, 0, 0);
                            System.Threading.Thread.Sleep(1000);
                            
                            MessageHelper.SendMessage(hWnd, WM_CLOSE, 0, 0);
                        }
                    }
                }
                else if (Cmd.CompareTo("RELOAD") == 0)
                {
                    // The flag is held only for the duration of this stop/start pair, which keeps
                    // the work copy and sends JMS WM_ENDSESSION instead of WM_CLOSE.
                    ReloadOnlyFlag = true;
                    LogMessage = false;
                    StopServer();
                    StartServer();
                    ReloadOnlyFlag = false;
                }
                else if (Cmd.CompareTo("RESETALLJMCEXCEPT") == 0)
                {
                    // Expects one space and a number after the command, otherwise Substring or
                    // Convert.ToInt32 throws and the rest of the file is not handled. The JMC at
                    // post i, screen k has the number (i-1)*5+k, e.g. post 2 screen 3 → 8. All
                    // other JMC windows get WM_USER+12 with that number.
                    int JMCExceptNr = Convert.ToInt32(CmdOrg.Substring(Cmd.Length + 1));
                    LogMessage = false;
                    for (int i = 1; i <= PostCount; i++)
                    {
                        for (int k = 1; k <= 4; k++)
                        {
                            if (JMChWnd[i, k] != 0 && (JMCExceptNr != (((i - 1) * 5) + k)) )
                            {
                                MessageHelper.PostMessage(JMChWnd[i, k], WM_USER + 12, JMCExceptNr, 0);
                            }
                        }
                    }
                }
                else if (Cmd.CompareTo("RESTARTPOST") == 0)
                {
                    // The form is "RESTARTPOST post [screen]": "3 2" gives Pos 1, ScreenNr 2 and
                    // PostNr 3, and "3" alone gives ScreenNr 0, which restarts the whole post.
                    // Posts outside 1..PostCount are ignored.
                    int ScreenNr = 0;
                    string WholeCmd = CmdOrg.Substring(Cmd.Length + 1).Trim();
                   
                    Pos = WholeCmd.IndexOf(" ");
                    if (Pos > 0)
                    {
                        ScreenNr = Convert.ToInt32(WholeCmd.Substring(Pos + 1));
                        WholeCmd = WholeCmd.Substring(0, Pos);
                    }
                    PostNr = Convert.ToInt32(WholeCmd);

                    if (PostNr > 0 && PostNr <= PostCount)
                    {
                        string PostName = ini.IniReadValue(string.Format("Post-{0:d3}_Settings", PostNr), "Name");

                        // A screen number above 4 is outside the array and throws. The flag makes
                        // JMC_Exited restart the screen at once; the return also ends the handler,
                        // so nothing is logged and later lines of the file are not handled.
                        if (ScreenNr > 0)
                        {
                            JMCReset[PostNr, ScreenNr] = true;
                            if (JMChWnd[PostNr, ScreenNr] != 0)
                            {
                                MessageHelper.PostMessage(JMChWnd[PostNr, ScreenNr], WM_CLOSE, 0, 0); // send close message to jmc-x_y
                            }
                            return;
                        }
                        else
                        {
                            CmdListToLog += " [" + PostName + "]";

                            // Reset flags are set before any close or kill, so the Exited handlers
                            // take the immediate restart path.
                            JMHReset[PostNr] = true;
                            if (JMHhWnd[PostNr] != 0)
                            {
                                MessageHelper.PostMessage(JMHhWnd[PostNr], WM_CLOSE, 0, 0); // send close message to jmh
                            }
                            else
                            {
                                // With no window handle the process is killed directly; a null
                                // slot throws inside the try and is ignored.
                                try { JMH[PostNr].Kill(); }
                                catch { }
                            }
                            System.Threading.Thread.Sleep(500);

                            for (int i = 1; i <= 4; i++)
                            {
                                JMCReset[PostNr, i] = true;
                                if (JMChWnd[PostNr, i] != 0)
                                {
                                    MessageHelper.PostMessage(JMChWnd[PostNr, i], WM_CLOSE, 0, 0); // send close message to jmc-x_y
                                }
                                else
                                {
                                    try { JMC[PostNr, i].Kill(); }
                                    catch { }
                                }
                                System.Threading.Thread.Sleep(200);
                            }

                            bool ProcessedOK = true;

                            // Reuses Pos as a counter: up to 30 one-second checks for the Exited
                            // handlers to clear all five reset flags of the post.
                            for (Pos = 0; Pos < 30; Pos++)
                            {
                                if (ServerShuttingDown) return;                              
                                ProcessedOK = true;
                                if (JMHReset[PostNr]) ProcessedOK = false;
                                for (int i = 1; i <= 4; i++)
                                {
                                    if (JMCReset[PostNr, i]) ProcessedOK = false;
                                }
                                if (ProcessedOK) break;
                                System.Threading.Thread.Sleep(1000);
                            }

                            // Processes that did not restart in time are killed again; their reset
                            // flags are still set, so their Exited handlers restart them without
                            // delay.
                            if (!ProcessedOK)
                            {
                                try { JMH[PostNr].Kill(); }
                                catch { }
                                System.Threading.Thread.Sleep(500);
                                for (int i = 1; i <= 4; i++)
                                {
                                    try { JMC[PostNr, i].Kill(); }
                                    catch { }
                                    System.Threading.Thread.Sleep(200);
                                }
                            }
                        }
                    }
                }
            }
            // Line breaks become dots so that the entry fits on one line. The "Processing" prefix
            // keeps this entry out of the event log, because Nornedex360Log skips messages
            // starting with that word.
            if (LogMessage) Nornedex360Log(("Processing JMT.cmd : " + CmdListToLog).Replace('\r', '.').Replace('\n', '.'));
        }

        /// <summary>
        /// Finds the first "__VIEWSTATE" in the page and returns the text between the next value="
        /// and the following quote, URL-encoded. Returns "" if the name does not occur at all.
        /// </summary>
        private static string ExtractViewState(string s)
        {
            string viewStateNameDelimiter = "__VIEWSTATE";
            string valueDelimiter = "value=\"";

            int iStart = s.IndexOf(viewStateNameDelimiter);
            if (iStart < 0) return "";
            int iValueStart = s.IndexOf(valueDelimiter, iStart) + valueDelimiter.Length;
            int iValueEnd = s.IndexOf("\"", iValueStart);

            return HttpUtility.UrlEncodeUnicode(s.Substring(iValueStart, iValueEnd - iValueStart));
        }
        /// <summary>
        /// Same extraction as ExtractViewState, for the __EVENTVALIDATION hidden field.
        /// </summary>
        private static string ExtractEventValidation(string s)
        {
            string eventValidationNameDelimiter = "__EVENTVALIDATION";
            string valueDelimiter = "value=\"";

            int iStart = s.IndexOf(eventValidationNameDelimiter);
            if (iStart < 0) return "";
            int iValueStart = s.IndexOf(valueDelimiter, iStart) + valueDelimiter.Length;
            int iValueEnd = s.IndexOf("\"", iValueStart);

            return HttpUtility.UrlEncodeUnicode(s.Substring(iValueStart, iValueEnd - iValueStart));
        }
        /// <summary>
        /// Does nothing during shutdown. Writes the message to the event log as an error unless it
        /// starts with "PROCESSING" in any case. It then fetches the remote form page, copies its
        /// two hidden fields, and posts the message with SerialNr, Password and the ERROR command
        /// back to the same page. Only network errors (WebException) are swallowed.
        /// </summary>
        private static void Nornedex360Log(string ErrorMessage)
        {
            if (ServerShuttingDown == true) return;
            string Page = "https://svc.logservice.example/svc.aspx";

            if (ErrorMessage.Length < 10 || ErrorMessage.Substring(0, 10).ToUpper() != "PROCESSING")
            {
                if (eLog != null) eLog.WriteEntry(ErrorMessage, System.Diagnostics.EventLogEntryType.Error);
            }
            
            try 
            {
                HttpWebRequest wrGETURL = (HttpWebRequest)WebRequest.Create(Page);
                wrGETURL.Method = "POST";
                wrGETURL.ContentType = "application/x-www-form-urlencoded";

                StreamWriter requestWriter = new StreamWriter(wrGETURL.GetRequestStream());
                // Closing the request stream without writing sends an empty POST body; the
                // response is the form page whose hidden fields are needed below.
                requestWriter.Close();

                HttpWebResponse responseGET = (HttpWebResponse)wrGETURL.GetResponse();
                StreamReader GetURLResponse = new StreamReader(responseGET.GetResponseStream());
                string Line = GetURLResponse.ReadToEnd();
                GetURLResponse.Close();

                string viewState = ExtractViewState(Line);
                string eventValidation = ExtractEventValidation(Line);

                // The hidden-field values are already URL-encoded by the extract methods; the
                // remaining values are encoded here.
                string POSTErrorLog = string.Format("__VIEWSTATE={0}&__EVENTVALIDATION={1}&boxSerialNr={2}&boxPassword={3}&boxCMD=ERROR&boxMessage={4}&btnSubmit=Submit",
                                        viewState, eventValidation, HttpUtility.UrlEncode(SerialNr), HttpUtility.UrlEncode(Password), HttpUtility.UrlEncode(ErrorMessage));
                HttpWebRequest wrERROR = WebRequest.Create(Page) as HttpWebRequest;
                wrERROR.Method = "POST";
                wrERROR.ContentType = "application/x-www-form-urlencoded";
                StreamWriter writer = new StreamWriter(wrERROR.GetRequestStream());
                writer.Write(POSTErrorLog);
                writer.Close();
                HttpWebResponse responseERROR = (HttpWebResponse)wrERROR.GetResponse();
                StreamReader srERROR = new StreamReader(responseERROR.GetResponseStream());
                Line = srERROR.ReadToEnd();
                srERROR.Close();
            }
            catch (WebException)
            {
            }
        }
        /// <summary>
        /// P/Invoke declarations for user32 window functions, with window handles passed as int;
        /// the static methods are what the supervisor code calls.
        /// </summary>
        public class MessageHelper
        {
            public const int WM_USER = 0x400;
            public const int WM_COPYDATA = 0x4a;
            [DllImport("User32.dll")]
            static extern int RegisterWindowMessage (string lpString);
            [DllImport("User32.dll")]
            public static extern int FindWindow(string lpClassName, string lpWindowName);
            [DllImport("User32.dll")]
            public static extern int GetParent(int hWnd);
            [DllImport("User32.dll")]
            public static extern int GetWindow(int hWnd, uint uCmd);
            [DllImport("user32.dll")]
            public static extern uint GetWindowThreadProcessId(int hWnd, out uint lpdwProcessId);

            /// <summary>
            /// The ANSI string pointer is marshalled into lpData; cbData must state its byte length
            /// for the receiver.
            /// </summary>
            [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)]
            public struct COPYDATASTRUCT
            {
                public IntPtr dwData;
                public int cbData;
                [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)]
                public string lpData;
            }
            [System.Runtime.InteropServices.DllImport("User32.dll")]
            public static extern int SendMessage(int hWnd, int Msg, int wParam, ref COPYDATASTRUCT lParam);
            [System.Runtime.InteropServices.DllImport("User32.dll")]
            public static extern int PostMessage(int hWnd, int Msg, int wParam, ref COPYDATASTRUCT lParam);
            [System.Runtime.InteropServices.DllImport("User32.dll")]
            public static extern int SendMessage(int hWnd, int Msg, int wParam, int lParam);
            [System.Runtime.InteropServices.DllImport("User32.dll")]
            public static extern int PostMessage(int hWnd, int Msg, int wParam, int lParam);
	        [DllImport("User32.dll")]
            public static extern bool SetForegroundWindow(int hWnd);
            [DllImport("user32.dll")]
            public static extern bool ShowWindow(int hWnd, int nCmdShow);

            [DllImport("user32.dll")]
            public static extern int GetWindowText(int hWnd, StringBuilder text, int count);
            /// <summary>
            /// Returns 0 when the call times out or fails; flags 0 asks for a normal wait, and
            /// result receives the window's reply to the message.
            /// </summary>
            [DllImport("user32.dll", SetLastError = true, CharSet = CharSet.Auto)]
            public static extern int SendMessageTimeout(int windowHandle, int Msg, int wParam, int lParam, int flags, uint timeout, out int result);

            public bool bringAppToFront(int hWnd)
            {
                return SetForegroundWindow(hWnd);
            }

		    /// <summary>
		    /// Sends msg with WM_COPYDATA, tagged 100 in dwData, and only for a positive handle.
		    /// cbData adds 1 for the terminating null: "ABC" in a single-byte default encoding is 3
		    /// bytes, so cbData is 4.
		    /// </summary>
		    public int sendWindowsStringMessage(int hWnd, int wParam, string msg) 
		    {
			    int result = 0;
			    if (hWnd > 0)
			    {
				    byte[] sarr = System.Text.Encoding.Default.GetBytes(msg);
				    int len = sarr.Length;
				    COPYDATASTRUCT cds;
                    cds.dwData = (IntPtr) 100; 
				    cds.lpData = msg; 
				    cds.cbData = len+1; 
				    result=SendMessage(hWnd, WM_COPYDATA, wParam, ref cds);
			    }
			    return(result);
		    }

		    /// <summary>
		    /// Returns 0 without sending when the handle is not positive.
		    /// </summary>
		    public int sendWindowsMessage(int hWnd, int Msg, int wParam, int lParam) 
		    {
			    int result = 0;
			    if (hWnd > 0)
			    {   
                    result = SendMessage(hWnd, Msg, wParam, lParam);
			    }
			    return (result);
		    }			

		    public int getWindowId(string className, string windowName) 
		    {
			    return(FindWindow(className, windowName));
		    }
	    }
        /// <summary>
        /// Thin wrapper around the kernel32 private-profile functions for one INI file path.
        /// </summary>
        public class IniFile
        {
            public string path;

            [DllImport("kernel32")]
            private static extern long WritePrivateProfileString(string section, string key, string val, string filePath);
            [DllImport("kernel32")]
            private static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);

            /// <summary>
            /// INIFile Constructor.
            /// </summary>
            public IniFile(string INIPath)
            {
                path = INIPath;
            }
            /// <summary>
            /// Write Data to the INI File
            /// </summary>
            public void IniWriteValue(string Section, string Key, string Value)
            {
                WritePrivateProfileString(Section, Key, Value, this.path);
            }

            /// <summary>
            /// Read Data Value From the Ini File
            /// </summary>
            public string IniReadValue(string Section, string Key)
            {
                // Values longer than the 255-character buffer are truncated, and a missing section
                // or key returns the "" default.
                StringBuilder temp = new StringBuilder(255);
                GetPrivateProfileString(Section, Key, "", temp, 255, this.path);
                return temp.ToString();

            }
        }
    }
}
