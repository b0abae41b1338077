/*
 * Registers and removes a Control Panel entry, a startup-folder shortcut and a flag file for a
 * tool whose executable and XML task files sit under the application's Resources folder. The
 * static path fields are built once through the shared CommonFunctions helper (cf), so every
 * install and uninstall step agrees on the same locations. Each step takes the caller's debug log
 * and appends progress lines to it. Each returns a two-slot array: slot 0 holds 0 when the try
 * block finishes and 1 when an exception escapes, and slot 1 holds the log. Install methods write
 * registry keys or files, and the matching uninstall methods delete the same targets, carrying on
 * when a target is already gone.
 */
using System;
using System.Collections.Generic;
using System.ServiceProcess;
using System.Management;
using System.IO;
using IWshRuntimeLibrary;
using System.Security.AccessControl;

using Microsoft.Win32;

namespace Resource
{
    /// <summary>
    /// Has no instance fields: every method works from the static fields below, so separate
    /// instances share the same paths, helper and debug flag.
    /// </summary>
    class HPThermalAssistant
    {
        /// <summary>
        /// Must stay declared first because static field initializers run in textual order, and the
        /// path fields below call cf while the class initializes. If they ran before this line they
        /// would call methods on null.
        /// </summary>
        private static CommonFunctions cf = new CommonFunctions();

        /// <summary>
        /// Folder under the startup path that receives the shortcut. The trailing backslash lets a
        /// file name be appended directly, as in strLinkPath + the .lnk name.
        /// </summary>
        private static String strLinkPath = cf.getStartUpPath() + "\\HP\\";
        /// <summary>
        /// Every Resources path below is appended straight onto this value, so those concatenations
        /// only form valid paths if it ends with a backslash.
        /// </summary>
        private static String strAppPath = cf.getHPSAPath();
        /// <summary>
        /// Full executable path, used as the shortcut target, the Control Panel icon source and the
        /// open command. It is built from strAppPath, so it must stay below that field.
        /// </summary>
        private static String strExe = strAppPath + "Resources\\HPThermalAssistant\\HPThermalAssistant.exe";

        /// <summary>
        /// installControlPanel requires both the 32-bit and the 64-bit task files to exist, but it
        /// registers only the one that matches the system bitness.
        /// </summary>
        private static String strControlPanelXML = strAppPath + "Resources\\HPThermalAssistant\\ThermalPanel32.xml";
        private static String strControlPanelXML64 = strAppPath + "Resources\\HPThermalAssistant\\ThermalPanel64.xml";

        /// <summary>
        /// Set to true by uninstallControlPanel when the debug check reports "true", and never
        /// reset. Because it is static, the value lasts for the rest of the process.
        /// </summary>
        private static bool boolDebug = false;

