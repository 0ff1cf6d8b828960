/*
 * Installs, uninstalls, debugs or runs a Windows service named JMR. Interactively, it finds the
 * install root from the executable path and acts on the command-line argument. For install, it
 * prepares a run-as account and its registry values, then calls the managed installer and starts a
 * batch script. Started by the service control manager, it runs the service instead. The installer
 * class reads the static domain, user name and password fields that AddJMSAsUser fills, so those
 * must be set before InstallHelper builds it. Log writes go through a shared static EventLog that
 * stays null if opening it failed.
 */
using Microsoft.Win32;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration.Install;
using System.DirectoryServices.AccountManagement;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Text;
using System.Windows.Forms;

namespace JMR
{
	internal class JMRInstall
	{
		/// <summary>
		/// Root path with a trailing backslash, found from the last "\JMT\" in the upper-cased
		/// executable path: for C:\App\JMT\BIN\JMR.exe the match is at index 6, so the root is
		/// "C:\App\".
		/// </summary>
		public static String PathNornedexRoot;
		public static String UserName;
		public static String Password;
		public static String DomainName;
		private static String MachineName;
		static bool IsComputerMemberOfDomain;
		/// <summary>
		/// Stays null if OpenEventLog failed or was never called, so every write checks it first.
		/// </summary>
		public static EventLog eLog = null;

