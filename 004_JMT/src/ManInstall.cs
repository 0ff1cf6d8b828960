/*
 * Shows a small fixed window for choosing how the server program runs, and for installing,
 * starting, stopping or removing it. There are three ways: a Windows service named JMT, shortcuts
 * that start this executable at logon, or a registry value "Mono" that hands the work to a
 * separate JMD program. The Load event and a 250 ms timer both call UpdateForm. It re-reads the
 * registry, the service list, the startup folder, and the running processes and windows. It then
 * sets the check boxes and enables the group boxes and buttons that fit the mode it detects. The
 * click handlers only change outside state and leave the display to the next tick. The other
 * buttons open Explorer, a command prompt, Task Manager, the network and firewall control panels,
 * or a copy folder read from an ini file.
 */
using System;
using System.ComponentModel;
using System.Configuration.Install;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using IWshRuntimeLibrary;
using Microsoft.Win32;
using static JMT.JMT_Code;
using File = System.IO.File;

namespace JMT
{
    /// <summary>
    /// The form keeps no mode state of its own: the check boxes are a view that UpdateForm rebuilds
    /// from the system on each timer tick.
    /// </summary>
    public class ManInstall : Form
    {
        /// <summary>
        /// Fills lpszPath with the path of the special folder chosen by a CSIDL value. Callers pass
        /// a 260-character buffer and fCreate false, so a missing folder is not created.
        /// </summary>
        [DllImport("shell32.dll", EntryPoint = "SHGetSpecialFolderPath")]
        private static extern bool SHGetSpecialFolderPath(
            IntPtr hwndOwner,
            [Out] StringBuilder lpszPath,
            int nFolder, bool fCreate);

        /// <summary>
        /// btnLogonStop_Click sends this message first and then WM_CLOSE one second later.
        /// </summary>
        private static int WM_ENDSESSION = 0x0016;

        private const int WM_CLOSE = 0x0010;

        /// <summary>
        /// CSIDL values passed to SHGetSpecialFolderPath: the all-users desktop, and the Program
        /// Files folder under which JMD.exe is looked for.
        /// </summary>
        private const int CSIDL_COMMON_DESKTOPDIRECTORY = 0x19;
        private const int CSIDL_PROGRAM_FILES = 0x26;


        /// <summary>
        /// The field is static, yet each constructor call assigns it anew. UpdateForm and
        /// btnUSBStick_Click read the CopySettings/CopyPath entry from it.
        /// </summary>
        private static IniFile ini;
        /// <summary>
        /// UpdateForm checks this flag at its start and clears it at its end.
        /// </summary>
        private bool UpdateFormBusy = false;

        private IContainer components;
        private CheckBox chkAsService;
        private CheckBox chkServiceRunning;
        private GroupBox grpBoxService;
        private Button btnCmd32;
        private Button btnJMS;
        private Button btnJMC;
        private Button btnNornedexFolder;
        private Button btnServiceInstall;
        private Button btnServiceRemove;
        private Button btnServiceStart;
        private Button btnServiceStop;
        private Button btnTaskManager;
        private Button btnNetwork;
        private Button btnFirewall;
        private Button btnUSBStick;
        private GroupBox grpBoxLogon;
        private CheckBox chkLogonRunning;
        private CheckBox chkOnLogon;
        private Button btnLogonStop;
        private Button btnLogonStart;
        private Button btnLogonRemove;
        private Button btnLogonInstall;
        private GroupBox grpBoxMono;
        private Button btnMonoStop;
        private CheckBox chkMonoRunning;
        private Button btnMonoStart;
        private CheckBox chkMono;
        private Button btnMonoRemove;
        private Button btnMonoInstall;
        private Button btnJMD;
        private System.Windows.Forms.Timer timer1;
        private Button btnInstallJMD;

        public ManInstall()
        {
            // Creates the controls and an already enabled timer whose ticks call UpdateForm. Ticks
            // arrive through the message loop, so ini is assigned below before the first
            // UpdateForm reads it.
            InitializeComponent();
            // The file name is appended with no separator, so PathNornedexRoot must end in a
            // backslash. The jms.exe and jmc.exe working directories are built the same way with
            // "prog".
            ini = new IniFile(JMTInstall.PathNornedexRoot + "prog\\jms.ini");



        }


        private void ManInstall_Load(object sender, EventArgs e)
        {
            // Fills the controls once at load, before the first 250 ms tick.
            UpdateForm(sender, e);

        }