        #region HP Thermal Assistant
        /// <summary>
        /// Registers the Control Panel item. A namespace key under HKLM lists it, and CLSID keys
        /// under HKCR supply its name, tip, category, task file, icon and launch command. If either
        /// XML file is missing, nothing is written, yet the method still logs creation and returns
        /// 0. Only an exception, for example from lacking write access to HKLM, yields 1.
        /// </summary>
        internal object[] installControlPanel(List<String> DebugLog)
        {
            object[] returnValue = new object[2];
            try
            {
                DebugLog.Add("HPThermalAssistant.installControlPanel(): Entering method.");

                if ((File.Exists(strControlPanelXML)) && (File.Exists(strControlPanelXML64)))
                {
                    DebugLog.Add("HPThermalAssistant.installControlPanel(): Control Panel files check pass.");

                    // The namespace key and every CLSID key below use the same GUID. These strings
                    // must stay identical to the ones in uninstallControlPanel, or the uninstall
                    // will miss the keys.
                    String strKey32 = "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Explorer\\ControlPanel\\NameSpace\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}";
                    String strValue32 = "";
                    object strDisplayName32 = "HP CoolSense";

                    // On a 64-bit system the key moves to the ControlPanelWOW64 namespace;
                    // otherwise the ControlPanel path above is kept.
                    if (cf.is64BitSystem())
                    {
                        strKey32 = "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Explorer\\ControlPanelWOW64\\NameSpace\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}";
                    }

                    // CreateSubKey opens the key if it exists or creates it along with any missing
                    // parents, so rerunning the install overwrites the value instead of failing.
                    // The handle is closed before the HKCR writes begin.
                    RegistryKey key = Registry.LocalMachine.CreateSubKey(strKey32);
                    key.SetValue(strValue32, strDisplayName32);
                    key.Close();

                    // Each RegistryWriter call takes a full key path and a value and returns a log
                    // list. That list replaces DebugLog, so later entries and the returned array
                    // go into whatever list the helper hands back.
                    DebugLog = cf.RegistryWriter("HKEY_CLASSES_ROOT\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}\\", "HP CoolSense", DebugLog);
                    DebugLog = cf.RegistryWriter("HKEY_CLASSES_ROOT\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}\\InfoTip", "HP CoolSense", DebugLog);
                    DebugLog = cf.RegistryWriter("HKEY_CLASSES_ROOT\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}\\System.ApplicationName", "HP CoolSense", DebugLog);
                    DebugLog = cf.RegistryWriter("HKEY_CLASSES_ROOT\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}\\System.ControlPanel.Category", "5,11", DebugLog);

                    // Checks bitness again so the task file matches the namespace chosen above:
                    // 64-bit systems get strControlPanelXML64 and the rest get strControlPanelXML.
                    if (cf.is64BitSystem())
                    {
                        DebugLog = cf.RegistryWriter("HKEY_CLASSES_ROOT\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}\\System.Software.TasksFileUrl", strControlPanelXML64, DebugLog);
                    }
                    else
                    {
                        DebugLog = cf.RegistryWriter("HKEY_CLASSES_ROOT\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}\\System.Software.TasksFileUrl", strControlPanelXML, DebugLog);
                    }

                    // The icon entry is the executable path plus ", -2". The open command is the
                    // bare executable path with no arguments, unlike the shortcut, which passes
                    // "/p 1".
                    DebugLog = cf.RegistryWriter("HKEY_CLASSES_ROOT\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}\\DefaultIcon\\", strExe + ", -2", DebugLog);
                    DebugLog = cf.RegistryWriter("HKEY_CLASSES_ROOT\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}\\Shell\\Open\\Command\\", strExe, DebugLog);

                    DebugLog.Add("HPThermalAssistant.installControlPanel(): Control Panel created");
                }

                // Reached whether or not the XML check passed, so this line and the 0 result do
                // not by themselves show that any key was written; only the earlier "check pass"
                // line does.
                DebugLog.Add("HPThermalAssistant.installControlPanel(): Control Panel created. Exiting method. Result = 0");
                returnValue[0] = 0;
                returnValue[1] = DebugLog;
                return returnValue;
            }
            catch (Exception caughtException)
            {
                // Keys written before the failure stay in place, so a result of 1 can leave a
                // partly registered entry behind.
                DebugLog.Add("HPThermalAssistant.installControlPanel(): Catch statement. Error = " + caughtException.Message);
                returnValue[0] = 1;
                returnValue[1] = DebugLog;
                return returnValue;
            }
        }// end installControlPanel