		const int CSIDL_COMMON_DESKTOPDIRECTORY = 0x0019;
		[DllImport("shell32.dll")]
		static extern bool SHGetSpecialFolderPath(IntPtr hwndOwner, [Out] StringBuilder lpszPath, int nFolder, bool fCreate);
		static void Main(string[] args)
		{
			String exePath = Application.ExecutablePath;
			int i = exePath.ToUpper().LastIndexOf("\\JMT\\");
			if (i > 0)
			{
				PathNornedexRoot = exePath.Substring(0, i + 1);
			}
			else
			{
				MessageBox.Show("JMR not started from \\JMT\\ subdir ...");
				return;
			}
			if (Environment.UserInteractive)
			{
				// Arguments are joined with no separator, so only a lone "--install",
				// "--uninstall" or "--debug" matches; "--install x" becomes "--installx" and does
				// nothing.
				String parameter = string.Concat(args);

				bool isServiceInstalled = false;
				// The constructor alone does not check the service; reading ServiceName throws
				// when no service "JMR" exists, which leaves the flag false.
				try
				{
					ServiceController service = new ServiceController("JMR");
					String serviceName = service.ServiceName;
					isServiceInstalled = true;
				}
				catch { };


				switch (parameter)
				{
					case "--install":
						if (isServiceInstalled == false)
						{
							// Opening the log first lets AddJMSAsUser record its steps, and
							// AddJMSAsUser must run before InstallHelper because the JMRInstaller
							// constructor copies the credentials from the static fields.
							OpenEventLog();
							AddJMSAsUser();

							// Runs the RunInstaller-marked installers in this assembly, which
							// registers the service and starts it through JMRInstaller.Install.
							ManagedInstallerClass.InstallHelper(new string[] { Assembly.GetExecutingAssembly().Location });

							// The batch script runs hidden from the BIN folder after installation;
							// a start failure is only logged.
							Process p = new Process();
							p.StartInfo.FileName = PathNornedexRoot + @"JMT\BIN\JMR-SC.BAT";
							p.StartInfo.WorkingDirectory = PathNornedexRoot + @"JMT\BIN\";
							p.StartInfo.UseShellExecute = true;
							p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
							try
							{
								p.Start();
							}
							catch (Exception x)
							{
								if (eLog != null)
								{
									eLog.WriteEntry("JMR-SC.BAT could not be started. Error: " + x.Message, EventLogEntryType.Error);
								}
							};
						}
						break;

					case "--uninstall":
						if (isServiceInstalled == true)
						{
							OpenEventLog();
							ManagedInstallerClass.InstallHelper(new string[] { "/u", Assembly.GetExecutingAssembly().Location });
						}
						break;

					case "--debug":
						JMR_Code jmrCode = new JMR_Code();
						jmrCode.OnStart();
						// The loop never exits, keeping the process alive while OnStart's work
						// runs, which is why this case has no break.
						while (true) {} // wait ...
				}
			}
			else
			{
				ServiceBase[] ServicesToRun = new ServiceBase[] { new JMRService() };
				ServiceBase.Run(ServicesToRun);
			}
		}
		/// <summary>
		/// Registers the "JMR-Install" source for installer messages and the "JMR" source, both in
		/// the Application log. Any failure is swallowed, leaving eLog null.
		/// </summary>
		private static void OpenEventLog()
		{
			String sSource = "JMR-Install";
			String sLog = "Application";

			try
			{
				if (!EventLog.SourceExists(sSource))
				{
					EventLog.CreateEventSource(sSource, sLog);
				}
				eLog = new System.Diagnostics.EventLog(sLog);
				eLog.Source = sSource;
			}
			catch { };
			try
			{
				if (!EventLog.SourceExists("JMR"))
				{
					EventLog.CreateEventSource("JMR", sLog);
				}
			}
			catch { };
		}
		private static void AddJMSAsUser() 
		{
			// user credentials to be used for access to services 
			DomainName = Environment.UserDomainName;
			MachineName = Environment.MachineName;

			IsComputerMemberOfDomain = false;
			// When logged on locally the user's domain equals the machine name: on machine PC1
			// with domain PC1 the flag stays false, with domain CORP it becomes true.
			if (String.Compare(DomainName.ToUpper(), MachineName.ToUpper()) != 0)
			{
				IsComputerMemberOfDomain = true;
			}


            // Preferred, use data that was entered in the configuration-manager 

            RegistryKey key = Registry.LocalMachine.CreateSubKey(@"Software\Solvetra\JMS", RegistryKeyPermissionCheck.ReadSubTree);
			UserName = (String)key.GetValue("UserName");

			// A registry user name other than SolvetraServer counts as configuration-manager data
			// and is used unchanged; no account is created or changed for it.
			if ((UserName != null) && (String.Compare(UserName, "SolvetraServer") != 0))
			{
				if (eLog != null)
				{
					eLog.WriteEntry("Installing service JMT with credentials entered in Registry");
				}
				// entered in the configurator 
				DomainName = (String)key.GetValue("Domain");
				Password = (String)key.GetValue("Password");
				// An empty or missing Domain value falls back to the current user's domain.
				if (String.IsNullOrEmpty(DomainName))
				{
					DomainName = Environment.UserDomainName;
				}
				key.Close();
			}
			else // use the default SolvetraServer-account
			{
				// The default account's password is the SerialNr value from jms.ini under the root
				// path.
				JMR_Code.IniFile iniFile = new JMR_Code.IniFile(PathNornedexRoot + @"prog\jms.ini");
				Password = iniFile.IniReadValue("NornedexSettings", "SerialNr");
				UserName = "SolvetraServer";

				// Get the user. Insert new or change password if account exist 
				try
				{
					// In a domain the account is looked up or created in the domain, and only a
					// newly created one is put in Domain Admins. Either way it is then added to
					// the local Administrators group.
					if (IsComputerMemberOfDomain)
					{
						PrincipalContext machinecontext = new PrincipalContext(ContextType.Machine);
						PrincipalContext principalctx = new PrincipalContext(ContextType.Domain, DomainName);

						UserPrincipal usr = UserPrincipal.FindByIdentity(principalctx, UserName);
						if (usr != null)
							usr.SetPassword(Password);
						else
						{
							// create the new user 
							usr = new UserPrincipal(principalctx, UserName, Password, true);

							usr.DisplayName = UserName;
							usr.Description = "Special account for running the Solvetra Server";
							usr.UserCannotChangePassword = true;
							usr.PasswordNeverExpires = true;

							usr.Save();
							GroupPrincipal domainadmingroup = GroupPrincipal.FindByIdentity(principalctx, "Domain Admins");

							if (domainadmingroup != null)
							{
								if (!domainadmingroup.Members.Contains(usr))
								{
									domainadmingroup.Members.Add(usr);
									domainadmingroup.Save();
								}
								domainadmingroup.Dispose();
							}
						}
						// Unlike the local branch, this applies whether the account was found or
						// newly created.
						GroupPrincipal grp = GroupPrincipal.FindByIdentity(machinecontext, "Administrators");
						if (grp != null)
						{
							// Check if the new user is already member of Administrators-group 
							if (!grp.Members.Contains(usr))
							{
								grp.Members.Add(usr);
								grp.Save();
							}

							grp.Dispose();
						}
						machinecontext.Dispose();
						principalctx.Dispose();
					}
					else
					{
						// Without a domain the account is local. Only a newly created account is
						// added to Administrators; an existing one just gets its password reset.
						PrincipalContext principalctx = new PrincipalContext(ContextType.Machine);
						UserPrincipal usr = UserPrincipal.FindByIdentity(principalctx, UserName);
						if (usr != null)
						{
							usr.SetPassword(Password);
							if (eLog != null)
							{
								eLog.WriteEntry("SolvetraServer password reset");
							}
						}
						else
						{
							// create the new user 
							usr = new UserPrincipal(principalctx, UserName, Password, true);

							usr.DisplayName = UserName;
							usr.Description = "Special account for running the Solvetra Server";
							usr.UserCannotChangePassword = true;
							usr.PasswordNeverExpires = true;

							usr.Save();
							GroupPrincipal grp = GroupPrincipal.FindByIdentity(principalctx, "Administrators");

							if (grp != null && !grp.Members.Contains(usr))
							{
								grp.Members.Add(usr);
								grp.Save();
							}
							if (eLog != null)
							{
								eLog.WriteEntry("SolvetraServer account created");
							}
						}
						principalctx.Dispose();
					}
				}
				catch (Exception x) // exception may happen if it is a user unknown by this machine e.g. an AD-user not connected to the machine 
				{
					if (eLog != null)
					{
						eLog.WriteEntry("Could not create SolvetraServer account, do it manually. Error: " + x.Message, EventLogEntryType.Error);
					}
				}

				// Reopened with write access because the first handle was read-only. Registry
				// value names are case-insensitive, so "Username" overwrites the "UserName" read
				// earlier, and the next install takes this default-account branch again.
				key.Close();
				key = Registry.LocalMachine.CreateSubKey(@"Software\Solvetra\JMS", RegistryKeyPermissionCheck.ReadWriteSubTree);
				if (IsComputerMemberOfDomain)
				{
					key.SetValue("Domain", DomainName);
				}
				else
				{
					key.SetValue("Domain", "");
				}

				key.SetValue("Username", UserName);
				key.SetValue("Password", "");
				key.Close();
				if (eLog != null)
				{
					eLog.WriteEntry("SolvetraServer account setup & checked");
				}
			}
			
        } 
	}
	/// <summary>
	/// Its constructor runs inside InstallHelper and reads JMRInstall's static fields at that
	/// moment.
	/// </summary>
	[RunInstaller(true)]
	public class JMRInstaller : Installer
	{
		ServiceProcessInstaller processInstaller = null; ServiceInstaller serviceInstaller = null;
		public JMRInstaller()
		{
			processInstaller = new ServiceProcessInstaller(); serviceInstaller = new ServiceInstaller();
			processInstaller.Account = ServiceAccount.User;
			processInstaller.Username = JMRInstall.DomainName + "\\" + JMRInstall.UserName;
			processInstaller.Password = JMRInstall.Password;

			serviceInstaller.StartType = ServiceStartMode.Automatic; serviceInstaller.ServiceName = "JMR";
			serviceInstaller.Description = "Solvetra Restart Service";

			Installers.Add(serviceInstaller); Installers.Add(processInstaller);
		}
		public override void Install(IDictionary stateSaver)
		{
			String sSource = "JMR-Install";
			String sLog = "Application";
			try
			{
				if (!EventLog.SourceExists(sSource))
				{
					EventLog.CreateEventSource(sSource, sLog);
				}
				EventLog eLog = new System.Diagnostics.EventLog(sLog);
				eLog.Source = sSource;
			}
			catch { };

			// Registers the service first so that the controller below can find "JMR".
			base.Install(stateSaver);
			ServiceController serviceController = new ServiceController("JMR");
			try
			{
				// A start failure is logged but does not fail or roll back the installation.
				serviceController.Start();
				if (JMRInstall.eLog != null)
				{
					JMRInstall.eLog.WriteEntry("JMR is installed & started");
				}
			}
			catch (Exception ex)
			{
				if (JMRInstall.eLog != null)
				{
					JMRInstall.eLog.WriteEntry("The JMR is installed but could not be started. Please start the service manually. Error: " + ex.Message, EventLogEntryType.Error);
				}
			}
		}
	}
}
