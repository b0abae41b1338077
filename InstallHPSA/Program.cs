/*
 * Runs a Windows installer from start to finish and returns a process exit code. Main first checks
 * the OS, the rights, the framework, the platform filters and whether the application is running,
 * and any failed check ends the run. It then compares the installed version with this executable's
 * version. On an upgrade it saves the old settings into static fields and removes the previous
 * install. It runs msiinstaller.exe, and on success it writes the saved settings back and runs a
 * fixed sequence of post-install dialogs and helpers. Every step appends to the shared sbInstall
 * log, and the finally block writes that log to %temp%.
 */
using System;
using System.IO;
using System.Text;
using Microsoft.Win32;
using System.Diagnostics;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace InstallHPSA
{
    class Program
    {
        #region WINAPI
        /// <summary>
        /// P/Invoke to user32 ShowWindow. The SW_ constants below are nCmdShow values it accepts.
        /// </summary>
        [DllImport("user32.dll")] 
        static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);
        const int SW_MINIMIZE = 6;
        const int SW_MAXIMIZE = 3;
        const int SW_RESTORE = 9;
        #endregion

        /// <summary>
        /// Set by isNewer when the installed version equals this executable's version.
        /// </summary>
        private static bool isMaintenanceOn3 = false;
        /// <summary>
        /// The fields from here to ProductID hold settings that getHCSettings captures from the
        /// previous install before it is removed. setHCSettings writes them back after the MSI
        /// succeeds. On a fresh install they keep their defaults (null or false), so nothing is
        /// restored.
        /// </summary>
        private static string sSchedulerFrequency;
        private static string sSchedulerTime;
        private static string tuneUpFrequencey;
        private static string tuenUpRunTime;
        private static string tuneUpRunDay;
        private static string installSetting;
        /// <summary>
        /// The previous messenger notification setting. SetSystemTrayProperties passes it on to
        /// csSettings, and setSchedule reads it: with "0" or "1" on an upgrade that keeps the tray,
        /// the first-boot opt-in is suppressed.
        /// </summary>
        private static string NotifySettings;
        private static bool isSendEnabled;
        /// <summary>
        /// Copied into a fresh csSettings in setHCSettings, before any registry writes are made.
        /// </summary>
        private static string SysID;
        private static string ProductID;
        /// <summary>
        /// Process result returned by Main. It is set to 1602 before the checks, so every early
        /// return reports 1602. Later it is replaced by the MSI exit code, and it can be forced to
        /// 3010 by the tray steps.
        /// </summary>
        private static int exitCode = 0;
        /// <summary>
        /// Major part of the version installed before this run, or 0 on a fresh install.
        /// SetSystemTrayProperties branches on whether it is below 6.
        /// </summary>
        internal static int VersionUpgrading = 0;
        /// <summary>
        /// Shared install log. Every method appends to it, and Main's finally block writes it out
        /// once per run, on early returns and failures as well.
        /// </summary>
        internal static StringBuilder sbInstall;
        /// <summary>
        /// True unless the upgrade check finds that the tray component being installed is not newer
        /// than the one already present. When false, tray registration and the first-boot opt-in
        /// for notify modes "0"/"1" are skipped.
        /// </summary>
        internal static bool InstallSystemTray;
        /// <summary>
        /// Set to true only when the MSI returns 0 or 3010.
        /// </summary>
        private static bool IsInstallSuccessful;

        [STAThread]
        static int Main(string[] args)
        {
            // One try covers the whole run, so an unexpected exception is logged with its stack
            // trace. The finally block still deletes upgrade.txt and writes the log.
            try
            {
                // The log is created first because every later check, and the finally block,
                // append to it.
                sbInstall = new StringBuilder();
                // Preset so that each prerequisite check below can return this code without
                // setting it itself.
                exitCode = 1602;

                csSettings csConfig = new csSettings();

                //added debug switch to int the install to bypass OS check.
                if (!csConfig.IsWindows7() && !csConfig.IsTestModeInstall())
                {
                    // The checks run in a fixed order: OS (unless test mode), admin rights, .NET
                    // 3.5, manufacturer filter, product-line filter, then the running application.
                    // The first failure shows its message, logs it and returns 1602.
                    MessageBox.Show(csConfig.getResourceTranslation("Install_OS"));
                    sbInstall.AppendLine("Error: " + csConfig.getResourceTranslation("Install_OS"));
                    sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    return exitCode;
                }
                // The admin probe writes init.txt under %windir%\help\oem. That file is removed
                // near the end of a successful run.
                if (!hasAdminRights())
                {
                    MessageBox.Show(csConfig.getResourceTranslation("Install_Admin"));
                    sbInstall.AppendLine("Error: " + csConfig.getResourceTranslation("Install_Admin"));
                    sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    return exitCode;
                }
                if (!csConfig.is35FrameworkInstalled())
                {
                    MessageBox.Show(csConfig.getResourceTranslation("Install_Framework"));
                    sbInstall.AppendLine("Error: " + csConfig.getResourceTranslation("Install_Framework"));
                    sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    return exitCode;
                }

                if (csConfig.IsManufacturerFilteredOut())
                {
                    MessageBox.Show(csConfig.getResourceTranslation("Install_NotSupported"));
                    sbInstall.AppendLine("Error: " + csConfig.getResourceTranslation("Install_NotSupported"));
                    sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    return exitCode;
                }

                if (csConfig.IsPLFilteredOut())
                {
                    MessageBox.Show(csConfig.getResourceTranslation("Install_NotSupported"));
                    sbInstall.AppendLine("Error: " + csConfig.getResourceTranslation("Install_NotSupported"));
                    sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    return exitCode;
                }

                // Unlike the other checks, this message is a fixed English string rather than a
                // resource translation.
                if (csConfig.IsHPSAExecutingSP())
                {
                    string strMsg = "IXVEVO Support Assistant is currently open. Please close the application before attempting to install it.";
                    MessageBox.Show(strMsg);
                    sbInstall.AppendLine("Error: " + strMsg);
                    sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    return exitCode; 
                }

                // silentInstall suppresses message boxes and the final forms, but the removal and
                // install dialogs are still created with it as a flag.
                bool silentInstall = false;
                bool isPreInstall = csConfig.IsPreinstall();
                // Every argument is forwarded unchanged to msiinstaller.exe, each followed by a
                // space. For example, args {"/S", "X=1"} give po = "/S X=1 " and silentInstall =
                // true, because the switch test is case-insensitive.
                string po = "";

                if (args != null)
                {
                    for (int i = 0; i < args.Length; i++)
                    {
                        if (args[i].ToLower() == "/s" || args[i].ToLower() == "-s")
                        {  //silent install
                            silentInstall = true;
                        }
                        po += args[i] + " ";
                    }
                }
                //check version installed and installing
                if (isNewer())
                {  //older product
                    // When a newer version is installed, the run aborts with 1602. In silent mode
                    // there is no message box and this reason is not written to the log.
                    if (!silentInstall)
                    {
                        MessageBox.Show(csConfig.getResourceTranslation("Install_Version"));
                        sbInstall.AppendLine("Error: " + csConfig.getResourceTranslation("Install_Version"));
                        sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    }
                    return exitCode;
                }

                //HCSettings Tasklist
                bool isUpgrade = false;
                // The default is to install the tray. Only the upgrade version comparison below
                // can turn this off.
                InstallSystemTray = true;
                Version objAppVersion = new Version(getAppVersion());

                if (objAppVersion.Major > 0)
                {
                    // Errors while preparing the upgrade are logged and the run continues. If one
                    // happens before getHCSettings, the saved-settings fields stay empty and
                    // setHCSettings restores nothing.
                    try
                    {
                        VersionUpgrading = objAppVersion.Major;
                        isUpgrade = true;
                        string szInstallType = "upgrade";

                        //determine if we should install the taskbar on upgrade
                        if (File.Exists(Application.StartupPath + "\\TaskBar.txt"))
                        {
                            if (File.Exists(getMainAppPath() + "Resources\\GARRIRAMessenger\\GARRIRATaskbar.dll"))
                            {
                                Version verTaskBarInstalled = new Version(FileVersionInfo.GetVersionInfo(getMainAppPath() + "Resources\\GARRIRAMessenger\\GARRIRATaskbar.dll").FileVersion);
                                sbInstall.AppendLine("System Tray Version Installed: " + verTaskBarInstalled);
                                Version verTaskBarInstalling = new Version(File.ReadAllText(Application.StartupPath + "\\TaskBar.txt"));

                                if (verTaskBarInstalling > verTaskBarInstalled)
                                {
                                    sbInstall.AppendLine("System Tray Upgrading to: " + verTaskBarInstalling);
                                }
                                else
                                {
                                    szInstallType = szInstallType + " KeepSystemTray";
                                    InstallSystemTray = false;
                                    sbInstall.AppendLine("System Tray Not Upgraded. Version Installing: " + verTaskBarInstalling);
                                }
                                sbInstall.AppendLine("");
                            }
                        }

                        // The attributes are reset first so that a read-only upgrade.txt left by
                        // an earlier run can be overwritten. The file contains "upgrade" or
                        // "upgrade KeepSystemTray", and the finally block deletes it.
                        if (File.Exists(System.Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt"))
                        {
                            File.SetAttributes(System.Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt", FileAttributes.Normal);
                        }
                        File.WriteAllText(System.Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt", szInstallType);

                        sbInstall.AppendLine("Upgrading version: " + objAppVersion.ToString());

                        //Save hc settings
                        getHCSettings();
                    }
                    catch (Exception ex)
                    {
                        sbInstall.AppendLine("An Error occured: " + ex.Message);
                        sbInstall.AppendLine("");
                    }
                    sbInstall.AppendLine("Install Settings:");
                    sbInstall.AppendLine("Ugrading: " + isUpgrade.ToString());
                    sbInstall.AppendLine("Preinstall: " + isPreInstall.ToString());
                    sbInstall.AppendLine("Installing System Tray Icon: " + InstallSystemTray.ToString());
                    sbInstall.AppendLine("");

                    //first replace copy the setup exe (for cleanup in event msi fails
                    if (File.Exists(getAppPath() + "tools\\UninstallHPTCA.exe"))
                    {
                        // Read-only attributes are cleared before each overwrite, because
                        // File.Copy with overwrite set fails on a read-only destination. The same
                        // uninstaller is placed under both file names, in the tools folder and in
                        // %temp%.
                        File.SetAttributes(getAppPath() + "tools\\UninstallHPTCA.exe", FileAttributes.Normal);
                        if (File.Exists(System.Environment.GetEnvironmentVariable("temp") + "\\UninstallHPTCA.exe"))
                        {
                            File.SetAttributes(System.Environment.GetEnvironmentVariable("temp") + "\\UninstallHPTCA.exe", FileAttributes.Normal);
                        }
                        File.Copy(Application.StartupPath + "\\UninstallHPSA.exe", getAppPath() + "tools\\UninstallHPTCA.exe", true);
                        File.Copy(Application.StartupPath + "\\UninstallHPSA.exe", System.Environment.GetEnvironmentVariable("temp") + "\\UninstallHPTCA.exe", true);
                    }

                    if (Directory.Exists(getAppPath() + "tools"))
                    {
                        File.Copy(Application.StartupPath + "\\UninstallHPSA.exe", getAppPath() + "tools\\UninstallHPSA.exe", true);
                    }

                    if (File.Exists(System.Environment.GetEnvironmentVariable("temp") + "\\UninstallHPSA.exe"))
                    {
                        File.SetAttributes(System.Environment.GetEnvironmentVariable("temp") + "\\UninstallHPSA.exe", FileAttributes.Normal);
                    }
                    File.Copy(Application.StartupPath + "\\UninstallHPSA.exe", System.Environment.GetEnvironmentVariable("temp") + "\\UninstallHPSA.exe", true);
                    
                    //run the UninstallHPSA.exe
                    sbInstall.AppendLine("Removing previous installation");
                    // Removing the previous installation runs as a modal dialog. It has to finish
                    // before the MSI runs, and it receives the silent and upgrade flags.
                    RemPrev dlgRemovePrevious = new RemPrev(RemPrev.RunTasks.RemoveALL, silentInstall, isUpgrade);
                    dlgRemovePrevious.ShowDialog();
                }                

                // This and the following steps run for both fresh installs and upgrades. The
                // service stops are logged with their exit codes, but a failure does not stop the
                // install.
                deleteMSI();  //delete the msi incase this installation fails to prevent conflicts with next install
                stopService("IXVEVO Support Assistant Service");
                stopService("trustedinstaller");

                sbInstall.AppendLine("Setting ProductLine: " + csConfig.setPSGProductFamily());
                installTasks instTasks = new installTasks();
                instTasks.remInstallShieldMess("{495A8A3C-8FD0-4C46-9979-95C26181A1AB}");

                sbInstall.AppendLine("Installing Help and Support (pre-install)");
                // The pre-install Help and Support step and the removal of stand-alone resources
                // run as modal dialogs, in this order, before the MSI.
                RemPrev dlgInstallHelpSupportPre = new RemPrev(RemPrev.RunTasks.InstallHelpSupportPre, silentInstall, isUpgrade);
                dlgInstallHelpSupportPre.ShowDialog();

                //remove stand alone resources here
                sbInstall.AppendLine("Removing stand-alone resources");
                RemPrev dlgResources = new RemPrev(RemPrev.RunTasks.RemoveStandAloneResources, silentInstall, isUpgrade);
                dlgResources.ShowDialog();

                //run the msiinstaller.exe
                ProcessStartInfo p = new ProcessStartInfo();
                Process installerPro = new Process();
                installerPro.StartInfo = p;
                p.FileName = Application.StartupPath + "\\msiinstaller.exe";
                p.CreateNoWindow = true;
                p.Arguments = po;
                sbInstall.AppendLine("Executing MSI:" + Application.StartupPath + "\\msiinstaller.exe");
                installerPro.Start();
                installerPro.WaitForExit();
                try
                {
                    exitCode = installerPro.ExitCode;
                }
                catch
                {
                    // If the exit code cannot be read, 99999 is used. That is neither 0 nor 3010,
                    // so all post-install steps are skipped.
                    exitCode = 99999;
                }
                sbInstall.AppendLine("MSI Return Code: " + exitCode.ToString());
                if(exitCode == -3)
                {
                    exitCode = -3;
                }
                // Only 0 and 3010 count as success. Any other code skips every step below, but
                // still cleans up init.txt and reports the code.
                if (exitCode == 0 || exitCode == 3010)
                {//success                                        
                    IsInstallSuccessful = true;

                    //continues to install settings for upgraded version and reboot if necessary
                    bool takeNextSteps = true;

                    //set producttype
                    setProductType();

                    //set hphdc oob mode
                    csConfig.SetOOBEMode(silentInstall);

                    //kill ASL if installed
                    killASLUnistaller();

                    sbInstall.AppendLine("Reseting optin values for upgrades");
                    // objAppVersion was read before the old install was removed. Passing it lets
                    // setHCSettings decide which saved settings apply. A 5.x predecessor gets the
                    // scheduler and tune-up values back, while a 4.x one gets only Install and
                    // Send.
                    setHCSettings(objAppVersion);

                    //set asl country
                    csConfig.setAslLanguage();  //subsequent calls into the ASL.dll will set it anyway.

                    //Replacing uninstall file
                    updateUnistallFiles();

                    //set the ASL uniqueID in speccfic file if it does not exist
                    SetAslID();

                    //set up int and schedule
                    sbInstall.AppendLine("Setting First boot scheduled task");
                    bool showInt = true;   //we always shwo the int now [11-18-10]
                    // An upgrade that keeps the tray, with notify setting "0" or "1", turns this
                    // true into false inside setSchedule.
                    setSchedule(showInt, isUpgrade);

                    //install resources
                    sbInstall.AppendLine("Installing Resources");
                    RemPrev dlgResourceLoc = new RemPrev(RemPrev.RunTasks.InstallResources, silentInstall, isUpgrade);
                    dlgResourceLoc.ShowDialog();

                    //install taskbar(hpsfmessenger)
                    sbInstall.AppendLine("Installing System Tray");
                    RemPrev dlg = new RemPrev(RemPrev.RunTasks.InstallTaskBar, silentInstall, isUpgrade);
                    // Any tray-install result other than Yes cancels SetSystemTrayProperties at
                    // the end and forces 3010. A non-silent run then launches the reboot window
                    // instead of the Completed form.
                    DialogResult di = dlg.ShowDialog();
                    if (di != DialogResult.Yes)
                    {
                        takeNextSteps = false;
                        exitCode = 3010;
                    }
                        sbInstall.AppendLine("Deleting shortcuts for older installations.");
                        instTasks.deleteShortCuts();  //moved from the MSI during upgrade
                    instTasks.deleteWHNSetupShortcut();  //remove WHN setup shortcuts
                        sbInstall.AppendLine("Remove the word 'support' so that HPSA shows up in start menu.");
                        instTasks.removeSupportFromStartMenu();

                    //install HPACLM
                    sbInstall.AppendLine("Installing ACLM.Net");
                    RemPrev dlgACLM = new RemPrev(RemPrev.RunTasks.InstallACLM, silentInstall, isUpgrade);
                    dlgACLM.ShowDialog();

                    //install Ceement
                    sbInstall.AppendLine("Installing Ceement");
                    RemPrev dlgCeement = new RemPrev(RemPrev.RunTasks.InstallCeement, silentInstall, isUpgrade);
                    dlgCeement.ShowDialog();

                    //set SharedUninstall key
                    sbInstall.AppendLine("Set Shared Uninstall Key");
                    instTasks.setSharedUninstall();

                    //register HPU
                    sbInstall.AppendLine("Register HPU (if it was unregistered incorrectly by previous version.)");
                    // The DLL path switches to the x86 Program Files folder whenever csSettings
                    // reports a Wow6432Node registry prefix.
                    string hpuPath = System.Environment.GetEnvironmentVariable("programfiles");
                    if (csConfig.set64BitPath() != "")
                    {
                        hpuPath = System.Environment.GetEnvironmentVariable("programfiles(x86)");
                    }
                    hpuPath = hpuPath + "\\IXVEVO\\Common\\hpupdatecomponent.dll";
                    instTasks.RegisterDll(hpuPath);

                    //set UUID  - preIPG
                    sbInstall.AppendLine("Set UUID");
                    instTasks.setUUID();
                    
                    //Copy the HPSA updater
                    sbInstall.AppendLine("Copy HPSA Updater");
                    instTasks.CopyHPSAUpdater(isUpgrade);

                    sbInstall.AppendLine("Installing Help and Support (post-install)");
                    RemPrev dlgInstallHelpSupportPost = new RemPrev(RemPrev.RunTasks.InstallHelpSupportPost, silentInstall, isUpgrade);
                    dlgInstallHelpSupportPost.ShowDialog();

                    // This runs last, after the post-install Help and Support step. For an upgrade
                    // from major version 6 or later, it can still set exitCode to 3010 before the
                    // reboot decision below.
                    if (takeNextSteps)
                    {
                        SetSystemTrayProperties(silentInstall, isUpgrade, isPreInstall);
                    }

                }

                //Cleanup the init file created to get window/help/oem privileges
                removeFile(System.Environment.GetEnvironmentVariable("windir") + "\\help\\oem\\init.txt");

                // The final code is written to standard output as well as being returned, whether
                // or not the run is silent.
                Console.Write(exitCode.ToString());

                if (!silentInstall)
                {
                    // In a non-silent run the user sees exactly one closing UI: the reboot
                    // launcher for 3010, or the Completed form showing the code for anything else,
                    // failures included.
                    if (exitCode == 3010)
                    {  //reboot window is only shown when the msi install returns success reboot in msi requested
                        sbInstall.AppendLine("Reboot Window displayed. A reboot is requested");
                        Process.Start(csConfig.getMainAppPath() + "GARRIRA.exe", "/Reboot");
                    }
                    else
                    {
                        Completed frm = new Completed(exitCode.ToString());
                        frm.TopMost = true;
                        frm.ShowDialog();
                    }
                }
                sbInstall.AppendLine("Exit code: " + exitCode.ToString());
                sbInstall.AppendLine("Installation has completed.");

                return exitCode;
            }
            catch (Exception ex)
            {
                // After an exception, control falls through the finally block to the return below.
                // It returns whatever exitCode held when the failure happened.
                Console.Write(ex.Message);
                sbInstall.AppendLine("An error occured before the installation was completed. Error: " + ex.Message);
                sbInstall.Append(ex.StackTrace);
            }
            finally
            {
                //cleanup
                try
                {
                    // Cleanup of upgrade.txt has its own empty catch, so a failure here cannot
                    // stop the log from being written.
                    if(File.Exists(System.Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt"))
                    {
                        File.Delete(System.Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt");
                    }
                }
                catch { }

                //Close InstallShield message box
                installTasks instTasks = new installTasks();
                // The same helper is called with an empty string here, after being called with a
                // GUID before the install.
                instTasks.remInstallShieldMess("");

                //write log to temp directory
                File.WriteAllText(System.Environment.GetEnvironmentVariable("temp") + "\\HPSA_Install_" + new Random().Next().ToString() + ".txt", sbInstall.ToString());
            }
            // Reached only when the outer catch handled an exception. The try body otherwise
            // returns on its own.
            return exitCode;
        }
        /// <summary>
        /// Registers and shows the tray messenger after a successful install. Fresh installs and
        /// upgrades from versions below 6 try it now. Upgrades from 6 or later defer it to the next
        /// reboot by setting exitCode to 3010.
        /// </summary>
        private static void SetSystemTrayProperties(bool bSilent, bool isUpgrading, bool isPreInstall)
        {
            sbInstall.AppendLine("Setting System Tray Properties");
            csSettings csConfig = new csSettings();
            // The saved notify setting is handed to csSettings before any tray call. That is only
            // possible when getHCSettings ran during an upgrade.
            if (!String.IsNullOrEmpty(NotifySettings))
            {
                csConfig.NotifySetting = NotifySettings;
            }

            //PreInstall flag is set in the SP
            if (!InstallSystemTray)
            {
                sbInstall.AppendLine("We did not change the system tray. We upgraded a version that had the same system tray dll version installed.");
                sbInstall.AppendLine("");
                return;
            }

            if (isUpgrading)
            {
                // VersionUpgrading is the major version of the old install. For example, 5 takes
                // this branch, while 6 or 7 goes to the deferred path.
                if (VersionUpgrading < 6)
                {
                    // A result of 1 is retried once after 5 seconds. A result of 0 means success.
                    // Other values, or a second 1, are not logged and are not retried.
                    int iValue = csConfig.ShowMessengerInTaskBar();
                    if (iValue == 1)
                    {  //if first attempt fails, it is usually because another session is authenticating the current logged in user. This happens in warranty expired 
                        //sleep for 5 seconds then try again
                        System.Threading.Thread.Sleep(5000);
                        iValue = csConfig.ShowMessengerInTaskBar();
                    }

                    if (iValue == 0)
                    {
                        sbInstall.AppendLine("We Upgraded a version < 6 so we can register and show the taskbar.");
                    }
                }
                else
                {//6 
                    // Forcing 3010 here makes Main show the reboot window instead of the Completed
                    // form.
                    exitCode = 3010;
                    sbInstall.AppendLine("Upgrading a version with the system tray and installing system tray. Therefore, taskbar installation will be done after next reboot");
                }
            }
            else
            {
                int iValue = csConfig.ShowMessengerInTaskBar();
                if (iValue == 1)
                {  //if first attempt fails, it is usually because another session is authenticating the current logged in user. This happens in warranty expired 
                    //sleep for 5 seconds then try again
                    System.Threading.Thread.Sleep(5000);
                    iValue = csConfig.ShowMessengerInTaskBar();
                }

                if (iValue == 0)
                {
                    sbInstall.AppendLine("We should have registered the taskbar. Now we are showing in the sytem tray.");
                }
            }
            sbInstall.AppendLine("");
        }
        /// <summary>
        /// Sets the application country from the user's location reported by csSettings.
        /// </summary>
        public static void BindCountries()
        {
            csSettings csConfig = new csSettings();
            setGARRIRACountry(csConfig.getUserLocation());
        }
        internal static void setGARRIRACountry(string IsoTwoLetter)
        {
            //set the country in garrira
            try
            {
                // The key is opened for writing. If it is missing, OpenSubKey returns null, and
                // the SetValue call throws into the catch, which logs the error and continues.
                RegistryKey regKey = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA", true);
                regKey.SetValue("Country", IsoTwoLetter);
                sbInstall.AppendLine("Set HPSA Country: " + IsoTwoLetter);
                sbInstall.AppendLine("");
            }
            catch (Exception ex)
            {
                sbInstall.AppendLine("An Error occured: " + ex.Message);
                sbInstall.AppendLine("");
            }
        }
        /// <summary>
        /// Force-ends the named uninstaller and any child processes by using taskkill with /T /F.
        /// Any failure to start taskkill is ignored.
        /// </summary>
        private static void killASLUnistaller()
        {
            try
            {
                Process p = new Process();
                p.StartInfo.FileName = "taskkill";
                p.StartInfo.Arguments = "/IM UninstallHPActiveSupportLibrary.exe /T /F";
                p.StartInfo.CreateNoWindow = true;
                p.Start();
                p.WaitForExit();
            }
            catch { }
        }
        /// <summary>
        /// Stops a Windows service through net.exe with the name quoted, so names with spaces work.
        /// The exitCode here is a local variable and does not change the field Main returns.
        /// </summary>
        private static void stopService(string strName)
        {
            try
            {
                Process p = new Process();

                // Use ProcessStartInfo class
                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.FileName = Environment.GetEnvironmentVariable("windir") + "\\system32\\net.exe";
                startInfo.Arguments = "stop \"" + strName + "\"";
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                startInfo.CreateNoWindow = true;
                p.StartInfo = startInfo;
                p.Start();
                p.WaitForExit();
                int exitCode = p.ExitCode;
                sbInstall.AppendLine("Service Stopped: " + strName + " Exit Code: " + exitCode);
            }
            catch (Exception ex)
            {
                sbInstall.AppendLine("Error Stopping Service: " + strName + " Message: " + ex.Message);
            }
        }
        /// <summary>
        /// Tests admin rights by trying to write an empty init.txt under %windir%\help\oem. Any
        /// exception, including a missing folder, counts as no rights. On success the file stays in
        /// place until Main removes it.
        /// </summary>
        private static bool hasAdminRights()
        {
            try
            {
                File.WriteAllText(System.Environment.GetEnvironmentVariable("windir") + "\\help\\oem\\init.txt", "");
                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Deletes a file if it exists and ignores every error, so callers cannot tell whether the
        /// delete happened.
        /// </summary>
        private static void removeFile(string strFile)
        {            
            try
            {
                if (File.Exists(strFile))
                {
                    File.Delete(strFile);
                }
            }
            catch { }
        }

        /// <summary>
        /// Must run before the old install is removed, because it reads the current settings
        /// through csSettings. Empty scheduler values do not overwrite the fields. The other values
        /// are assigned as read, so they can be null or empty.
        /// </summary>
        private static void getHCSettings()
        {
            csSettings csConfig = new csSettings();
            string sTemp;

            sTemp = csConfig.getScheduleFrequency();
            if (sTemp != null && sTemp != "")
                sSchedulerFrequency = sTemp;

            sTemp = csConfig.getScheduleRunTime();
            if (sTemp != null && sTemp != "")
                sSchedulerTime = sTemp;
                    
            installSetting = csConfig.getInstallSetting();

            isSendEnabled = csConfig.getHCSendSetting();

            SysID = csConfig._SysID;
            ProductID = csConfig._ProductID;

            tuenUpRunTime = csConfig.HPSATuneupRunTime;   //read in from the GARRIRA folder
            tuneUpFrequencey = csConfig.HPSATuneupFrequnecy;  //read in from the GARRIRA folder
            tuneUpRunDay = csConfig.HPSATuneupRunDay;  //read in from the GARRIRA folder

            NotifySettings = csConfig.getNotifySetting();

            sbInstall.AppendLine("Saving Previous Installation Settings for Upgrade:");
            sbInstall.AppendLine("Analysis Frequency: " + sSchedulerFrequency);
            sbInstall.AppendLine("Analysis Run Time: " + sSchedulerTime);
            sbInstall.AppendLine("Reporting Optin: " + isSendEnabled.ToString());
            sbInstall.AppendLine("Tuneup Run Time: " + tuenUpRunTime);
            sbInstall.AppendLine("Tuneup Frequency: " + tuneUpFrequencey);
            sbInstall.AppendLine("Tuneup Run Day: " + tuneUpRunDay); 
            sbInstall.AppendLine("Install Optin: " + installSetting);
            sbInstall.AppendLine("Messenger Notification Setting: " + NotifySettings); 

            sbInstall.AppendLine("");
        }
        /// <summary>
        /// Runs GARRIRA_Utils.exe to create the first-boot task. The booleans are passed as
        /// "True"/"False", for example "/SetFirstBootTask True False" for a fresh install. Any
        /// exception is swallowed and nothing is logged.
        /// </summary>
        private static void setSchedule(bool createOptin, bool isUpgrade)
        {
            try
            {

                if (isUpgrade)
                {
                    if (!InstallSystemTray)
                    {
                        // Only upgrades that keep the existing tray are affected. Notify values
                        // "0" and "1" have no tray, so the opt-in is turned off for them.
                        if (NotifySettings == "0" || NotifySettings =="1")  //0 or 1 have no taskbar assciated
                            createOptin = false;
                    }
                }

                Process p = new Process();
                // Use ProcessStartInfo class
                ProcessStartInfo startInfo = new ProcessStartInfo();
                // getHPTCAPath supplies the folder and must end with a separator, because the file
                // name is appended directly.
                startInfo.FileName = getHPTCAPath() + "GARRIRA_Utils.exe";
                startInfo.Arguments = "/SetFirstBootTask " + createOptin.ToString() + " " + isUpgrade.ToString();
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                startInfo.CreateNoWindow = true;
                p.StartInfo = startInfo;
                p.Start();
                p.WaitForExit();
                int exitCode = p.ExitCode;
                sbInstall.AppendLine("Executing: " + getHPTCAPath() + "GARRIRA_Utils.exe /SetFirstBootTask " + createOptin.ToString() + " " + isUpgrade.ToString());
                sbInstall.AppendLine("Exit Code: " + exitCode.ToString());
                sbInstall.AppendLine("");
            }
            catch { }
        }
        /// <summary>
        /// Writes the captured settings back into the registry after the MSI succeeds. Each value
        /// is written only when it is present. One try covers every write, so the first failure,
        /// such as a missing key, skips all the writes after it.
        /// </summary>
        private static void setHCSettings(Version verInstalled)
        {
            try
            {
                csSettings csConfig = new csSettings();
                csConfig._SysID = SysID;
                csConfig._ProductID = ProductID;

                if (!String.IsNullOrEmpty(installSetting))
                {
                    RegistryKey rk_ts = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC", true);
                    rk_ts.SetValue("Install", installSetting);
                    rk_ts.Close();
                }

                // Send is written only when it was enabled before. A disabled setting is left to
                // whatever the new install wrote.
                if (isSendEnabled)
                {
                    RegistryKey rk_ts = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC", true);
                    rk_ts.SetValue("Send", "Yes");
                    rk_ts.Close();
                }

                // Scheduler and tune-up values are restored only when the previous major version
                // is above 4.
                if (verInstalled.Major > 4)
                {
                    //5.6 and up
                    if (!String.IsNullOrEmpty(sSchedulerTime))
                    {
                        RegistryKey rk_ts = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC", true);
                        rk_ts.SetValue("RunTime", sSchedulerTime);
                        rk_ts.Close();
                    }

                    if (!String.IsNullOrEmpty(sSchedulerFrequency))
                    {
                        RegistryKey rk_ts = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC", true);
                        rk_ts.SetValue("Frequency", sSchedulerFrequency);
                        rk_ts.Close();
                    }

                    if (!String.IsNullOrEmpty(installSetting))
                    {
                        RegistryKey rk_ts = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC", true);
                        rk_ts.SetValue("Install", installSetting);
                        rk_ts.Close();
                    }

                    if (!String.IsNullOrEmpty(tuneUpRunDay))
                    {
                        RegistryKey rk_tu = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up", true);
                        rk_tu.SetValue("RunDay", tuneUpRunDay);
                        rk_tu.Close();
                    }

                    if (!String.IsNullOrEmpty(tuneUpFrequencey))
                    {
                        RegistryKey rk_tu = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up", true);
                        rk_tu.SetValue("Frequency", tuneUpFrequencey);
                        rk_tu.Close();
                    }

                    if (!String.IsNullOrEmpty(tuenUpRunTime))
                    {
                        RegistryKey rk_tu = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up", true);
                        rk_tu.SetValue("RunTime", tuenUpRunTime);
                        rk_tu.Close();
                    }
                }
            }
            catch { }
        }
        /// <summary>
        /// Overwrites the helper executables in the tools folder with the copies shipped next to
        /// this installer. Both copies share one try, so if the first fails the second is skipped
        /// and nothing is logged.
        /// </summary>
        private static void updateUnistallFiles()
        {
            //replace your files in the hptca folder
            try
            {
                //replace HPHASUtil.exe
                string strFile = getAppPath() + "tools\\HPHASUtil.exe";
                removeFile(strFile);
                File.Copy(Application.StartupPath + "\\HPHASUtil.exe", strFile, true);

                //replace UninstallHPSA.exe
                strFile = getAppPath() + "tools\\UninstallHPSA.exe";
                removeFile(strFile);
                File.Copy(Application.StartupPath + "\\UninstallHPSA.exe", strFile, true);

                sbInstall.AppendLine("Copying Uninstaller: " + Application.StartupPath + "\\UninstallHPSA.exe --> " + strFile);
                sbInstall.AppendLine("");
            }
            catch { }
        }
        /// <summary>
        /// Adds a drive context-menu command. regedit imports the .reg file silently. Then the
        /// command key's default value is set to the program path.
        /// </summary>
        private static void addMenuforHardDriveCheck()
        {
            try
            {//IXVEVO Hard Drive Check - version 2.5 - search for hard coded paths            
                Process.Start("Regedit.exe", "/S \"" + Application.StartupPath + "\\HDDDriveOption.reg\"");
                string hp = Environment.GetEnvironmentVariable("programfiles");
                RegistryKey commandKey = Registry.LocalMachine.OpenSubKey("Software\\Classes\\Drive\\Shell\\IXVEVO Hard Drive Check\\command", true);
                commandKey.SetValue("", hp + "\\mellador\\hp hard drive check\\hphdc.exe");

                //load the 64bit enry for 64 bit platforms
                if (is64BitSystem())
                {
                    hp = Environment.GetEnvironmentVariable("ProgramFiles(x86)");
                    commandKey.SetValue("", hp + "\\mellador\\hp hard drive check\\hphdc.exe");
                }
            }
            catch { }
        }
        private static void addHASRegKeys()
        {
        }
        /// <summary>
        /// Writes a new GUID to tools\asl.txt only if the file does not already exist. That keeps
        /// the same ID across upgrades and reinstalls.
        /// </summary>
        private static void SetAslID()
        {
            try
            {
                string resultFile = getAppPath() + "tools\\asl.txt";
                if (!File.Exists(resultFile))
                {
                    Guid result = Guid.NewGuid();
                    File.WriteAllText(resultFile, result.ToString());
                }
            }
            catch { }
        }
        /// <summary>
        /// Removes the cached MSI of the previous install. The location is joined to the file name
        /// without a separator, so GetMSIInstallLocation must return it with a trailing one.
        /// </summary>
        private static void deleteMSI()
        {
            try
            {
                csSettings cLib = new csSettings();
                string strMSILoc = cLib.GetMSIInstallLocation();
                if (File.Exists(strMSILoc + "IXVEVO Support Assistant.msi"))
                {
                    File.Delete(strMSILoc + "IXVEVO Support Assistant.msi");
                    sbInstall.AppendLine("Previous MSI Deleted: " + strMSILoc + "IXVEVO Support Assistant.msi");
                }
                else
                {
                    sbInstall.AppendLine("Previous MSI Not Found: " + strMSILoc + "IXVEVO Support Assistant.msi");
                }
            }
            catch { }
        }
        private static bool isNewer()
        {  //compares the version.txt with the installation to determine if the program is installing a higher version
            //if exceptions are thrown they are ignored.
            try
            {
                //Uninstall Key _this key will be registered by all apps everyone who uses version and path
                Version verInstalled = new Version(getAppVersion());

                //get installing version number 
                Version verFileVer = new Version(FileVersionInfo.GetVersionInfo(Application.ExecutablePath).FileVersion);

                if (verInstalled != null)
                {
                    if (verInstalled == verFileVer)
                    {
                        isMaintenanceOn3 = true;
                    }
                }
                if (verInstalled > verFileVer)
                {
                    //installed version is > we are installing -=> error version installed is newer
                    return true;
                }
                return false;
            }
            catch
            {
                return false;
            }
        }
        private static string getAslPath()
        {
            // OpenSubKey returns null when the key is absent, and this method has no handling for
            // that.
            RegistryKey myKey = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport");
            object aslPath = myKey.GetValue("Path");
            return (string)aslPath;
        }
        private static bool is64BitSystem()
        {
            // 64-bit is detected by the presence of a SysWOW64 file at a fixed C: path.
            if (File.Exists("c:\\windows\\syswow64\\notepad.exe"))
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        private static string getAppVersion()
        {
            try
            {
                RegistryKey myKey = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport");
                object appVersion = myKey.GetValue("Version", "0.0.0.0");
                myKey.Close();
                return (string)appVersion;
            }
            catch
            {
                return "0.0.0.0";
            }
        }
        private static string getAppPath()
        {
            // This reads Path from the HPHC subkey, whereas getHPTCAPath reads Path from the
            // parent key.
            RegistryKey myKey = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC");
            object appPath = myKey.GetValue("Path");
            myKey.Close();
            return (string)appPath;
        }
        /// <summary>
        /// On 64-bit systems, " (x86)" is appended to the Program Files path, e.g. "C:\Program
        /// Files" becomes "C:\Program Files (x86)\MellaDor\IXVEVO Support Framework\".
        /// </summary>
        private static string getMainAppPath()
        {
            // This decides 64-bit from the file check in is64BitSystem, not from the registry
            // prefix used elsewhere.
            string location = Environment.GetEnvironmentVariable("programfiles");
            if (is64BitSystem())
            {
                location += " (x86)";
            }
            return location + "\\MellaDor\\IXVEVO Support Framework\\";
        }
        private static string getHPTCAPath()
        {
            RegistryKey myKey = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport");
            object appPath = myKey.GetValue("Path");
            myKey.Close();
            return (string)appPath;
        }
        /// <summary>
        /// Returns the registry prefix that every path in this class inserts after "Software\\". It
        /// is "Wow6432Node\\" only when that key exists and has a Version value, and "" otherwise
        /// or on error. For example, it yields "Software\\Wow6432Node\\MellaDor\\HPActiveSupport"
        /// on a machine where the product was registered through the 32-bit view.
        /// </summary>
        private static string set64BitPath()
        {
            string strPath = "";
            try
            {
                //for 32bit OS
                strPath = "";

                //for 64bit OS
                RegistryKey wow = Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport");
                if (wow != null)
                {
                    if (wow.GetValue("Version") != null)
                    {
                        strPath = "Wow6432Node\\";
                    }
                    wow.Close();
                }

                return strPath;
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Marks the machine as "Desktop" in the registry when WMI reports one of the listed
        /// chassis types. Other types leave ProductType untouched. Errors are swallowed.
        /// </summary>
        private static void setProductType()
        {
            try
            {
                Int16 chassistype = 0;
                System.Management.ObjectQuery oQuery = new System.Management.ObjectQuery("Select ChassisTypes from Win32_SystemEnclosure");
                System.Management.ManagementObjectSearcher mSearcher = new System.Management.ManagementObjectSearcher(oQuery);
                System.Management.ManagementObjectCollection moc = mSearcher.Get();
                RegistryKey reg = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport", true);

                // The loop keeps the first chassis type of the last enclosure returned. With no
                // enclosures, chassistype stays 0, which the switch treats as Desktop.
                foreach (System.Management.ManagementObject mob in moc)
                {
                    Int16[] arrChassisTypes = mob["ChassisTypes"] as Int16[];
                    chassistype = arrChassisTypes[0];
                }
                mSearcher.Dispose();
                moc.Dispose();

                // Only the listed values write a value, and there is no default branch. For
                // example, a type not in the list leaves the registry unchanged.
                switch (chassistype)
                {
                    case 0:                    //0: Not Defined (same as Unknown)
                    case 3:                    //3: Desktop
                    case 4:                    //4: Vertital expansion (low profile desktop)
                    case 6:                    //6: Mini tower
                    case 7:                    //7: Tower
                        reg.SetValue("ProductType", "Desktop");
                        break;
                }
            }
            catch (Exception)
            { }
        }
    }
}