        /// <summary>
        /// Removes every registry location the entry might occupy, native and Wow6432Node, under
        /// both HKCR and HKLM. Each of the nine deletions has its own try/catch, so a missing or
        /// locked key is logged with its message and the next deletion still runs. The method
        /// returns 0 even if all nine fail. Only an exception outside those blocks, such as one
        /// from the debug check, returns 1.
        /// </summary>
        internal object[] uninstallControlPanel(List<String> DebugLog)
        {
            object[] returnValue = new object[2];
            try
            {
                // If DetectDebug returns null, ToLower throws, and the outer catch returns 1
                // before any key is touched.
                if (cf.DetectDebug().ToLower().Equals("true"))
                {
                    boolDebug = true;
                }

                DebugLog.Add("HPThermalAssistant.uninstallControlPanel(): Entering");

                try
                {
                    // The single-argument DeleteSubKeyTree throws when the key is absent. On a
                    // system where the entry was never installed, each block therefore logs an
                    // error message instead of a success line.
                    Registry.ClassesRoot.DeleteSubKeyTree("CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: ClassesRoot.DeleteSubKeyTree(HKCR\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) DELETED SUCCESFULLY");
                }
                catch (Exception caughtException)
                {
                    DebugLog.Add("**************************************************************************************************************");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: ClassesRoot.DeleteSubKeyTree(HKCR\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) CATCH STATEMENT");
                    DebugLog.Add("Error Message = " + caughtException.Message);
                    DebugLog.Add("Error InnerException = " + (caughtException.InnerException != null ? caughtException.InnerException.Message : ""));
                    DebugLog.Add("**************************************************************************************************************");
                }// end try{}catch(){}

                try
                {
                    // Attempted independently of the key above; a failure here does not stop the
                    // remaining deletions.
                    Registry.ClassesRoot.DeleteSubKeyTree("CLSID\\Wow6432Node\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: ClassesRoot.DeleteSubKeyTree(HKCR\\CLSID\\Wow6432Node\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) DELETED SUCCESFULLY");
                }
                catch (Exception caughtException)
                {
                    DebugLog.Add("**************************************************************************************************************");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: ClassesRoot.DeleteSubKeyTree(HKCR\\CLSID\\Wow6432Node\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) CATCH STATEMENT");
                    DebugLog.Add("Error Message = " + caughtException.Message);
                    DebugLog.Add("Error InnerException = " + (caughtException.InnerException != null ? caughtException.InnerException.Message : ""));
                    DebugLog.Add("**************************************************************************************************************");

                }// end try{}catch(){}

                try
                {
                    Registry.ClassesRoot.DeleteSubKeyTree("Wow6432Node\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: ClassesRoot.DeleteSubKeyTree(HKCR\\Wow6432Node\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) DELETED SUCCESFULLY");
                }
                catch (Exception caughtException)
                {
                    DebugLog.Add("**************************************************************************************************************");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: ClassesRoot.DeleteSubKeyTree(HKCR\\Wow6432Node\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) CATCH STATEMENT");
                    DebugLog.Add("Error Message = " + caughtException.Message);
                    DebugLog.Add("Error InnerException = " + (caughtException.InnerException != null ? caughtException.InnerException.Message : ""));
                    DebugLog.Add("**************************************************************************************************************");
                }// end try{}catch(){}

                try
                {
                    // The install writes only one of the next two namespace paths, chosen by
                    // bitness, while this method tries both without checking bitness. The
                    // lower-case "explorer" still matches the key the install created because
                    // registry key names are case-insensitive.
                    Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\explorer\\ControlPanel\\NameSpace\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: LocalMachine.DeleteSubKeyTree(HKLM\\SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\explorer\\ControlPanel\\NameSpace\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) DELETED SUCCESFULLY");
                }
                catch (Exception caughtException)
                {
                    DebugLog.Add("**************************************************************************************************************");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: LocalMachine.DeleteSubKeyTree(HKLM\\SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\explorer\\ControlPanel\\NameSpace\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}} CATCH STATEMENT");
                    DebugLog.Add("Error Message = " + caughtException.Message);
                    DebugLog.Add("Error InnerException = " + (caughtException.InnerException != null ? caughtException.InnerException.Message : ""));
                    DebugLog.Add("**************************************************************************************************************");
                }// end try{}catch(){}

                try
                {
                    Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\explorer\\ControlPanelWOW64\\NameSpace\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: LocalMachine.DeleteSubKeyTree(HKLM\\SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\explorer\\ControlPanel\\NameSpace\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) DELETED SUCCESFULLY");
                }
                catch (Exception caughtException)
                {
                    DebugLog.Add("**************************************************************************************************************");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: LocalMachine.DeleteSubKeyTree(HKLM\\SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\explorer\\ControlPanel\\NameSpace\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) CATCH STATEMENT");
                    DebugLog.Add("Error Message = " + caughtException.Message);
                    DebugLog.Add("Error InnerException = " + (caughtException.InnerException != null ? caughtException.InnerException.Message : ""));
                    DebugLog.Add("**************************************************************************************************************");
                }// end try{}catch(){}