        private void grpBoxService_Enter(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Derives the whole display in a fixed order of precedence: the Mono registry value first,
        /// then an installed service named JMT, then the startup-folder shortcut. If none is found,
        /// all three groups are enabled. Example: Mono = "1" with a JMD process alive enables only
        /// the mono group, turns Stop on and Start and Remove off, and never reads the service
        /// list.
        /// </summary>
        private void UpdateForm(Object sender, EventArgs e)
        {
            if (UpdateFormBusy == true)
                return;

            // These are reset here because the service loop below only ever sets them to true.
            chkAsService.Checked = false;
            chkServiceRunning.Checked = false;

            // CreateSubKey opens the key, or creates it when it is missing, so this also works on
            // a fresh machine but needs write access to HKLM. A missing value reads as "0".
            RegistryKey RegKey = Registry.LocalMachine.CreateSubKey(@"Software\Solvetra\JMS", RegistryKeyPermissionCheck.ReadWriteSubTree);
            if ((String)RegKey.GetValue("Mono", "0") == "1")
                chkMono.Checked = true;
            else
                chkMono.Checked = false;
            RegKey.Close();



            if (chkMono.Checked)
            {
                grpBoxMono.Enabled = true;
                grpBoxService.Enabled = false;
                grpBoxLogon.Enabled = false;

                // Once the flag is set, Mono mode offers no Install step. Remove is offered only
                // while no JMD process runs.
                btnMonoInstall.Enabled = false;
                chkMonoRunning.Checked = false;

                // Any process named JMD counts as running.
                if (Process.GetProcessesByName("JMD").Length > 0)
                {
                    chkMonoRunning.Checked = true;
                }


                if (chkMonoRunning.Checked)
                {
                    btnMonoStop.Enabled = true;
                    btnMonoStart.Enabled = false;
                    btnMonoRemove.Enabled = false;
                }
                else
                {
                    btnMonoRemove.Enabled = true;
                    btnMonoStop.Enabled = false;
                    btnMonoStart.Enabled = true;
                }
            }
            else
            {


                chkMonoRunning.Checked = false;
                btnMonoStop.Enabled = false;
                btnMonoStart.Enabled = false;
                btnMonoInstall.Enabled = true;
                btnMonoRemove.Enabled = false;
                



                try
                {

                    // Scans every installed service for the exact name JMT. Any exception while
                    // listing leaves both boxes false, which then reads as not installed.
                    foreach (var service in ServiceController.GetServices())
                    {
                        if (service.ServiceName == "JMT")
                        {
                            chkAsService.Checked = true;
                            if (service.Status == ServiceControllerStatus.Running)
                                chkServiceRunning.Checked = true;
                            break;
                        }
                    }
                }
                catch
                {
                }
                // JMS is re-enabled on every pass and turned off only when the service is running.
                btnJMS.Enabled = true;

                if (chkAsService.Checked)
                {
                    grpBoxService.Enabled = true;
                    grpBoxMono.Enabled = false;
                    grpBoxLogon.Enabled = false;

                    btnServiceInstall.Enabled = false;
                    if (chkServiceRunning.Checked)
                    {
                        btnServiceStop.Enabled = true;
                        btnServiceStart.Enabled = false;
                        btnServiceRemove.Enabled = false;
                        btnJMS.Enabled = false;
                    }
                    else
                    {
                        btnServiceStop.Enabled = false;
                        btnServiceStart.Enabled = true;
                        btnServiceRemove.Enabled = true;
                    }
                }
                else //jmt as service is false
                {
                    btnServiceRemove.Enabled = false;
                    btnServiceInstall.Enabled = true;
                    btnServiceStart.Enabled = false;
                    btnServiceStop.Enabled = false;

                    // The common startup shortcut written by btnLogonInstall_Click is the only
                    // marker of logon mode, so this file name must match the one used there.
                    if (File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup) + "\\Solvetra Server.lnk"))
                    {
                        grpBoxLogon.Enabled = true;
                        grpBoxMono.Enabled = false;
                        grpBoxService.Enabled = false;

                        chkOnLogon.Checked = true;
                        chkLogonRunning.Checked = false;
                        btnLogonInstall.Enabled = false;
                        try
                        {

                            // This form runs inside a JMT process itself, so its own process id is
                            // skipped. Any other process named JMT counts as the logon instance
                            // running.
                            var currentProcess = Process.GetCurrentProcess();
                            foreach (var runningProcess in Process.GetProcessesByName("JMT"))
                            {
                                if (runningProcess.Id != currentProcess.Id)
                                {
                                    chkLogonRunning.Checked = true;
                                    grpBoxMono.Enabled = false;
                                    grpBoxService.Enabled = false;
                                    break;
                                }
                            }
                        }
                        catch
                        {

                        }

                        if (chkLogonRunning.Checked)
                        {
                            btnLogonStart.Enabled = false;
                            btnLogonStop.Enabled = true;
                            btnLogonRemove.Enabled = false;
                        }
                        else
                        {
                            btnLogonStart.Enabled = true;
                            btnLogonStop.Enabled = false;
                            btnLogonRemove.Enabled = true;
                        }
                    }
                    else  // geen onlogon
                    {
                        btnLogonInstall.Enabled = true;
                        btnLogonRemove.Enabled = false;
                        btnLogonStart.Enabled = false;
                        btnLogonStop.Enabled = false;
                        chkOnLogon.Checked = false;
                        chkLogonRunning.Checked = false;
                    }
                }
            }

            // This branch is reached only when no mode is detected. JMC is then enabled only if a
            // top-level window with the JMS title exists.
            if (chkMono.Checked==false && chkAsService.Checked==false && chkOnLogon.Checked==false)
            {
                grpBoxService.Enabled = true;
                grpBoxLogon.Enabled = true;
                grpBoxMono.Enabled = true;
    
                // JMC
                if (MessageHelper.FindWindow(null, "JMS - Solvetra Windows Server") > 0)
                {
                    btnJMC.Enabled = true;
                }
                else
                {
                    btnJMC.Enabled = false;
                }
            }
            else
                btnJMC.Enabled = false;



            // JMD
            if (MessageHelper.FindWindow("THE_JMD", null) > 0)
            {
                btnJMD.Enabled = true;
                btnInstallJMD.Visible = false;
            }
            else
            {
                // No JMD window is open. The Install JMD button, which sits at the same spot as
                // btnJMD, is shown only when JMD.exe is missing under Program Files.
                StringBuilder programFilesPath = new StringBuilder(260);
                SHGetSpecialFolderPath(IntPtr.Zero, programFilesPath, CSIDL_PROGRAM_FILES, false);
                if(!File.Exists(programFilesPath.ToString() + @"\Solvetra\JMD\JMD.exe"))
                {
                    btnInstallJMD.Visible = true;
                    btnJMD.Enabled = false;
                }
                else
                {
                    btnInstallJMD.Visible = false;
                    // JMD is installed but not open, so the button is enabled only while a server
                    // mode runs or Mono is set. For example, a running service enables it; nothing
                    // installed leaves it off.
                    if (chkLogonRunning.Checked || chkServiceRunning.Checked || chkMono.Checked)
                    {
                        btnJMD.Enabled = true;
                    }
                    else
                    {
                        btnJMD.Enabled = false;
                    }
                }
            }


            // The folder is re-read from the ini file on every tick, so the button follows the
            // folder appearing or disappearing.
            if (Directory.Exists(ini.IniReadValue("CopySettings", "CopyPath"))==true)
                btnUSBStick.Enabled = true;
            else
                btnUSBStick.Enabled = false;
            UpdateFormBusy = false;
        }


