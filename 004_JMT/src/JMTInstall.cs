/*
 * Acts as the single entry point of the JMT executable. Based on whether the process is
 * interactive and which command-line argument it gets, it elevates itself, opens the setup UI,
 * installs or uninstalls the service, creates shortcuts, opens the control panel, or runs as a
 * Windows service. Main first derives the install root from the executable's location and stores
 * it in the registry, and later steps build their paths from that root. The install paths call
 * OpenEventLog, AddJMSAsUser and CreateNornedexShare in that order, because the account step fills
 * the static domain and credential fields that the share step and the JMTInstaller constructor
 * then read. JMTInstaller is picked up by ManagedInstallerClass, registers the service under that
 * account and starts it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.DirectoryServices;
using System.DirectoryServices.AccountManagement;
using System.Configuration.Install;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Permissions;
using System.Threading;
using System.Management;
using System.Text;
using System.Windows.Forms;
using System.ServiceProcess;
using System.Security.Principal;
using System.Reflection;
using System.IO;
using Microsoft.Win32;

namespace JMT
{
    /// <summary>
    /// All state here is static, so values set by one step stay in place for later steps and for
    /// JMTInstaller within the same process.
    /// </summary>
    internal class JMTInstall
    {
        // Registry key for Solvetra system: Whole structure SOFTWARE\Solvetra\JMS
        public static String PathNornedexRoot;

        /// <summary>
        /// Filled by AddJMSAsUser, either from the registry or with the default account name. The
        /// JMTInstaller constructor joins it with DomainName and Password to form the service
        /// logon.
        /// </summary>
        public static String UserName;

        /// <summary>
        /// Read from the registry for a custom account, or from the ini serial number for the
        /// default account. It is held only in memory on the default path, because AddJMSAsUser
        /// then writes an empty Password value to the registry.
        /// </summary>
        public static String Password;

        /// <summary>
        /// Starts as the logon user's domain and may be replaced by the registry Domain value.
        /// CreateNornedexShare uses it as the share account's domain only when
        /// IsComputerMemberOfDomain is true.
        /// </summary>
        public static String DomainName;

        private static String MachineName;

        /// <summary>
        /// Stays false until AddJMSAsUser compares the logon domain with the machine name.
        /// </summary>
        private static bool IsComputerMemberOfDomain;

        /// <summary>
        /// Stays null if OpenEventLog was not called or failed, which is why every WriteEntry in
        /// this file checks it for null first.
        /// </summary>
        public static EventLog eLog;

        private const int CSIDL_COMMON_DESKTOPDIRECTORY = 0x19;  // Common Desktop, for all users

        /// <summary>
        /// Callers pass a 260-character StringBuilder to receive the path and false for fCreate, so
        /// a missing folder is not created.
        /// </summary>
        [DllImport("shell32.dll", EntryPoint = "SHGetSpecialFolderPath")]
        static extern bool SHGetSpecialFolderPath(IntPtr hwndOwner, [Out] StringBuilder lpszPath, int nFolder, bool fCreate);

        private static void Main(string[] args)
        {
            // Get direction to Jamaroot, save to JMT-registry
            string Exepath = Application.ExecutablePath;
            // Example: "C:\Apps\JMT\Bin\JMT.exe" upper-cased matches "\JMT\" at index 7, so the
            // substring below is "C:\Apps\" and keeps the trailing backslash that later paths such
            // as "Share" and "prog\jms.ini" are appended to.
            int Pos = Exepath.ToUpper().LastIndexOf(@"\JMT\");
            // A match at index 0 is rejected as well. Without a valid match, the message below is
            // shown and Main returns before anything else runs.
            if (Pos > 0)
            {
                PathNornedexRoot = Exepath.Substring(0, Pos + 1);
                try
                {
                    // Writing under HKEY_LOCAL_MACHINE needs administrative rights. A failure is
                    // ignored, and the derived root is still used in memory for this run.
                    RegistryKey PrefRegSolvetra = Registry.LocalMachine.CreateSubKey("Software\\Solvetra\\JMS", RegistryKeyPermissionCheck.ReadWriteSubTree);
                    PrefRegSolvetra.SetValue("PathNornedexRoot", PathNornedexRoot);
                    PrefRegSolvetra.Close();
                }
                catch
                {
                }
            }
            else
            {
                MessageBox.Show("JMT not started from \\JMT\\ subdir ...");
                return;
            }

            // Check if UserInteractive --> manual; else: service
            if (System.Environment.UserInteractive)
                {
                // Arguments are joined with no separator, so the cases below only match a single
                // argument, or split arguments that join to the same text.
                string par = string.Concat(args);
                // Elevation is requested either when there are no arguments and exactly Ctrl+Shift
                // is held, or when the joined arguments start with "###".
                if ((par.Length == 0 && Control.ModifierKeys == (Keys.Control | Keys.Shift)) || (par.Length >= 3 && par.Substring(0, 3) == "###"))
                {
    				// create process with elevated permissions, to allow for User Access Control (UAC) being ON ... to have elevated privileges
                    try
                    {
                        ProcessStartInfo startInfo = new ProcessStartInfo();
                        startInfo.UseShellExecute = true;
                        startInfo.WorkingDirectory = System.Environment.CurrentDirectory;
                        startInfo.FileName = Application.ExecutablePath;
                        startInfo.Arguments = "--Setup";
                        // Only the exact text "###R" maps to a restart; any other "###" prefix,
                        // such as "###X", launches setup.
                        if (par == "###R")
                        {
                            startInfo.Arguments = "--Restart";
                        }
                        // The runas verb makes Windows show the elevation prompt. If the user
                        // declines, Process.Start throws, the exception is swallowed, and nothing
                        // further happens.
                        startInfo.Verb = "runas";
                        Process.Start(startInfo);
                    }
                    catch (System.Exception)
                    {
                    }
					
                    // The unelevated process ends right after launching, and the elevated copy
                    // does the work.
                    return;
                }
                // Text that matches no case, including empty arguments without the key
                // combination, falls through, and Main ends without doing anything.
                switch (par)
                {
                    case "--Setup":
                        // The event log must be opened first so the account step can log. The
                        // account step must run before the share step, which reads the domain
                        // fields it sets.
                        OpenEventLog();
                        AddJMSAsUser();
                        CreateNornedexShare();
                        // Start the setup Form
                        Application.EnableVisualStyles();
                        Application.SetCompatibleTextRenderingDefault(false);
                        // Application.Run blocks until the setup form closes.
                        Application.Run(new ManInstall());
                        return;
                    case "--Restart":
                        // Used by the elevated copy launched for "###R", since stopping and
                        // starting a service needs elevation.
                        ServiceJMTRestart();
                        return;
                    // InstallHelper finds JMTInstaller through its RunInstaller attribute. That
                    // installer reads the credentials AddJMSAsUser has just placed in the static
                    // fields.
                    case "--install":
                        OpenEventLog();
                        AddJMSAsUser();
                        CreateNornedexShare();
                        ManagedInstallerClass.InstallHelper(new string[] { Assembly.GetExecutingAssembly().Location });
                        return;
                    case "--uninstall":
                        OpenEventLog();
                        // The account and share steps are skipped here, so the credential statics
                        // stay unset when JMTInstaller is constructed for the uninstall.
                        ManagedInstallerClass.InstallHelper(new string[] { "/u", Assembly.GetExecutingAssembly().Location });
                        return;
                    case "--start":
                        // Keeps the control panel to a single instance: if another JMT process
                        // exists, its window is brought forward and this process exits without
                        // opening a new panel.
                        foreach (var process in Process.GetProcessesByName("JMT"))
                        {
                            if (process.Id != Process.GetCurrentProcess().Id) //make sure it is a other process, not this one...
                            {
                                // FindWindow with a null class matches only a top-level window
                                // whose title is exactly this text.
                                int hWnd = JMT_Code.MessageHelper.FindWindow(null, "Solvetra Server");
                                JMT_Code.MessageHelper.ShowWindow(hWnd, 1); // Make window visible otherwise SetforegroundWindow doesnt work
                                JMT_Code.MessageHelper.SetForegroundWindow(hWnd);
                                return;
                            }
                        }
                        Application.EnableVisualStyles();
                        Application.SetCompatibleTextRenderingDefault(false);
                        JMTControlPanel.Mode="Start";
                        Application.Run(new JMTControlPanel()); 
                        return;
                    case "--start2":
                        // Same as --start but without the running-instance check, so it always
                        // opens a new control panel.
                        Application.EnableVisualStyles();
                        Application.SetCompatibleTextRenderingDefault(false);
                        JMTControlPanel.Mode="Start";
                        Application.Run(new JMTControlPanel()); 
                        return;
                    case "--mono":
                        // Unlike the other registry writes, this one is not wrapped in try, so it
                        // needs the process to already have write access to HKEY_LOCAL_MACHINE.
                        RegistryKey PrefReg = Registry.LocalMachine.CreateSubKey("Software\\Solvetra\\JMS", RegistryKeyPermissionCheck.ReadWriteSubTree);
                        PrefReg.SetValue("Mono", "1");
                        PrefReg.Close();
                        // Remove phsyical shortcuts on desktop
                        StringBuilder sbPath = new StringBuilder(260);
                        JMTInstall.SHGetSpecialFolderPath(IntPtr.Zero, sbPath, JMTInstall.CSIDL_COMMON_DESKTOPDIRECTORY, false);
                        // Removes the restart shortcut that the service branch below creates on
                        // the common desktop. File.Delete does not throw when the file is absent.
                        File.Delete(sbPath.ToString() + @"\Herstarten Solvetra Server.lnk");
                        return;
                    case "--status":
                        Application.EnableVisualStyles();
                        Application.SetCompatibleTextRenderingDefault(false);
                        // Opens the control panel without setting Mode, so the panel keeps
                        // whatever Mode value it already has.
                        Application.Run(new JMTControlPanel());
                        return;
                    case "--OnLogon":
                        OpenEventLog();
                        // Make "physical" shortcuts in common StartUp, in Multi-user Desktop and in Programs folder, with startparameter --start
                        string ShortcutStartup = "Solvetra Server.lnk";
                        // The loop runs three times: i=0 is the common Startup folder, i=1 the
                        // common desktop, and i=2 a subfolder of the current user's Programs menu.
                        for (int i=0;i<=2;i++)
                        {
                            // Each folder has its own try block, so a failure in one folder still
                            // lets the others get their shortcut.
                            try
                            {
                                string Shortcutpath="";
                                if (i==0)
                                {
                                    Shortcutpath=System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonStartup);
                                }
                                if (i==1)
                                {
                                    StringBuilder sbDesktop = new StringBuilder(260);
                                    JMTInstall.SHGetSpecialFolderPath(IntPtr.Zero, sbDesktop, JMTInstall.CSIDL_COMMON_DESKTOPDIRECTORY, false);
                                    Shortcutpath=sbDesktop.ToString();
                                }
                                if (i==2)
                                {
                                    Shortcutpath=System.Environment.GetFolderPath(System.Environment.SpecialFolder.Programs);
                                    // The Programs path is given a trailing backslash before the
                                    // subfolder name is added. The subfolder is created so that
                                    // the shortcut can be saved into it.
                                    if (Shortcutpath.Substring(Shortcutpath.Length-1)!="\\")
                                    {
                                        Shortcutpath = Shortcutpath + @"\";
                                    }
                                    Shortcutpath = Shortcutpath + "Solvetra"+ "\\";
                                    System.IO.Directory.CreateDirectory(Shortcutpath);
                                }
                                // Makes the folder path end in a backslash before the file name is
                                // added; for i=2 it already does, so nothing changes.
                                if (Shortcutpath.Substring(Shortcutpath.Length-1)!="\\")
                                {
                                    Shortcutpath = Shortcutpath + @"\";
                                }
                                //Add reference to Com-object "COM Objectbibliotheek voor Windows Scripting Host" (=LateBinding)
                                //Adds a shortcut for starting service in Startup. Parametername --start indicates it is an manual start
                                var shell = new IWshRuntimeLibrary.WshShell();
                                // CreateShortcut returns an object for the given path; an existing
                                // shortcut of the same name is overwritten when Save is called.
                                IWshRuntimeLibrary.IWshShortcut shortcut = (IWshRuntimeLibrary.IWshShortcut)shell.CreateShortcut(Shortcutpath + ShortcutStartup);
                                shortcut.TargetPath = Exepath;
                                // Points the shortcut at the --start case, so launching it while
                                // the panel already runs brings that window forward instead of
                                // opening a second one.
                                shortcut.Arguments = "--start";
                                shortcut.IconLocation = Exepath;
                                shortcut.Description = "Manueel opstarten Solvetra Server";
                                shortcut.Save();
                            }
                            catch
                            {
                            }
                        }
                        return;
                }
            }
            else
            {
                // Handles --install from a non-interactive caller with the same steps as the
                // interactive case.
                if (string.Concat(args) == "--install")
                {
                    OpenEventLog();
                    AddJMSAsUser();
                    CreateNornedexShare();
                    ManagedInstallerClass.InstallHelper(new string[] { Assembly.GetExecutingAssembly().Location });
                    return;
                }
                // Start service
                // Make a desktop shortcut pointing to startbatch script jmt-stst.bat
                // This will allow user an option to restart (logon with adminrights, etc..) the Solvetra Server
                StringBuilder sbPath = new StringBuilder(260);
                // Reached for any other arguments when the process is not interactive, which is
                // how it runs when the service control manager starts it.
                JMTInstall.SHGetSpecialFolderPath(IntPtr.Zero, sbPath, JMTInstall.CSIDL_COMMON_DESKTOPDIRECTORY, false);
                string RestartShortcutPath = sbPath.ToString() + @"\Herstarten Solvetra Server.lnk";
                //Add reference to Com-object "COM Objectbibliotheek voor Windows Scripting Host" (=LateBinding)
                var shell = new IWshRuntimeLibrary.WshShell();
                IWshRuntimeLibrary.IWshShortcut shortcut = (IWshRuntimeLibrary.IWshShortcut)shell.CreateShortcut(RestartShortcutPath); 
                // The shortcut targets a batch file and icon under the install root's JMT\Bin
                // folder instead of this executable.
                shortcut.TargetPath = PathNornedexRoot + @"\JMT\Bin\jmt-stst.bat";
                shortcut.WorkingDirectory = PathNornedexRoot + @"\JMT\Bin\";
                shortcut.Arguments = "";
                shortcut.IconLocation = PathNornedexRoot + @"\JMT\Bin\jmt-rest.ico";
                shortcut.Description = "Herstarten Solvetra Server";
                shortcut.Save();
                ServiceBase[] ServicesToRun;
                ServicesToRun = new ServiceBase[] 
                { 
                    new JMTService() 
                };
                // ServiceBase.Run blocks and dispatches service control requests until the service
                // stops.
                ServiceBase.Run(ServicesToRun);
            }
        }

        // Restart service
        private static void ServiceJMTRestart()
        {
            // Stops the JMT service if it is running, waits for it to reach Stopped, and then
            // starts it again. Every failure is swallowed, so this method never reports an error.
            ServiceController serviceController = new ServiceController("JMT");
            bool JMTServiceExists = false;
            try
            {
                // Reading ServiceName is used as an existence test: a throw here leaves
                // JMTServiceExists false, and the method then does nothing.
                string serviceName = serviceController.ServiceName;
                JMTServiceExists = true;
            }
            catch
            {
            }

            if (JMTServiceExists)
            {
                try
                {
                    if (serviceController.Status.Equals(ServiceControllerStatus.Running))
                    {
                        // Stop only sends the request and does not wait, which is why the polling
                        // loop below follows.
                        serviceController.Stop();
                    }
                }
                catch
                {
                }

                try
                {
                    // The loop polls once per second for up to 120 seconds. Example: if the
                    // service reports Stopped on the fifth check (i=4), the loop exits after about
                    // 5 seconds and Start is called about a second later.
                    for (int i = 0; i < 120; i++)
                    {
                        Thread.Sleep(1000); // wait a second
                        // A new controller is created on each pass so that Status is read again
                        // and not taken from the earlier object.
                        serviceController = new ServiceController("JMT");
                        if (serviceController.Status.Equals(ServiceControllerStatus.Stopped))
                        {
                            break;
                        }
                    }
                    Thread.Sleep(1000); // wait a second more...
                    // Start is called even if the 120 checks ran out without a Stopped status. In
                    // that case it throws and the exception is swallowed.
                    serviceController.Start();
                }
                catch
                {
                }
            }
        }

        // Open or create own, special EventLog
        private static void OpenEventLog()
        {
            // Creating an event source needs administrative rights. If that fails, eLog stays null
            // and the later log writes are skipped.
            String sourceName = "JMT-Install";
            String logName = "Application";
            try
            {
                if (!EventLog.SourceExists(sourceName))
                {
                    EventLog.CreateEventSource(sourceName, logName);
                }
                eLog = new EventLog(logName);
                eLog.Source = sourceName;
            }
            catch
            {
            }
            try
            {
                // Also registers a separate "JMT" source in the Application log. A failure here is
                // ignored on its own and does not affect eLog.
                if (!EventLog.SourceExists("JMT"))
                {
                    EventLog.CreateEventSource("JMT", "Application");
                }
            }
            catch{}
        }

        // Create share
        private static void CreateNornedexShare()
        {
            // Define a share giving full access to SolvetraUser, the share account that AddJMSAsUser sets up
            string NornedexPath = PathNornedexRoot + @"Share";
            // The shared folder is the install root plus "Share". Example: root "C:\Apps\" gives
            // "C:\Apps\Share".
            string shareName = "NornedexShare";
            string description = "Solvetra Share voor import/export";
            try
            {
                ManagementClass mc = new ManagementClass("Win32_Share");
                ManagementBaseObject inPar = mc.GetMethodParameters("Create");
                // Depends on AddJMSAsUser having run, since that method sets
                // IsComputerMemberOfDomain, DomainName and MachineName.
                string shareDomain = IsComputerMemberOfDomain ? DomainName : MachineName;
                // Translate throws if the share account does not exist in that domain. The catch
                // at the end then skips creating the share entirely.
                SecurityIdentifier sidShareUser = (SecurityIdentifier)new NTAccount(shareDomain, "SolvetraUser").Translate(typeof(SecurityIdentifier));
                byte[] sid = new byte[sidShareUser.BinaryLength];
                sidShareUser.GetBinaryForm(sid, 0);
                // Create a Trustee for the ACE.
                // This trustee will hold the user account name and sid.
                ManagementObject TrusteeShareUser =
                    new ManagementClass(new ManagementPath("Win32_Trustee"), null);
                TrusteeShareUser["Domain"] = shareDomain;
                TrusteeShareUser["Name"] = "SolvetraUser";
                TrusteeShareUser["SID"] = sid;
                // Create an ACE (access control entry) for the share
                // This ACE will apply to the trustee.
                ManagementObject ACE = new ManagementClass(new ManagementPath("Win32_Ace"), null);
                ACE["AccessMask"] = 0x1F01FF;
                ACE["AceFlags"] = 3; // AceFlag: 0x03 = OBJECT_INHERIT_ACE (0x01) | CONTAINER_INHERIT_ACE (0x02) ; 
                ACE["AceType"] = 0; // AceType: 0 = Access Allowed; 1 = Access Denied
                ACE["Trustee"] = TrusteeShareUser;

                // Create another Win32 object, this one the security descriptor
                // This object will be attached to the actual share
                ManagementObject Security = new ManagementClass(new ManagementPath("Win32_SecurityDescriptor"), null);

                // The ControlFlags attribute set to the value of "4"
                // is the security descriptor in self-relative format
                Security["ControlFlags"] = 4;

                // Set the DACL (Discretionary ACL)
                Security["DACL"] = new object[] { ACE };

                // Set the parameters for calling the Create method of the ManagementClass
                inPar["Description"] = description;
                inPar["Name"] = shareName;
                inPar["Path"] = NornedexPath;
                // Type: 0 -- Disk drive, 2147483648 -- Print queue, 1 -- Print device, 2147483651 -- IPC
                inPar["Type"] = 0;
                // The security descriptor's DACL holds only the one ACE, so the share's
                // permissions list only the share account.
                inPar["Access"] = Security;

                // Invoke the method on the ManagementClass object
                ManagementBaseObject outPar = mc.InvokeMethod("Create", inPar, null);

                // If creation failed (e.g. share exists), update the existing share
                if ((uint)(outPar.Properties["ReturnValue"].Value) != 0)
                {
                    // Opens the existing share by its name so its settings can be replaced.
                    ManagementObject mo = new ManagementObject(@"root\cimv2:Win32_Share.Name='NornedexShare'");
                    // The arguments follow the WMI SetShareInfo order: maximum allowed
                    // connections, description and access descriptor. Reusing Security gives an
                    // existing share the same permissions as a new one.
                    mo.InvokeMethod("SetShareInfo", new Object[] { Int32.MaxValue, description, Security });
                }
            }
            catch (Exception)
            {
            }
        }

        // Make sure JMPS can run as user (not LocalSystem); Account must be the same as account for installing JMS, specified in JMS-folder.jm-install
        // Method UserName when running as service will retrieve Identity as well...
        private static void AddJMSAsUser()
        {
            // Check if computer is member of domain or not...
            DomainName = Environment.UserDomainName;
            // Example: on machine "SRV01", a user logged on as SRV01\admin gives equal names and
            // means no domain, while CORP\admin means a domain. The test looks at the logon domain
            // of the current user.
            MachineName = Environment.MachineName;
            IsComputerMemberOfDomain = false;
            if (DomainName.ToUpper().CompareTo(MachineName.ToUpper()) != 0)
            {
                // Computer is part of a domain
                IsComputerMemberOfDomain = true;
            }

            // Check previous created account: if it exists in Registry, then an UserAccount was specified, do not create a new one for Solvetra Server !!
            // First read Solvetra Registry branch data
            RegistryKey PrefReg = Registry.LocalMachine.CreateSubKey("Software\\Solvetra\\JMS", RegistryKeyPermissionCheck.ReadSubTree);
            // Registry value names are case-insensitive, so this reads the same value that is
            // later written as "Username".
            UserName = (string)PrefReg.GetValue("UserName");
            // Any stored name other than the default account name counts as a custom account. In
            // that case no account is created or changed.
            if (UserName != null && UserName.CompareTo("SolvetraServer") != 0)
            {
                if (eLog != null)
                {
                    eLog.WriteEntry("Installing service JMT with credentials entered in Registry");
                }
                // The domain is taken from the registry and falls back to the logon domain when
                // empty. IsComputerMemberOfDomain keeps the result computed above.
                DomainName = (string)PrefReg.GetValue("Domain");
                Password = (string)PrefReg.GetValue("Password");
                if (string.IsNullOrEmpty(DomainName))
                {
                    DomainName = Environment.UserDomainName;
                }
                // Returns before the registry write at the end, so a stored custom password is
                // left in place.
                return; // There is an entry for user and domain within Registry...
            }

            // Take the serial number in jms.ini as password....
            JMT_Code.IniFile MyIni = new JMT_Code.IniFile(PathNornedexRoot + @"prog\jms.ini");
            Password = MyIni.IniReadValue("NornedexSettings", "SerialNr");
            UserName = "SolvetraServer";

            // Add special shareaccount for NornedexShare, with username "SolvetraUser"
            string userNameShare = "SolvetraUser";
            string passwordShare = "SHARE_PASSWORD_PLACEHOLDER";

            try
            {
                // In a domain, both accounts are created in the domain. Only the server account is
                // also added to the local Administrators group.
                if (IsComputerMemberOfDomain)
                {
                    PrincipalContext pcMachine = new PrincipalContext(ContextType.Machine);
                    PrincipalContext pcDomain = new PrincipalContext(ContextType.Domain,DomainName);

                    UserPrincipal user = UserPrincipal.FindByIdentity(pcDomain, UserName);
                    if (user != null)
                    {
                        // An existing account gets its password reset, so it matches the current
                        // ini value that is passed to the service installer.
                        user.SetPassword(Password);
                    }
                    else
                    {
                        // The final true creates the account enabled.
                        user = new UserPrincipal(pcDomain, UserName, Password, true);
                        user.DisplayName = UserName;
                        user.Description = "Special account for running the Solvetra Server";
                        user.UserCannotChangePassword = true;
                        user.PasswordNeverExpires = true;
                        user.Save();
                        // Only a newly created server account is added to Domain Admins; an
                        // existing one keeps its current domain groups.
                        GroupPrincipal group = GroupPrincipal.FindByIdentity(pcDomain, "Domain Admins");
                        if (group != null)
                        {
                            if (!group.Members.Contains(user))
                            {
                                 group.Members.Add(user);
                                 group.Save();
                             }
                            group.Dispose();
                        }
                    }
                    // This runs for both new and existing server accounts, adding the domain
                    // account to this machine's Administrators group when it is not already a
                    // member.
                    GroupPrincipal adminGroup = GroupPrincipal.FindByIdentity(pcMachine, "Administrators");
                    if (adminGroup != null)
                    {
                        if (!adminGroup.Members.Contains(user))
                        {
                            adminGroup.Members.Add(user);
                            adminGroup.Save();
                        }
                        adminGroup.Dispose();
                    }
                
                    // Add SolvetraUser for access to NornedexShare
                    user = UserPrincipal.FindByIdentity(pcDomain, userNameShare);
                    if (user != null)
                    {
                        user.SetPassword(passwordShare);
                    }
                    else
                    {
                        user = new UserPrincipal(pcDomain, userNameShare, passwordShare, true);
                        user.DisplayName = userNameShare;
                        user.Description = "Special account for access to NornedexShare";
                        user.UserCannotChangePassword = true;
                        user.PasswordNeverExpires = true;
                        user.Save();
                    }
                    pcMachine.Dispose();
                    pcDomain.Dispose();
                }
                else
                {
                    // On a non-domain machine, both accounts are local machine accounts.
                    PrincipalContext pcMachine = new PrincipalContext(ContextType.Machine);
                    UserPrincipal user = UserPrincipal.FindByIdentity(pcMachine, UserName);

                    if (user != null)
                    {
                        user.SetPassword(Password);
                        if (eLog != null)
                        {
                            eLog.WriteEntry("SolvetraServer password reset");
                        }
                    }
                    else
                    {
                        user = new UserPrincipal(pcMachine, UserName, Password, true);
                        user.DisplayName = UserName;
                        user.Description = "Special account for running the Solvetra Server";
                        user.UserCannotChangePassword = true;
                        user.PasswordNeverExpires = true;
                        user.Save();
                        // In this branch, only a newly created account is added to Administrators.
                        GroupPrincipal group = GroupPrincipal.FindByIdentity(pcMachine, "Administrators");
                        if (group != null)
                        {
                            if (!group.Members.Contains(user))
                            {
                                group.Members.Add(user);
                                group.Save();
                            }
                        }
                        if (eLog != null)
                        {
                            eLog.WriteEntry("SolvetraServer account created");
                        }
                    }

                    // Add SolvetraUser for access to NornedexShare
                        user = UserPrincipal.FindByIdentity(pcMachine, userNameShare);
                        if (user != null)
                        {
                            user.SetPassword(passwordShare);
                        }
                        else
                        {
                            user = new UserPrincipal(pcMachine, userNameShare, passwordShare, true);
                            user.DisplayName = userNameShare;
                            user.Description = "Special account for access to NornedexShare";
                            user.UserCannotChangePassword = true;
                            user.PasswordNeverExpires = true;
                            user.Save();
                        }
                    pcMachine.Dispose();
                }
            }
            catch (Exception Ex)
            {
                // A failure in any account step is logged, and the method still goes on to write
                // the registry values below.
                if (eLog != null)
                {
                    eLog.WriteEntry("Could not create SolvetraServer account, do it manually. Error: " + Ex.Message, EventLogEntryType.Error);
                }
            }
            
            // Save user & domain in registry
            PrefReg.Close();
            // The key was opened read-only above, so it is reopened with write access before
            // saving.
            PrefReg = Registry.LocalMachine.CreateSubKey("Software\\Solvetra\\JMS", RegistryKeyPermissionCheck.ReadWriteSubTree);
            if (IsComputerMemberOfDomain)
            {
                PrefReg.SetValue("Domain", DomainName);
            }
            else
            {
                // An empty Domain marks a machine-local account.
                PrefReg.SetValue("Domain", "");
            }
            PrefReg.SetValue("Username", UserName);
            // Clears any stored password, so a later run without a custom name falls back to the
            // ini serial number.
            PrefReg.SetValue("Password","");
            PrefReg.Close();

            if (eLog != null)
            {
                eLog.WriteEntry("SolvetraServer account setup & checked");
            }
        }
    }

    /// <summary>
    /// RunInstaller(true) lets ManagedInstallerClass.InstallHelper find and run this installer
    /// against the executable.
    /// </summary>
    [RunInstaller(true)]
    public class JMTInstaller : Installer
    {
        private ServiceProcessInstaller processInstaller;
        private ServiceInstaller serviceInstaller;

        public JMTInstaller()
        {
            // The constructor reads the JMTInstall statics at creation time, so AddJMSAsUser must
            // already have filled them in this process.
            processInstaller = new ServiceProcessInstaller();
            serviceInstaller = new ServiceInstaller();

            // Account User makes the service log on as the account below instead of a built-in
            // account.
            processInstaller.Account = ServiceAccount.User;
            // Example: on local machine "SRV01" with the default account, DomainName equals the
            // machine name, giving "SRV01\" followed by UserName.
            processInstaller.Username = JMTInstall.DomainName + "\\" + JMTInstall.UserName;
            processInstaller.Password = JMTInstall.Password;
            serviceInstaller.StartType = ServiceStartMode.Automatic;
            serviceInstaller.ServiceName = "JMT";
            serviceInstaller.Description = "Solvetra Taskmanager for Server-framework";

            // Both installers go into Installers, so one Install or Uninstall pass handles the
            // service registration and its logon account.
            Installers.Add(serviceInstaller);
            Installers.Add(processInstaller);
        }

        /// <summary>
        /// Registers the event source, runs the standard service installation, then tries to start
        /// the new service.
        /// </summary>
        public override void Install(IDictionary stateSaver)
        {
            // Make sure manual registration of eventlog JMT exists
            String sourceName = "JMT-Install";
            String logName = "Application";
            try
            {
                if (!EventLog.SourceExists(sourceName))
                {
                    EventLog.CreateEventSource(sourceName, logName);
                }
                EventLog eLog = new EventLog(logName);
                eLog.Source = sourceName;
            }
            catch
            {
            }

            // The service must be registered by base.Install before the controller below can start
            // it.
            base.Install(stateSaver);

            // Start service ...
            ServiceController serviceController = new ServiceController("JMT");
            try
            {
                // A start failure is only logged: the installation itself still counts as
                // successful and is not rolled back.
                serviceController.Start();
                if (JMTInstall.eLog != null)
                {
                    // Logs through JMTInstall.eLog, which OpenEventLog sets only when it ran in
                    // this process; the local eLog above is not used for this.
                    JMTInstall.eLog.WriteEntry("JMT is installed & started");
                }
            }
            catch (Exception Ex)
            {
                if (JMTInstall.eLog != null)
                {
                    JMTInstall.eLog.WriteEntry("The JMT is installed but could not be started. Please start the service manually. Error: " + Ex.Message, EventLogEntryType.Error);
                }
            }
        }
    }
}