                try
                {
                    // A third namespace location under SOFTWARE\Wow6432Node; like the others, it
                    // is simply logged as an error when absent.
                    Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\\Wow6432Node\\Microsoft\\Windows\\CurrentVersion\\explorer\\ControlPanelWOW64\\NameSpace\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: LocalMachine.DeleteSubKeyTree(HKLM\\SOFTWARE\\Wow6432Node\\Microsoft\\Windows\\CurrentVersion\\explorer\\ControlPanelWOW64\\NameSpace\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) DELETED SUCCESFULLY");
                }
                catch (Exception caughtException)
                {
                    DebugLog.Add("**************************************************************************************************************");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: LocalMachine.DeleteSubKeyTree(HKLM\\SOFTWARE\\Wow6432Node\\Microsoft\\Windows\\CurrentVersion\\explorer\\ControlPanelWOW64\\NameSpace\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) CATCH STATEMENT");
                    DebugLog.Add("Error Message = " + caughtException.Message);
                    DebugLog.Add("Error InnerException = " + (caughtException.InnerException != null ? caughtException.InnerException.Message : ""));
                    DebugLog.Add("**************************************************************************************************************");
                }// end try{}catch(){}

                try
                {
                    // HKCR is a merged view that includes HKLM\SOFTWARE\Classes, so these three
                    // deletions reach the CLSID data from the machine side. If the HKCR deletions
                    // above already removed it, these may log errors instead.
                    Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\\Classes\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: LocalMachine.DeleteSubKeyTree(HKLM\\SOFTWARE\\Classes\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) DELETED SUCCESFULLY");
                }
                catch (Exception caughtException)
                {
                    DebugLog.Add("**************************************************************************************************************");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: LocalMachine.DeleteSubKeyTree(HKLM\\SOFTWARE\\Classes\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) CATCH STATEMENT");
                    DebugLog.Add("Error Message = " + caughtException.Message);
                    DebugLog.Add("Error InnerException = " + (caughtException.InnerException != null ? caughtException.InnerException.Message : ""));
                    DebugLog.Add("**************************************************************************************************************");
                }// end try{}catch(){}

                try
                {
                    Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\\Classes\\Wow6432Node\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: LocalMachine.DeleteSubKeyTree(HKLM\\SOFTWARE\\Classes\\Wow6432Node\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) DELETED SUCCESFULLY");
                }
                catch (Exception caughtException)
                {
                    DebugLog.Add("**************************************************************************************************************");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: LocalMachine.DeleteSubKeyTree(HKLM\\SOFTWARE\\Classes\\Wow6432Node\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) CATCH STATEMENT");
                    DebugLog.Add("Error Message = " + caughtException.Message);
                    DebugLog.Add("Error InnerException = " + (caughtException.InnerException != null ? caughtException.InnerException.Message : ""));
                    DebugLog.Add("**************************************************************************************************************");
                }// end try{}catch(){}

                try
                {
                    Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\\Wow6432Node\\Classes\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: LocalMachine.DeleteSubKeyTree(HKLM\\SOFTWARE\\Wow6432Node\\Classes\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) DELETED SUCCESFULLY");
                }
                catch (Exception caughtException)
                {
                    DebugLog.Add("**************************************************************************************************************");
                    DebugLog.Add("HPThermalAssistant.uninstallControlPanel().DeleteSubKeyTree: LocalMachine.DeleteSubKeyTree(HKLM\\SOFTWARE\\Wow6432Node\\Classes\\CLSID\\{0052D9FC-6764-4D29-A66F-2F3BD9E2BB40}) CATCH STATEMENT");
                    DebugLog.Add("Error Message = " + caughtException.Message);
                    DebugLog.Add("Error InnerException = " + (caughtException.InnerException != null ? caughtException.InnerException.Message : ""));
                    DebugLog.Add("**************************************************************************************************************");
                }// end try{}catch(){}

                // Logged and followed by 0 no matter how many deletions succeeded; the per-key
                // lines above are the only record of which ones did.
                DebugLog.Add("HPThermalAssistant.uninstallControlPanel(): Registry keys deleted.");
                returnValue[0] = 0;
                returnValue[1] = DebugLog;
                return returnValue;

            }
            catch (Exception caughtException)
            {
                // Only errors raised outside the nine per-key blocks reach this handler.
                DebugLog.Add("**************************************************************************************************************");
                DebugLog.Add("HPThermalAssistant.uninstallControlPanel(): Catch statement. Error = " + caughtException.Message);
                DebugLog.Add("HPThermalAssistant.uninstallControlPanel(): Catch statement. Error InnerException = " + (caughtException.InnerException != null ? caughtException.InnerException.Message : ""));
                DebugLog.Add("**************************************************************************************************************");

                returnValue[0] = 1;
                returnValue[1] = DebugLog;
                return returnValue;
            }
        }// end uninstallControlPanel