        private void btnServiceInstall_Click(object sender, EventArgs e)
        {
            // InstallHelper with only the assembly path runs the installer classes of this
            // executable, as installutil would. Exceptions are swallowed; the next tick shows
            // whether the JMT service now exists.
            try
            {
                // install the service only, assume it was already registered as application
                ManagedInstallerClass.InstallHelper(
                    new string[] { Assembly.GetExecutingAssembly().Location });
            }
            catch
            {
            }
        }

        private void btnServiceRemove_Click(object sender, EventArgs e)
        {
            try
            {
                // The /u switch runs the same installers in uninstall mode.
                ManagedInstallerClass.InstallHelper(
                    new string[] { "/u", Assembly.GetExecutingAssembly().Location });
            }
            catch
            {
            }
            StringBuilder desktopPath = new StringBuilder(260);
            SHGetSpecialFolderPath(IntPtr.Zero, desktopPath,
                CSIDL_COMMON_DESKTOPDIRECTORY, false);
            // Also deletes the desktop restart shortcut. File.Delete does not throw when the file
            // is absent.
            File.Delete(desktopPath.ToString() + @"\Herstarten Solvetra Server.lnk");
        }

        private void btnServiceStart_Click(object sender, EventArgs e)
        {
            try
            {
                // Starts each service named JMT. Exceptions, such as the one thrown when the
                // service is already running, are caught and ignored.
                foreach (var service in ServiceController.GetServices())
                {
                    if (service.ServiceName == "JMT")
                    {
                        service.Start();
                    }
                }
            }
            catch
            {
            }
        }

        private void btnServiceStop_Click(object sender, EventArgs e)
        {
            try
            {
                // Stops each service named JMT; exceptions are ignored as in
                // btnServiceStart_Click.
                foreach (var service in ServiceController.GetServices())
                {
                    if (service.ServiceName == "JMT")
                    {
                        service.Stop();
                    }
                }
            }
            catch
            {
            }
        }

        private void btnNornedexFolder_Click(object sender, EventArgs e)
        {
            ProcessStartInfo si = new ProcessStartInfo("Explorer.exe", JMTInstall.PathNornedexRoot) {WindowStyle = ProcessWindowStyle.Normal };
            Process.Start(si);
        }

        private void btnCmd32_Click(object sender, EventArgs e)
        {
            ProcessStartInfo si = new ProcessStartInfo("cmd.exe") {WorkingDirectory = JMTInstall.PathNornedexRoot};
            Process.Start(si);
        }

        private void btnJMS_Click(object sender, EventArgs e)
        {
            // While JMD runs in Mono mode, the window titled "Mono database" is brought forward
            // instead of jms.exe being started.
            if (chkMonoRunning.Checked)
            {
                int hWnd = MessageHelper.FindWindow(null, "Mono database");
                MessageHelper.ShowWindow(hWnd, 1);
                MessageHelper.SetForegroundWindow(hWnd);
                MessageHelper.ShowWindow(hWnd, 10);
                return;
            }

            // An existing JMS window is restored and brought to the front, so no second copy is
            // launched. Otherwise jms.exe starts with the prog folder under the root path as its
            // working directory.
            int hWndJMS = MessageHelper.FindWindow(null, "JMS - Solvetra Windows Server");
            if (hWndJMS > 0)
            {
                MessageHelper.ShowWindow(hWndJMS, 1);
                MessageHelper.SetForegroundWindow(hWndJMS);
                MessageHelper.ShowWindow(hWndJMS, 10);
                return;

            }

            ProcessStartInfo si = new ProcessStartInfo("jms.exe") { WorkingDirectory = JMTInstall.PathNornedexRoot+"prog"};
            Process.Start(si);
        }

        private void btnJMC_Click(object sender, EventArgs e)
        {
            // FindWindow compares the whole title, so the trailing space in this string is part of
            // the match.
            int hWnd = MessageHelper.FindWindow(null, "Solvetra nv ");
            if (hWnd > 0)
            {
                MessageHelper.ShowWindow(hWnd, 1);
                MessageHelper.SetForegroundWindow(hWnd);
                MessageHelper.ShowWindow(hWnd, 10);
                return;
            }

            ProcessStartInfo si = new ProcessStartInfo("jmc.exe ") { WorkingDirectory = JMTInstall.PathNornedexRoot+ "prog" };
            Process.Start(si);
        }

        private void btnTaskManager_Click(object sender, EventArgs e)
        {
            Process.Start("taskmgr.exe");
        }

        private void btnNetwork_Click(object sender, EventArgs e)
        {
            // Opens the Control Panel applet given as the argument; btnFirewall_Click does the
            // same with firewall.cpl.
            ProcessStartInfo si = new ProcessStartInfo("control.exe", "ncpa.cpl");
            Process.Start(si);
        }

        private void btnFirewall_Click(object sender, EventArgs e)
        {
            ProcessStartInfo si = new ProcessStartInfo("control.exe", "firewall.cpl");
            Process.Start(si);
        }

        private void grpBoxLogon_Enter(object sender, EventArgs e)
        {

        }



        private void btnMonoInstall_Click(object sender, EventArgs e)
        {

            // Setting Mono to "1" switches UpdateForm to Mono mode on its next tick. The desktop
            // restart shortcut is deleted as well.
            RegistryKey RegKey = Registry.LocalMachine.CreateSubKey(@"Software\Solvetra\JMS", RegistryKeyPermissionCheck.ReadWriteSubTree);
            RegKey.SetValue("Mono", "1");
            RegKey.Close();
            StringBuilder desktopPath = new StringBuilder(260);
            SHGetSpecialFolderPath(IntPtr.Zero, desktopPath,
                CSIDL_COMMON_DESKTOPDIRECTORY, false);
            File.Delete(desktopPath.ToString() + @"\Herstarten Solvetra Server.lnk");
        }

        private void btnMonoRemove_Click(object sender, EventArgs e)
        {
            RegistryKey RegKey = Registry.LocalMachine.CreateSubKey(@"Software\Solvetra\JMS", RegistryKeyPermissionCheck.ReadWriteSubTree);
            // Writes "0" instead of deleting the value; UpdateForm treats anything other than "1"
            // as off.
            RegKey.SetValue("Mono", "0");
            RegKey.Close();
        }