        /// <summary>
        /// Creates a shortcut to the executable in strLinkPath and copies the flag file into the
        /// Resources folder. The two steps are guarded separately: a missing executable skips only
        /// the shortcut, and a missing Resources folder skips only the copy. Either way the result
        /// is 0 unless an exception is thrown.
        /// </summary>
        internal object[] installThermalFlag(List<string> DebugLog)
        {
            object[] returnValue = new object[2];
            try
            {
                DebugLog.Add("HPThermalAssistant.installThermalFlag(): Entering");

                if (File.Exists(strExe))
                {
                    DebugLog.Add("HPThermalAssistant.installThermalFlag(): HPThermalAssistant.exe check pass.");

                    // A new COM shell object is created on each call and passed to the helper that
                    // builds the .lnk file.
                    WshShellClass wshShell = new WshShellClass();
                    // ",0" selects the first icon in the executable, whereas the Control Panel
                    // entry uses ", -2".
                    String strIconPath = strExe + ",0";

                    // The folder must exist before the shortcut is saved into it;
                    // uninstallThermalFlag removes it again once it holds no files.
                    if (!Directory.Exists(strLinkPath))//create shortcut folder if is not exists
                    {
                        Directory.CreateDirectory(strLinkPath);
                    }

                    string strShortcutPath = strLinkPath + "HP CoolSense.lnk";

                    string strStartIn = strAppPath;
                    String strShortcutName = "HP CoolSense";

                    // Passes the shell object, .lnk path, display name, target executable, working
                    // folder strAppPath, an empty string, the icon location and the launch
                    // argument "/p 1".
                    cf.createShortCutFile(wshShell, strShortcutPath, strShortcutName, strExe, strStartIn, "", strIconPath, "/p 1");

                    DebugLog.Add("HPThermalAssistant.installThermalFlag(): Shortcut file created");
                }

                // Runs even when the executable check above failed and no shortcut was made.
                if (Directory.Exists(strAppPath + "Resources\\HPThermalAssistant"))
                {
                    DebugLog.Add("HPThermalAssistant.installThermalFlag(): Preparing to copy flag file.");
                    // The helper receives the folder and the file name separately. Both uninstall
                    // methods delete the file found at that folder plus that name.
                    cf.copyFileToResourceDir(strAppPath + "Resources\\HPThermalAssistant", "HPThermalAssistant.dll");
                    DebugLog.Add("HPThermalAssistant.installThermalFlag(): Flag file copied.");
                }

                // Reached on every path without an exception, including when both steps were
                // skipped.
                DebugLog.Add("HPThermalAssistant.installThermalFlag(): Exiting method. Result = 0");
                returnValue[0] = 0;
                returnValue[1] = DebugLog;
                return returnValue;
            }
            catch (Exception caughtException)
            {
                DebugLog.Add("HPThermalAssistant.installThermalFlag(): Catch statement. Error = " + caughtException.Message);
                returnValue[0] = 1;
                returnValue[1] = DebugLog;
                return returnValue;
            }
        }// end installThermalFlag

        /// <summary>
        /// Deletes the flag file, then the shortcut, then the shortcut folder if it has no files
        /// left. Exists checks skip anything already gone, and the "deleted" log lines are written
        /// either way.
        /// </summary>
        internal object[] uninstallThermalFlag(List<string> DebugLog)
        {
            object[] returnValue = new object[2];
            try
            {
                DebugLog.Add("HPThermalAssistant.uninstallThermalFlag(): Entering");

                if (File.Exists(strAppPath + "Resources\\HPThermalAssistant\\HPThermalAssistant.dll"))
                {
                    File.Delete(strAppPath + "Resources\\HPThermalAssistant\\HPThermalAssistant.dll");
                }

                // Logged even when no flag file existed.
                DebugLog.Add("HPThermalAssistant.uninstallThermalFlag(): Flag file deleted.");

                // The shortcut must be deleted before the emptiness check below; otherwise the
                // folder would always contain it and would never be removed.
                if (File.Exists(strLinkPath + "HP CoolSense.lnk"))
                {
                    File.Delete(strLinkPath + "HP CoolSense.lnk");
                }

                DebugLog.Add("HPThermalAssistant.uninstallThermalFlag(): Shortcut deleted");

                if (Directory.Exists(strLinkPath))
                {
                    // Counts only files. A folder that holds another .lnk is kept. A folder with
                    // zero files but one subdirectory passes this check, and the Delete below then
                    // throws because the folder is not empty, which sends the method to its catch
                    // with result 1.
                    if (!(Directory.GetFiles(strLinkPath).Length >= 1))//no extra links avaliable==>remove shortcut folder
                    {
                        // The single-argument Directory.Delete removes only an empty directory and
                        // does not recurse.
                        Directory.Delete(strLinkPath);
                        DebugLog.Add("HPThermalAssistant.uninstallThermalFlag(): Shortcut folder HP deleted.");
                    }
                }//endif

                DebugLog.Add("HPThermalAssistant.uninstallThermalFlag(): Exiting method. Result = 0");
                returnValue[0] = 0;
                returnValue[1] = DebugLog;
                return returnValue;
            }
            catch (Exception caughtException)
            {
                DebugLog.Add("HPThermalAssistant.uninstallThermalFlag(): Catch statemet. Error = " + caughtException.Message);
                returnValue[0] = 1;
                returnValue[1] = DebugLog;
                return returnValue;
            }
        }// end uninstallThermalFlag
        #endregion

        #region HP CoolSense 2.0
        /// <summary>
        /// Copies the same flag file as installThermalFlag but creates no shortcut and writes no
        /// registry keys. It returns 0 even when the Resources folder is missing and nothing is
        /// copied.
        /// </summary>
        internal object[] InstallCoolSense2Flag(List<string> DebugLog)
        {
            object[] returnValue = new object[2];
            try
            {
                DebugLog.Add("HPThermalAssistant.InstallCoolSense2Flag(): Entering");

                // Same folder check and copy as in installThermalFlag, so either install method
                // leaves an identical flag file.
                if (Directory.Exists(strAppPath + "Resources\\HPThermalAssistant"))
                {
                    DebugLog.Add("HPThermalAssistant.InstallCoolSense2Flag(): Preparing to copy flag file.");
                    cf.copyFileToResourceDir(strAppPath + "Resources\\HPThermalAssistant", "HPThermalAssistant.dll");
                    DebugLog.Add("HPThermalAssistant.InstallCoolSense2Flag(): Flag file copied.");
                }

                DebugLog.Add("HPThermalAssistant.InstallCoolSense2Flag(): Exiting method. Result = 0");
                returnValue[0] = 0;
                returnValue[1] = DebugLog;
                return returnValue;
            }
            catch (Exception caughtException)
            {
                DebugLog.Add("HPThermalAssistant.InstallCoolSense2Flag(): Catch statement. Error = " + caughtException.Message);
                returnValue[0] = 1;
                returnValue[1] = DebugLog;
                return returnValue;
            }
        }// end InstallCoolSense2Flag

        /// <summary>
        /// Deletes the same flag file path as uninstallThermalFlag, so either uninstall removes the
        /// flag that either install placed. The shortcut and its folder are left alone.
        /// </summary>
        internal object[] unInstallCoolSense2Flag(List<string> DebugLog)
        {
            object[] returnValue = new object[2];
            try
            {
                DebugLog.Add("HPThermalAssistant.unInstallCoolSense2Flag(): Entering");

                // The Exists check keeps a missing flag file from reaching the catch; absent files
                // still produce the "deleted" log line and a 0 result.
                if (File.Exists(strAppPath + "Resources\\HPThermalAssistant\\HPThermalAssistant.dll"))
                {
                    File.Delete(strAppPath + "Resources\\HPThermalAssistant\\HPThermalAssistant.dll");
                }

                DebugLog.Add("HPThermalAssistant.unInstallCoolSense2Flag(): Flag file deleted.");

                DebugLog.Add("HPThermalAssistant.unInstallCoolSense2Flag(): Exiting method. Result = 0");
                returnValue[0] = 0;
                returnValue[1] = DebugLog;
                return returnValue;
            }
            catch (Exception caughtException)
            {
                DebugLog.Add("HPThermalAssistant.unInstallCoolSense2Flag(): Catch statemet. Error = " + caughtException.Message);
                returnValue[0] = 1;
                returnValue[1] = DebugLog;
                return returnValue;
            }
        }// end unInstallCoolSense2Flag
        #endregion
    }//end class
}//end namespace