        private void btnLogonInstall_Click(object sender, EventArgs e)
        {
            // The same file name goes to three folders. i = 0 is the common startup folder, the
            // one UpdateForm checks. i = 1 is the all-users desktop. i = 2 is a subfolder of the
            // current user's Start-menu Programs folder, created if it is missing.
            string shortcutName = "Solvetra Server.lnk";

            // startup en program en desktop
            for (int i = 0; i <= 2; i++)
            {
                // Each location has its own try, so an exception in one, such as missing write
                // access, does not stop the others.
                try
                {
                    string shortcutPath = "";

                    if (i == 0)
                    {
                        shortcutPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup);
                    }
                    if (i == 1)
                    {
                        StringBuilder path = new StringBuilder(260);
                        SHGetSpecialFolderPath(IntPtr.Zero, path,
                            CSIDL_COMMON_DESKTOPDIRECTORY, false);
                        shortcutPath = path.ToString();
                    }
                    if (i == 2)
                    {
                        shortcutPath = Environment.GetFolderPath(Environment.SpecialFolder.Programs);
                        if (shortcutPath.Substring(shortcutPath.Length - 1) != "\\") shortcutPath = shortcutPath + "\\";
                        shortcutPath = shortcutPath + "Solvetra\\";
                        Directory.CreateDirectory(shortcutPath);
                    }

                    // The WshShell object is created from its COM class id at run time and is used
                    // only to build and save the .lnk file.
                    WshShell wshShell = (WshShell)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("72C24DD5-D70A-438B-8A42-98424B88AFB8")));
                    // Adds a backslash only when the path lacks one. For example,
                    // C:\Users\Public\Desktop becomes C:\Users\Public\Desktop\ before the file
                    // name is appended.
                    if (shortcutPath.Substring(shortcutPath.Length - 1) != "\\") shortcutPath = shortcutPath + "\\";
                    IWshShortcut Shortcut = (IWshShortcut)wshShell.CreateShortcut(shortcutPath + shortcutName);
                    // The shortcut relaunches this same executable with --start;
                    // btnLogonStart_Click passes --start2 instead.
                    Shortcut.TargetPath = System.Windows.Forms.Application.ExecutablePath;
                    Shortcut.Arguments = "--start"; // Extra parameter toevoegen.
                    Shortcut.IconLocation = System.Windows.Forms.Application.ExecutablePath;
                    Shortcut.Description = "Manueel opstarten Solvetra Server";
                    Shortcut.Save();
                }
                catch
                {

                }
            }

            // herstart shortcut maken

            // Pad naar de snelkoppeling
            StringBuilder desktopPath = new StringBuilder(260);
            // A second shortcut on the all-users desktop points at jmt-rest.bat under the root
            // path. It is outside the loop's try, so an exception here reaches the caller.
            SHGetSpecialFolderPath(IntPtr.Zero, desktopPath,
                CSIDL_COMMON_DESKTOPDIRECTORY, false);
            string appLnk = desktopPath.ToString() + @"\Herstarten Solvetra Server.lnk";

            // Maak een nieuwe WshShell-instantie
            WshShell wShell = (WshShell)Activator.CreateInstance(
                Type.GetTypeFromCLSID(
                    new Guid("72C24DD5-D70A-438B-8A42-98424B88AFB8")));

            // Maak de snelkoppeling
            IWshShortcut WshShortcut = (IWshShortcut)wShell.CreateShortcut(appLnk);

            // Stel de doelverwijzing in op de toepassing
            WshShortcut.TargetPath = JMTInstall.PathNornedexRoot+@"\JMT\Bin\jmt-rest.bat";
            WshShortcut.Arguments = "";
            WshShortcut.IconLocation = JMTInstall.PathNornedexRoot+@"\JMT\Bin\jmt-rest.ico";
            WshShortcut.Description = "Herstarten Solvetra Server";

            // Sla de snelkoppeling op
            WshShortcut.Save();
        }

        private void btnLogonRemove_Click(object sender, EventArgs e)
        {
            // Mirrors btnLogonInstall_Click: the same three folders, each in its own try, then the
            // restart shortcut. Deleting the startup copy is what makes UpdateForm stop reporting
            // logon mode.
            string shortcutName = "Solvetra Server.lnk";


            // startup en program en desktop
            for (int i = 0; i <= 2; i++)
            {
                try
                {
                    string shortcutPath = "";

                    if (i == 0) { shortcutPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup); }
                    if (i == 1)
                    {
                        StringBuilder path = new StringBuilder(260);
                        SHGetSpecialFolderPath(IntPtr.Zero, path,
                            CSIDL_COMMON_DESKTOPDIRECTORY, false);
                        shortcutPath = path.ToString();
                    }

                    if (i == 2)
                    {

                        shortcutPath = Environment.GetFolderPath(Environment.SpecialFolder.Programs);
                        if (shortcutPath.Substring(shortcutPath.Length - 1) != "\\") shortcutPath = shortcutPath + "\\";
                        shortcutPath = shortcutPath + "Solvetra\\";
                        Directory.CreateDirectory(shortcutPath);
                    }
                    if (shortcutPath.Substring(shortcutPath.Length - 1) != "\\") shortcutPath = shortcutPath + "\\";
                    System.IO.File.Delete(shortcutPath + shortcutName);

                }
                catch
                {

                }
            }

            // remove restart-shorcut
            StringBuilder desktopPath = new StringBuilder(260);
            SHGetSpecialFolderPath(IntPtr.Zero, desktopPath,
                CSIDL_COMMON_DESKTOPDIRECTORY, false);
            System.IO.File.Delete(desktopPath.ToString() + @"\Herstarten Solvetra Server.lnk");

        }

        private void btnLogonStart_Click(object sender, EventArgs e)
        {
            Process p = new Process();
            p.StartInfo.UseShellExecute = true;
            // Starts another copy of this executable with --start2. The next tick then sees a
            // second JMT process and marks logon mode as running.
            p.StartInfo.WorkingDirectory = Environment.CurrentDirectory;
            p.StartInfo.FileName = System.Windows.Forms.Application.ExecutablePath;
            p.StartInfo.Arguments = "--start2";
            p.Start();
        }

        private void btnLogonStop_Click(object sender, EventArgs e)
        {
            // The process scan only checks that another JMT instance exists. The window to close
            // is found by its title, and the method returns after the first match.
            var currentProcess = Process.GetCurrentProcess();
            foreach (var runningProcess in Process.GetProcessesByName("JMT"))
            {
                if (runningProcess.Id != currentProcess.Id)
                {
                    int hWnd = MessageHelper.FindWindow(null, "Solvetra Server");
                    MessageHelper.ShowWindow(hWnd, 1);
                    MessageHelper.SetForegroundWindow(hWnd);
                    MessageHelper.SendMessage(hWnd, WM_ENDSESSION, 0, 0);
                    // This one-second sleep blocks the UI thread between the session-end message
                    // and WM_CLOSE.
                    Thread.Sleep(1000);
                    MessageHelper.SendMessage(hWnd, WM_CLOSE, 0, 0); // extra close, soms nodig?
                    return;
                }
            }

        }

        private void btnMonoStart_Click(object sender, EventArgs e)
        {
            // Starts JMD.exe from Program Files without setting a working directory, unlike
            // btnJMD_Click.
            StringBuilder programFilesPath = new StringBuilder(260);
            SHGetSpecialFolderPath(IntPtr.Zero, programFilesPath,
                CSIDL_PROGRAM_FILES, false);
            ProcessStartInfo si = new ProcessStartInfo(programFilesPath.ToString()+@"\Solvetra\JMD\JMD.exe");
            Process.Start(si);
        }

        private void btnMonoStop_Click(object sender, EventArgs e)
        {
            // WM_CLOSE goes to the window whose class is THE_JMD, the same class UpdateForm uses
            // to detect an open JMD.
            if (Process.GetProcessesByName("JMD").Length > 0)
            {
                int hWnd = MessageHelper.FindWindow("THE_JMD", null);
                MessageHelper.ShowWindow(hWnd, 1);
                MessageHelper.SetForegroundWindow(hWnd);
                MessageHelper.SendMessage(hWnd, WM_CLOSE, 0, 0);
            }

        }

        private void btnJMD_Click(object sender, EventArgs e)
        {
            // Brings an open JMD window forward. Otherwise JMD.exe is started with its own folder
            // as the working directory.
            int hWnd = MessageHelper.FindWindow("THE_JMD", null);
            if (hWnd > 0)
            {
                MessageHelper.ShowWindow(hWnd, 1);
                MessageHelper.SetForegroundWindow(hWnd);
                MessageHelper.ShowWindow(hWnd, 10);
                return;
            }

            StringBuilder programFilesPath = new StringBuilder(260);
            SHGetSpecialFolderPath(IntPtr.Zero, programFilesPath, CSIDL_PROGRAM_FILES, false);
            ProcessStartInfo si = new ProcessStartInfo(programFilesPath.ToString() + @"\Solvetra\JMD\JMD.exe") {WorkingDirectory = programFilesPath.ToString() + @"\Solvetra\JMD\" };
            Process.Start(si);

        }

        private void btnInstallJMD_Click(object sender, EventArgs e)
        {
            // Opens a web address through the shell, which hands it to the default browser.
            ProcessStartInfo si = new ProcessStartInfo("http://download.vendor.example") { WindowStyle = ProcessWindowStyle.Normal };
            Process.Start(si);
        }

        private void btnUSBStick_Click(object sender, EventArgs e)
        {
            // The folder is checked again on click, because it may have gone away since the tick
            // that enabled the button.
            string dirName = ini.IniReadValue("CopySettings", "CopyPath");
            if (Directory.Exists(dirName))
            {
                ProcessStartInfo si = new ProcessStartInfo("Explorer.exe", dirName) { WindowStyle = ProcessWindowStyle.Normal };
                Process.Start(si);
            }

        }

        /// <summary>
        /// Disposes the designer container, which owns timer1, so the timer stops calling
        /// UpdateForm.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout. The three group boxes share one layout: Installed and Running boxes,
        /// plus Install, Remove, Start and Stop buttons. Every check box has AutoCheck off, so only
        /// UpdateForm changes them. btnInstallJMD starts hidden at btnJMD's position, and timer1
        /// starts enabled at 250 ms with its Tick wired to UpdateForm.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new Container();
            this.chkAsService = new CheckBox();
            this.chkServiceRunning = new CheckBox();
            this.grpBoxService = new GroupBox();
            this.btnServiceInstall = new Button();
            this.btnServiceRemove = new Button();
            this.btnServiceStart = new Button();
            this.btnServiceStop = new Button();
            this.btnCmd32 = new Button();
            this.btnJMS = new Button();
            this.btnJMC = new Button();
            this.btnNornedexFolder = new Button();
            this.btnTaskManager = new Button();
            this.btnNetwork = new Button();
            this.btnFirewall = new Button();
            this.btnUSBStick = new Button();
            this.grpBoxLogon = new GroupBox();
            this.btnLogonStop = new Button();
            this.chkLogonRunning = new CheckBox();
            this.btnLogonStart = new Button();
            this.chkOnLogon = new CheckBox();
            this.btnLogonRemove = new Button();
            this.btnLogonInstall = new Button();
            this.grpBoxMono = new GroupBox();
            this.btnMonoStop = new Button();
            this.chkMonoRunning = new CheckBox();
            this.btnMonoStart = new Button();
            this.chkMono = new CheckBox();
            this.btnMonoRemove = new Button();
            this.btnMonoInstall = new Button();
            this.btnJMD = new Button();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.btnInstallJMD = new Button();
            this.grpBoxService.SuspendLayout();
            this.grpBoxLogon.SuspendLayout();
            this.grpBoxMono.SuspendLayout();
            this.SuspendLayout();
            // 
            // chkAsService
            // 
            this.chkAsService.AutoCheck = false;
            this.chkAsService.AutoSize = true;
            this.chkAsService.Location = new System.Drawing.Point(10, 28);
            this.chkAsService.Name = "chkAsService";
            this.chkAsService.Size = new System.Drawing.Size(65, 17);
            this.chkAsService.TabIndex = 0;
            this.chkAsService.Text = "Installed";
            this.chkAsService.UseVisualStyleBackColor = true;
            // 
            // chkServiceRunning
            // 
            this.chkServiceRunning.AutoCheck = false;
            this.chkServiceRunning.AutoSize = true;
            this.chkServiceRunning.Location = new System.Drawing.Point(89, 28);
            this.chkServiceRunning.Name = "chkServiceRunning";
            this.chkServiceRunning.Size = new System.Drawing.Size(66, 17);
            this.chkServiceRunning.TabIndex = 1;
            this.chkServiceRunning.Text = "Running";
            this.chkServiceRunning.UseVisualStyleBackColor = true;
            // 
            // grpBoxService
            // 
            this.grpBoxService.Controls.Add(this.chkServiceRunning);
            this.grpBoxService.Controls.Add(this.chkAsService);
            this.grpBoxService.Controls.Add(this.btnServiceInstall);
            this.grpBoxService.Controls.Add(this.btnServiceRemove);
            this.grpBoxService.Controls.Add(this.btnServiceStart);
            this.grpBoxService.Controls.Add(this.btnServiceStop);
            this.grpBoxService.Location = new System.Drawing.Point(12, 12);
            this.grpBoxService.Name = "grpBoxService";
            this.grpBoxService.Size = new System.Drawing.Size(365, 85);
            this.grpBoxService.TabIndex = 2;
            this.grpBoxService.TabStop = false;
            this.grpBoxService.Text = "JMT as Windows-Service";
            this.grpBoxService.Enter += new EventHandler(this.grpBoxService_Enter);
            // 
            // btnServiceInstall
            // 
            this.btnServiceInstall.Location = new System.Drawing.Point(197, 16);
            this.btnServiceInstall.Name = "btnServiceInstall";
            this.btnServiceInstall.Size = new System.Drawing.Size(77, 29);
            this.btnServiceInstall.TabIndex = 7;
            this.btnServiceInstall.Text = "Install";
            this.btnServiceInstall.UseVisualStyleBackColor = true;
            this.btnServiceInstall.Click += new EventHandler(this.btnServiceInstall_Click);
            // 
            // btnServiceRemove
            // 
            this.btnServiceRemove.Location = new System.Drawing.Point(197, 47);
            this.btnServiceRemove.Name = "btnServiceRemove";
            this.btnServiceRemove.Size = new System.Drawing.Size(77, 29);
            this.btnServiceRemove.TabIndex = 8;
            this.btnServiceRemove.Text = "Remove";
            this.btnServiceRemove.UseVisualStyleBackColor = true;
            this.btnServiceRemove.Click += new EventHandler(this.btnServiceRemove_Click);
            // 
            // btnServiceStart
            // 
            this.btnServiceStart.Location = new System.Drawing.Point(280, 16);
            this.btnServiceStart.Name = "btnServiceStart";
            this.btnServiceStart.Size = new System.Drawing.Size(77, 29);
            this.btnServiceStart.TabIndex = 9;
            this.btnServiceStart.Text = "Start";
            this.btnServiceStart.UseVisualStyleBackColor = true;
            this.btnServiceStart.Click += new EventHandler(this.btnServiceStart_Click);
            // 
            // btnServiceStop
            // 
            this.btnServiceStop.Location = new System.Drawing.Point(280, 47);
            this.btnServiceStop.Name = "btnServiceStop";
            this.btnServiceStop.Size = new System.Drawing.Size(77, 29);
            this.btnServiceStop.TabIndex = 10;
            this.btnServiceStop.Text = "Stop";
            this.btnServiceStop.UseVisualStyleBackColor = true;
            this.btnServiceStop.Click += new EventHandler(this.btnServiceStop_Click);
            // 
            // btnCmd32
            // 
            this.btnCmd32.Location = new System.Drawing.Point(19, 295);
            this.btnCmd32.Name = "btnCmd32";
            this.btnCmd32.Size = new System.Drawing.Size(77, 29);
            this.btnCmd32.TabIndex = 3;
            this.btnCmd32.Text = "CMD-Prompt";
            this.btnCmd32.UseVisualStyleBackColor = true;
            this.btnCmd32.Click += new EventHandler(this.btnCmd32_Click);
            // 
            // btnJMS
            // 
            this.btnJMS.Location = new System.Drawing.Point(292, 295);
            this.btnJMS.Name = "btnJMS";
            this.btnJMS.Size = new System.Drawing.Size(77, 29);
            this.btnJMS.TabIndex = 4;
            this.btnJMS.Text = "JMS";
            this.btnJMS.UseVisualStyleBackColor = true;
            this.btnJMS.Click += new EventHandler(this.btnJMS_Click);
            // 
            // btnJMC
            // 
            this.btnJMC.Location = new System.Drawing.Point(292, 330);
            this.btnJMC.Name = "btnJMC";
            this.btnJMC.Size = new System.Drawing.Size(77, 29);
            this.btnJMC.TabIndex = 5;
            this.btnJMC.Text = "JMC";
            this.btnJMC.UseVisualStyleBackColor = true;
            this.btnJMC.Click += new EventHandler(this.btnJMC_Click);
            // 
            // btnNornedexFolder
            // 
            this.btnNornedexFolder.Location = new System.Drawing.Point(201, 295);
            this.btnNornedexFolder.Name = "btnNornedexFolder";
            this.btnNornedexFolder.Size = new System.Drawing.Size(77, 29);
            this.btnNornedexFolder.TabIndex = 6;
            this.btnNornedexFolder.Text = "NornedexFolder";
            this.btnNornedexFolder.UseVisualStyleBackColor = true;
            this.btnNornedexFolder.Click += new EventHandler(this.btnNornedexFolder_Click);
            // 
            // btnTaskManager
            // 
            this.btnTaskManager.Location = new System.Drawing.Point(19, 330);
            this.btnTaskManager.Name = "btnTaskManager";
            this.btnTaskManager.Size = new System.Drawing.Size(77, 29);
            this.btnTaskManager.TabIndex = 11;
            this.btnTaskManager.Text = "TaskMngr";
            this.btnTaskManager.UseVisualStyleBackColor = true;
            this.btnTaskManager.Click += new EventHandler(this.btnTaskManager_Click);
            // 
            // btnNetwork
            // 
            this.btnNetwork.Location = new System.Drawing.Point(110, 330);
            this.btnNetwork.Name = "btnNetwork";
            this.btnNetwork.Size = new System.Drawing.Size(77, 29);
            this.btnNetwork.TabIndex = 12;
            this.btnNetwork.Text = "Network";
            this.btnNetwork.UseVisualStyleBackColor = true;
            this.btnNetwork.Click += new EventHandler(this.btnNetwork_Click);
            // 
            // btnFirewall
            // 
            this.btnFirewall.Location = new System.Drawing.Point(110, 295);
            this.btnFirewall.Name = "btnFirewall";
            this.btnFirewall.Size = new System.Drawing.Size(77, 29);
            this.btnFirewall.TabIndex = 13;
            this.btnFirewall.Text = "Firewall";
            this.btnFirewall.UseVisualStyleBackColor = true;
            this.btnFirewall.Click += new EventHandler(this.btnFirewall_Click);
            // 
            // btnUSBStick
            // 
            this.btnUSBStick.Location = new System.Drawing.Point(201, 330);
            this.btnUSBStick.Name = "btnUSBStick";
            this.btnUSBStick.Size = new System.Drawing.Size(77, 29);
            this.btnUSBStick.TabIndex = 14;
            this.btnUSBStick.Text = "USB-Stick";
            this.btnUSBStick.UseVisualStyleBackColor = true;
            this.btnUSBStick.Click += new EventHandler(this.btnUSBStick_Click);
            // 
            // grpBoxLogon
            // 
            this.grpBoxLogon.Controls.Add(this.btnLogonStop);
            this.grpBoxLogon.Controls.Add(this.chkLogonRunning);
            this.grpBoxLogon.Controls.Add(this.btnLogonStart);
            this.grpBoxLogon.Controls.Add(this.chkOnLogon);
            this.grpBoxLogon.Controls.Add(this.btnLogonRemove);
            this.grpBoxLogon.Controls.Add(this.btnLogonInstall);
            this.grpBoxLogon.Location = new System.Drawing.Point(12, 103);
            this.grpBoxLogon.Name = "grpBoxLogon";
            this.grpBoxLogon.Size = new System.Drawing.Size(365, 85);
            this.grpBoxLogon.TabIndex = 15;
            this.grpBoxLogon.TabStop = false;
            this.grpBoxLogon.Text = "JMT OnLogon (Manual Mode)";
            this.grpBoxLogon.Enter += new EventHandler(this.grpBoxLogon_Enter);
            // 
            // btnLogonStop
            // 
            this.btnLogonStop.Location = new System.Drawing.Point(280, 47);
            this.btnLogonStop.Name = "btnLogonStop";
            this.btnLogonStop.Size = new System.Drawing.Size(77, 29);
            this.btnLogonStop.TabIndex = 19;
            this.btnLogonStop.Text = "Stop";
            this.btnLogonStop.UseVisualStyleBackColor = true;
            this.btnLogonStop.Click += new EventHandler(this.btnLogonStop_Click);
            // 
            // chkLogonRunning
            // 
            this.chkLogonRunning.AutoCheck = false;
            this.chkLogonRunning.AutoSize = true;
            this.chkLogonRunning.Location = new System.Drawing.Point(89, 28);
            this.chkLogonRunning.Name = "chkLogonRunning";
            this.chkLogonRunning.Size = new System.Drawing.Size(66, 17);
            this.chkLogonRunning.TabIndex = 1;
            this.chkLogonRunning.Text = "Running";
            this.chkLogonRunning.UseVisualStyleBackColor = true;
            // 
            // btnLogonStart
            // 
            this.btnLogonStart.Location = new System.Drawing.Point(280, 16);
            this.btnLogonStart.Name = "btnLogonStart";
            this.btnLogonStart.Size = new System.Drawing.Size(77, 29);
            this.btnLogonStart.TabIndex = 18;
            this.btnLogonStart.Text = "Start";
            this.btnLogonStart.UseVisualStyleBackColor = true;
            this.btnLogonStart.Click += new EventHandler(this.btnLogonStart_Click);
            // 
            // chkOnLogon
            // 
            this.chkOnLogon.AutoCheck = false;
            this.chkOnLogon.AutoSize = true;
            this.chkOnLogon.Location = new System.Drawing.Point(10, 28);
            this.chkOnLogon.Name = "chkOnLogon";
            this.chkOnLogon.Size = new System.Drawing.Size(65, 17);
            this.chkOnLogon.TabIndex = 0;
            this.chkOnLogon.Text = "Installed";
            this.chkOnLogon.UseVisualStyleBackColor = true;
            // 
            // btnLogonRemove
            // 
            this.btnLogonRemove.Location = new System.Drawing.Point(197, 47);
            this.btnLogonRemove.Name = "btnLogonRemove";
            this.btnLogonRemove.Size = new System.Drawing.Size(77, 29);
            this.btnLogonRemove.TabIndex = 17;
            this.btnLogonRemove.Text = "Remove";
            this.btnLogonRemove.UseVisualStyleBackColor = true;
            this.btnLogonRemove.Click += new EventHandler(this.btnLogonRemove_Click);
            // 
            // btnLogonInstall
            // 
            this.btnLogonInstall.Location = new System.Drawing.Point(197, 16);
            this.btnLogonInstall.Name = "btnLogonInstall";
            this.btnLogonInstall.Size = new System.Drawing.Size(77, 29);
            this.btnLogonInstall.TabIndex = 16;
            this.btnLogonInstall.Text = "Install";
            this.btnLogonInstall.UseVisualStyleBackColor = true;
            this.btnLogonInstall.Click += new EventHandler(this.btnLogonInstall_Click);
            // 
            // grpBoxMono
            // 
            this.grpBoxMono.Controls.Add(this.btnMonoStop);
            this.grpBoxMono.Controls.Add(this.chkMonoRunning);
            this.grpBoxMono.Controls.Add(this.btnMonoStart);
            this.grpBoxMono.Controls.Add(this.chkMono);
            this.grpBoxMono.Controls.Add(this.btnMonoRemove);
            this.grpBoxMono.Controls.Add(this.btnMonoInstall);
            this.grpBoxMono.Location = new System.Drawing.Point(12, 194);
            this.grpBoxMono.Name = "grpBoxMono";
            this.grpBoxMono.Size = new System.Drawing.Size(365, 85);
            this.grpBoxMono.TabIndex = 16;
            this.grpBoxMono.TabStop = false;
            this.grpBoxMono.Text = "Desktop MONO";
            // 
            // btnMonoStop
            // 
            this.btnMonoStop.Location = new System.Drawing.Point(280, 47);
            this.btnMonoStop.Name = "btnMonoStop";
            this.btnMonoStop.Size = new System.Drawing.Size(77, 29);
            this.btnMonoStop.TabIndex = 19;
            this.btnMonoStop.Text = "Stop";
            this.btnMonoStop.UseVisualStyleBackColor = true;
            this.btnMonoStop.Click += new EventHandler(this.btnMonoStop_Click);
            // 
            // chkMonoRunning
            // 
            this.chkMonoRunning.AutoCheck = false;
            this.chkMonoRunning.AutoSize = true;
            this.chkMonoRunning.Location = new System.Drawing.Point(89, 28);
            this.chkMonoRunning.Name = "chkMonoRunning";
            this.chkMonoRunning.Size = new System.Drawing.Size(66, 17);
            this.chkMonoRunning.TabIndex = 1;
            this.chkMonoRunning.Text = "Running";
            this.chkMonoRunning.UseVisualStyleBackColor = true;
            // 
            // btnMonoStart
            // 
            this.btnMonoStart.Location = new System.Drawing.Point(280, 16);
            this.btnMonoStart.Name = "btnMonoStart";
            this.btnMonoStart.Size = new System.Drawing.Size(77, 29);
            this.btnMonoStart.TabIndex = 18;
            this.btnMonoStart.Text = "Start";
            this.btnMonoStart.UseVisualStyleBackColor = true;
            this.btnMonoStart.Click += new EventHandler(this.btnMonoStart_Click);
            // 
            // chkMono
            // 
            this.chkMono.AutoCheck = false;
            this.chkMono.AutoSize = true;
            this.chkMono.Location = new System.Drawing.Point(10, 28);
            this.chkMono.Name = "chkMono";
            this.chkMono.Size = new System.Drawing.Size(65, 17);
            this.chkMono.TabIndex = 0;
            this.chkMono.Text = "Installed";
            this.chkMono.UseVisualStyleBackColor = true;
            // 
            // btnMonoRemove
            // 
            this.btnMonoRemove.Location = new System.Drawing.Point(197, 47);
            this.btnMonoRemove.Name = "btnMonoRemove";
            this.btnMonoRemove.Size = new System.Drawing.Size(77, 29);
            this.btnMonoRemove.TabIndex = 17;
            this.btnMonoRemove.Text = "Remove";
            this.btnMonoRemove.UseVisualStyleBackColor = true;
            this.btnMonoRemove.Click += new EventHandler(this.btnMonoRemove_Click);
            // 
            // btnMonoInstall
            // 
            this.btnMonoInstall.Location = new System.Drawing.Point(197, 16);
            this.btnMonoInstall.Name = "btnMonoInstall";
            this.btnMonoInstall.Size = new System.Drawing.Size(77, 29);
            this.btnMonoInstall.TabIndex = 16;
            this.btnMonoInstall.Text = "Install";
            this.btnMonoInstall.UseVisualStyleBackColor = true;
            this.btnMonoInstall.Click += new EventHandler(this.btnMonoInstall_Click);
            // 
            // btnJMD
            // 
            this.btnJMD.Location = new System.Drawing.Point(292, 365);
            this.btnJMD.Name = "btnJMD";
            this.btnJMD.Size = new System.Drawing.Size(77, 29);
            this.btnJMD.TabIndex = 17;
            this.btnJMD.Text = "JMD";
            this.btnJMD.UseVisualStyleBackColor = true;
            this.btnJMD.Click += new EventHandler(this.btnJMD_Click);
            // 
            // timer1
            // 
            this.timer1.Enabled = true;
            this.timer1.Interval = 250;
            this.timer1.Tick += new EventHandler(this.UpdateForm);
            // 
            // btnInstallJMD
            // 
            this.btnInstallJMD.Location = new System.Drawing.Point(292, 365);
            this.btnInstallJMD.Name = "btnInstallJMD";
            this.btnInstallJMD.Size = new System.Drawing.Size(77, 29);
            this.btnInstallJMD.TabIndex = 18;
            this.btnInstallJMD.Text = "Install JMD";
            this.btnInstallJMD.UseVisualStyleBackColor = true;
            this.btnInstallJMD.Visible = false;
            this.btnInstallJMD.Click += new EventHandler(this.btnInstallJMD_Click);
            // 
            // ManInstall
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(389, 405);
            this.Controls.Add(this.btnInstallJMD);
            this.Controls.Add(this.btnJMD);
            this.Controls.Add(this.grpBoxMono);
            this.Controls.Add(this.grpBoxLogon);
            this.Controls.Add(this.btnUSBStick);
            this.Controls.Add(this.btnFirewall);
            this.Controls.Add(this.btnNetwork);
            this.Controls.Add(this.btnTaskManager);
            this.Controls.Add(this.btnNornedexFolder);
            this.Controls.Add(this.btnJMC);
            this.Controls.Add(this.btnJMS);
            this.Controls.Add(this.btnCmd32);
            this.Controls.Add(this.grpBoxService);
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ManInstall";
            this.ShowIcon = false;
            this.Text = "Installation Solvetra Server";
            this.Load += new EventHandler(this.ManInstall_Load);
            this.grpBoxService.ResumeLayout(false);
            this.grpBoxService.PerformLayout();
            this.grpBoxLogon.ResumeLayout(false);
            this.grpBoxLogon.PerformLayout();
            this.grpBoxMono.ResumeLayout(false);
            this.grpBoxMono.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
