/*
 * Supports a setup program by reading keyed values from a text properties file and by running
 * install and uninstall steps on the local machine. The task class builds per-language start-menu
 * shortcuts from an embedded XML resource. It maps the UI culture to a fixed locale code and reads
 * install paths from the registry, under a 32-bit or 64-bit branch chosen by a file check. Other
 * steps edit or delete registry keys and folders, register a DLL, launch helper executables, copy
 * updater files when they are newer, and store the machine UUID from WMI. Most steps catch their
 * own exceptions, and many append their outcome to the shared Program.sbInstall log, so most
 * failures are only logged or ignored.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Resources;
using System.Threading;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;
using Microsoft.Win32;

namespace InstallHPSA
{
    //Class reads values from a properties file.
    //Each line that starts with the requested key yields the rest of the line as its value.
    public class iniReader
    {


        #region Declarations

        private const int MAX_ENTRY = 32768;   // Max. entry size

        private string m_Filename;             // Filename

        #endregion


        #region Constructor

        /// <summary>
        ///  Constructor       
        /// </summary>
        /// <param name="file">contains the setup properties</param>
        public iniReader(string file)
        {
            this.Filename = file;
        }

        #endregion


        #region Properties

        /// <summary>
        ///  Filename property
        /// </summary>
        /// <returns>Filename (Fully qualified)</returns>
        public string Filename
        {
            get { return m_Filename; }
            set { m_Filename = value; }
        }
        #endregion

        /// <summary>
        /// Scans the whole file line by line and returns the text of the last line that begins with
        /// the given key, with the key text removed. For example, with key "Result=" and a line
        /// "Result=0", the result is "0".
        /// </summary>
        internal string getResult(string section)
        {
            // This default is what callers get when the file is missing, cannot be read, or has no
            // matching line.
            string retval = "259";

            try
            {
                // A missing file is not an error here; it simply leaves the default in place.
                if (File.Exists(Filename))//ini file exists
                {
                    using (StreamReader reader = new StreamReader(Filename))
                    {
                        string line;

                        // Go until last line
                        while ((line = reader.ReadLine()) != null)
                        {
                            // Take the value of lines which begin with the requested key
                            if (line.StartsWith(section))
                            {
                                // Each later match overwrites this value, so when several lines
                                // share the key, the last one in the file wins. Replace strips
                                // every occurrence of the key text, not only the leading one.
                                retval = line.Replace(section, ""); ;
                            }
                        }
                    }
                }
            }
            catch
            {
                //move on 
            }

            // Any read exception is swallowed above, so this always returns either the default or
            // the text of a matched line.
            return retval;
        }

    }

    /// <summary>
    /// Groups the install and uninstall steps. Its one settings instance supplies the product line,
    /// the product GUID and the main application path.
    /// </summary>
    internal class installTasks
    {
        /// <summary>
        /// Shared by the shortcut, uninstall-cleanup and updater-copy steps.
        /// </summary>
        private csSettings ISettings = new csSettings();

        internal void createShortCuts()
        {
            try
            {
                // The locale code becomes the child element name looked up under each application
                // node of the XML resource, so it must match the element names there exactly, such
                // as "en-US".
                string lang_code = getAslLanguage();
                
                // An empty result from getStartUpPath turns this into "\IXVEVO\", which resolves
                // against the current drive root.
                string startUpFolder = getStartUpPath() + "\\IXVEVO\\";
                if (!Directory.Exists(startUpFolder))
                {
                    Directory.CreateDirectory(startUpFolder);
                }

                // One shell COM object is reused for every shortcut created below.
                IWshRuntimeLibrary.WshShellClass WshShell = new IWshRuntimeLibrary.WshShellClass();

                XmlDocument docASLInstallLoc = new XmlDocument();
                // The resource holds, per application node, one child element per locale code
                // whose text is the localized shortcut name.
                docASLInstallLoc.LoadXml(InstallHPSA.Properties.Resources.ASLInstallLoc.ToString());

                //Create HPBC shortcut
                if (docASLInstallLoc.DocumentElement.SelectSingleNode("HPBC/" + lang_code) != null)
                {
                    // The element text is used both as the .lnk file name and as the shortcut
                    // description.
                    string appName = docASLInstallLoc.DocumentElement.SelectSingleNode("HPBC/" + lang_code).InnerText;
                    string appPath = getAppPath("HPBC");
                    // The registry Path value must end with a separator, because the exe name is
                    // appended directly. If the key is missing, getAppPath returns "" and this
                    // becomes a bare relative file name.
                    string appExe = appPath + "HPBC.exe";
                    if (File.Exists(appExe))
                    {
                        // The ",0" suffix selects the first icon resource inside the executable,
                        // following the standard Windows icon location format.
                        string appIcon = appPath + "HPBC.exe,0";
                        string strLink = startUpFolder + appName + ".lnk";
                        string strDir = appPath;
                        string strDesc = appName;
                        // createShortFile catches its own errors, so a failed save does not stop
                        // the remaining shortcuts. Only errors in this method's own steps skip the
                        // rest.
                        createShortFile(WshShell, strLink, strDesc, appExe, strDir, "", appIcon);
                    }
                }

                //Create HPHC Shortcut
                if (docASLInstallLoc.DocumentElement.SelectSingleNode("HPHC/" + lang_code) != null && ISettings.ProducLineWMI == csSettings.ProductLine.ConsumerNotebook)
                {
                    // This shortcut and the next one are created only when the settings report the
                    // ConsumerNotebook product line.
                    string appName = docASLInstallLoc.DocumentElement.SelectSingleNode("HPHC/" + lang_code).InnerText;
                    string appPath = getAppPath("HPHC");
                    string appExe = appPath + "HPHC.exe";
                    if (File.Exists(appExe))
                    {
                        string appIcon = appPath + "HPHC.exe,0";
                        string strLink = startUpFolder + appName + ".lnk";
                        string strDir = appPath;
                        string strDesc = appName;
                        createShortFile(WshShell, strLink, strDesc, appExe, strDir, "", appIcon);
                    }
                }

                //Create HPSI Shortcut
                if (docASLInstallLoc.DocumentElement.SelectSingleNode("HPSI/" + lang_code) != null && ISettings.ProducLineWMI == csSettings.ProductLine.ConsumerNotebook)
                {
                    string appName = docASLInstallLoc.DocumentElement.SelectSingleNode("HPSI/" + lang_code).InnerText;
                    string appPath = getAppPath("HPSI");
                    string appExe = appPath + "HPSI.exe";
                    if (File.Exists(appExe))
                    {
                        string appIcon = appPath + "HPSI.exe,0";
                        string strLink = startUpFolder + appName + ".lnk";
                        string strDir = appPath;
                        string strDesc = appName;
                        createShortFile(WshShell, strLink, strDesc, appExe, strDir, "", appIcon);
                    }
                }

                //delete the wireless home network setup shortcut for notebooks
                if (ISettings.ProducLineWMI == csSettings.ProductLine.ConsumerNotebook)
                {
                    // On notebooks, the wireless setup shortcut is removed from the same folder
                    // that the new shortcuts were placed in.
                    if (File.Exists(startUpFolder + "Wireless Home Network Setup.lnk"))
                    {
                        File.Delete(startUpFolder + "Wireless Home Network Setup.lnk");
                    }
                }

                // This only drops the local reference and does not release the COM object.
                WshShell = null;

            }
            catch (Exception)
            {
                //error.  move on.               
            }

        }

        /// <summary>
        /// Removes the product's leftover uninstall-information registry key and folder. When no
        /// product code is passed, it falls back to the settings' GUID and does nothing if that is
        /// empty too.
        /// </summary>
        internal void remInstallShieldMess(string strProductCode)
        {
            // delete service entry from uninstall key

            try
            {
                if (string.IsNullOrEmpty(strProductCode))
                {
                    strProductCode = ISettings.ProductGuid;
                }
                if (!string.IsNullOrEmpty(strProductCode))
                {

                    // The key is opened read-only first, only to test that it exists, so the
                    // writable parent is opened only when there is something to delete.
                    RegistryKey probe = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + set64BitPath() + @"Microsoft\Windows\CurrentVersion\Uninstall\InstallShield Uninstall Information\" + strProductCode);
                    if (probe != null)
                    {
                        // The probe handle is closed before the parent is opened for writing.
                        probe.Close();
                        RegistryKey delSubKey;
                        delSubKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + set64BitPath() + @"Microsoft\Windows\CurrentVersion\Uninstall\InstallShield Uninstall Information", true);
                        // DeleteSubKey throws if the product key has subkeys of its own. The catch
                        // below then logs the registry error under the directory-deletion message.
                        delSubKey.DeleteSubKey(strProductCode);
                        delSubKey.Close();
                    }

                    //Delete the directory ..\Installshield Installation Information\<product code>
                    string strInstallshieldPath = Environment.GetEnvironmentVariable("programfiles");
                    // A non-empty registry prefix means a 64-bit system, so the folder is looked
                    // for under the 32-bit Program Files location instead.
                    if (set64BitPath() != "")
                    {
                        strInstallshieldPath = Environment.GetEnvironmentVariable("programfiles(x86)");
                    }
                    // Deletion is recursive and removes everything under the product-code folder.
                    strInstallshieldPath = strInstallshieldPath + @"\Installshield Installation Information\" + strProductCode;
                    if (Directory.Exists(strInstallshieldPath))
                    {
                        Directory.Delete(strInstallshieldPath, true);
                        Program.sbInstall.AppendLine("Deleted directory: " + strInstallshieldPath);
                        Program.sbInstall.AppendLine("");
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure in the registry or folder steps lands here with the same message,
                // and the product code may be the settings fallback.
                Program.sbInstall.AppendLine("Error deleting directory: ..\\Installshield Installation Information\\" + strProductCode + " Error: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }

        }

        /// <summary>
        /// Writes a value into the SharedDLLs key, named by the full path of the uninstaller in the
        /// tools folder.
        /// </summary>
        internal void setSharedUninstall()
        {
            try
            {
                // If the key does not exist, OpenSubKey returns null, and the next line's
                // NullReferenceException is caught and logged.
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + set64BitPath() + @"Microsoft\Windows\CurrentVersion\SharedDLLs", true);
                // An int argument is stored as a DWORD value.
                key.SetValue(getToolsPath() + "UninstallHPSA.exe", 2);
                key.Close();

            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occurred");
                Program.sbInstall.AppendLine(ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        internal void removeSupportFromStartMenu()
        {
            try
            {
                // Edits the semicolon-separated AddRemoveNames list under the file association
                // key; nothing happens if the key or value is absent.
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Explorer\FileAssociation", true);
                if (key != null)
                {
                    string sAddName = (string)key.GetValue("AddRemoveNames", "");
                    if (!string.IsNullOrEmpty(sAddName))
                    {
                        // Every "Support;" entry is removed. For example, "Support;Mail;" becomes
                        // "Mail;", while a trailing "Support" with no semicolon is left as is.
                        key.SetValue("AddRemoveNames", sAddName.Replace("Support;", ""));
                    }
                    key.Close();
                }
            }
            catch
            {
            }

        }

        /// <summary>
        /// Runs the bundled installer from the setup program's own folder with the "/s" argument
        /// and blocks until it exits. A missing file or a start failure is ignored.
        /// </summary>
        internal void installWarrantyExe()
        {
            try
            {
                System.Diagnostics.Process p = new System.Diagnostics.Process();
                p.StartInfo.Arguments = "/s";
                p.StartInfo.FileName = Application.StartupPath + @"\BRIVAZAInstall.exe";
                p.StartInfo.CreateNoWindow = true;
                p.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                p.Start();
                // Waiting keeps the following setup steps from running alongside the child
                // installer.
                p.WaitForExit();
            }
            catch
            {
            }
        }


        //Helpers

        private void createShortFile(IWshRuntimeLibrary.WshShellClass WshShell, string strLink, string strDesc, string strExe, string strDir, string strHotKey, string strIcon)
        {
            try
            {
                // CreateShortcut returns an object describing the link; nothing is written to disk
                // until Save.
                IWshRuntimeLibrary.IWshShortcut shortcut = (IWshRuntimeLibrary.IWshShortcut)WshShell.CreateShortcut(strLink);
                shortcut.TargetPath = strExe;
                shortcut.Description = strDesc;
                shortcut.WorkingDirectory = strDir;
                shortcut.Hotkey = strHotKey;
                shortcut.IconLocation = strIcon;
                // Save overwrites an existing link of the same name.
                shortcut.Save();

            }
            catch
            {
                //shortcut not created.  move on               
            }

        }

        /// <summary>
        /// Deletes only the English-named wireless setup shortcut. deleteShortCuts removes every
        /// localized name instead.
        /// </summary>
        internal void deleteWHNSetupShortcut()
        {
            try
            {
                // Uses the same folder layout as createShortCuts, so both must stay in step.
                string startUpFolder = getStartUpPath() + "\\IXVEVO\\";
                //delete the wireless home network setup shortcut
                string appName = "Wireless Home Network Setup";
                string strLink = startUpFolder + appName + ".lnk";
                if (File.Exists(strLink))
                {
                    File.Delete(strLink);
                }
            }
            catch
            {
                //Ignore errors
            }

        }

        /// <summary>
        /// Removes shortcuts for every locale listed under each of the four application nodes, not
        /// only the current UI language. This also catches links made under an earlier language
        /// setting.
        /// </summary>
        internal void deleteShortCuts()
        {

            try
            {
                XmlDocument docASLInstallLoc = new XmlDocument();
                docASLInstallLoc.LoadXml(InstallHPSA.Properties.Resources.ASLInstallLoc.ToString());

                string lang_code = getAslLanguage();

                string startUpFolder = getStartUpPath() + "\\IXVEVO\\";
                string appName, strLink;

                //Delete HPBC
                foreach (XmlNode n in docASLInstallLoc.DocumentElement.SelectSingleNode("HPBC").ChildNodes)
                {
                    // If any of the four nodes is missing from the resource, SelectSingleNode
                    // returns null, the loop throws, and the deletions for the remaining nodes are
                    // skipped.
                    appName = n.InnerText;
                    strLink = startUpFolder + appName + ".lnk";
                    if (File.Exists(strLink))
                    {
                        File.Delete(strLink);
                    }
                }


                //Delete HPHC
                foreach (XmlNode n in docASLInstallLoc.DocumentElement.SelectSingleNode("HPHC").ChildNodes)
                {
                    appName = n.InnerText;
                    strLink = startUpFolder + appName + ".lnk";
                    if (File.Exists(strLink))
                    {
                        File.Delete(strLink);
                    }
                }

                //Delete HPSI
                foreach (XmlNode n in docASLInstallLoc.DocumentElement.SelectSingleNode("HPSI").ChildNodes)
                {
                    appName = n.InnerText;
                    strLink = startUpFolder + appName + ".lnk";
                    if (File.Exists(strLink))
                    {
                        File.Delete(strLink);
                    }
                }

                //Delete HPHNC (wireless home network setup)
                foreach (XmlNode n in docASLInstallLoc.DocumentElement.SelectSingleNode("HPHNC").ChildNodes)
                {
                    appName = n.InnerText;
                    strLink = startUpFolder + appName + ".lnk";
                    if (File.Exists(strLink))
                    {
                        File.Delete(strLink);
                    }
                }
            }
            catch
            {
                //error.  move on.               
            }

        }

        /// <summary>
        /// Returns the all-users Programs folder. On failure it returns "", which turns the
        /// callers' paths into "\IXVEVO\..." relative to the current drive root.
        /// </summary>
        private string getStartUpPath()
        {
            // A missing key or value makes the cast or the call throw, which leads to the
            // empty-string return below.
            try
            {
                RegistryKey key;
                key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders");
                // The Common Programs value holds the all-users Start Menu Programs folder.
                Object obVal = key.GetValue("Common Programs");
                return (string)obVal;

            }
            catch
            {
                return "";
            }

        }

        /// <summary>
        /// Runs regsvr32 silently on the given file, waits for it, and logs the exit code. Any
        /// process error is logged rather than thrown.
        /// </summary>
        internal void RegisterDll(string dllPath)
        {

            Process p = new Process();
            p.StartInfo.FileName = "regsvr32.exe";
            p.StartInfo.UseShellExecute = false;
            p.StartInfo.CreateNoWindow = true;
            try
            {
                // The path is quoted so that folders with spaces reach regsvr32 as a single
                // argument.
                p.StartInfo.Arguments = " /s \"" + dllPath + "\"";
                p.Start();
                p.WaitForExit();
                // The exit code is read before Close, because the process object cannot be queried
                // after it is closed.
                int ret = p.ExitCode;
                p.Close();
                Program.sbInstall.AppendLine("Registering DLL:  /s \"" + dllPath + "\"");
                Program.sbInstall.AppendLine("Exit Code: " + ret);
                Program.sbInstall.AppendLine("");
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("Erro occured Registering DLL: \"" + dllPath + "\"");
                Program.sbInstall.AppendLine("Message: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Maps the current UI culture to one of the fixed locale codes used as element names in
        /// the XML resource, falling back to "en-US".
        /// </summary>
        internal string getAslLanguage()
        {
            try
            {
                Thread thread = System.Threading.Thread.CurrentThread;
                CultureInfo CurrentCultureInfo = System.Globalization.CultureInfo.CurrentUICulture;

                // Lowercasing makes the case labels and the full-name checks below match whatever
                // case the culture name uses.
                string culture_code = CurrentCultureInfo.Name.ToLower();
                string lang_code = "";

                if (culture_code != "")
                {
                    // Only the two-letter language prefix picks the case. For example, "de-AT"
                    // becomes "de-DE", and Catalan, Galician and Basque all map to "es-ES".
                    switch (culture_code.Substring(0, 2))
                    {
                        case "ar":
                            lang_code = "ar-SA";
                            break;
                        case "bg":
                            lang_code = "bg-BG";
                            break;
                        case "ca":
                            lang_code = "es-ES";
                            break;
                        case "gl":
                            lang_code = "es-ES";
                            break;
                        case "eu":
                            lang_code = "es-ES";
                            break;
                        case "pt":
                            // Only Brazil keeps its own code; every other Portuguese culture maps
                            // to "pt-PT".
                            if (culture_code == "pt-br")
                            {
                                lang_code = "pt-BR";
                            }
                            else
                            {
                                lang_code = "pt-PT";
                            }
                            break;
                        case "cs":
                            lang_code = "cs-CZ";
                            break;
                        case "da":
                            lang_code = "da-DK";
                            break;
                        case "et":
                            lang_code = "et-EE";
                            break;
                        case "nl":
                            lang_code = "nl-NL";
                            break;
                        case "en":
                            lang_code = "en-US";
                            break;
                        case "fi":
                            lang_code = "fi-FI";
                            break;
                        case "fr":
                            lang_code = "fr-FR";
                            break;
                        case "de":
                            lang_code = "de-DE";
                            break;
                        case "el":
                            lang_code = "el-GR";
                            break;
                        case "he":
                            lang_code = "he-IL";
                            break;
                        case "hu":
                            lang_code = "hu-HU";
                            break;
                        case "it":
                            lang_code = "it-IT";
                            break;
                        case "ja":
                            lang_code = "ja-JP";
                            break;
                        case "ko":
                            lang_code = "ko-KR";
                            break;
                        case "lt":
                            lang_code = "lt-LT";
                            break;
                        case "lv":
                            lang_code = "lv-LV";
                            break;
                        case "nb":
                            lang_code = "nb-NO";
                            break;
                        case "no":
                            lang_code = "nb-NO";
                            break;
                        case "nn":
                            lang_code = "nb-NO";
                            break;
                        case "pl":
                            lang_code = "pl-PL";
                            break;
                        case "ro":
                            lang_code = "ro-RO";
                            break;
                        case "ru":
                            lang_code = "ru-RU";
                            break;
                        case "sk":
                            lang_code = "sk-SK";
                            break;
                        case "sl":
                            lang_code = "sl-SI";
                            break;
                        case "sr":
                            lang_code = "sr-BA";
                            break;
                        case "zh":
                            // Three Chinese regions are kept apart; any other "zh" name, such as
                            // "zh-sg", falls through to "zh-CN".
                            if (culture_code == "zh-cn")
                            {
                                lang_code = "zh-CN";
                            }
                            else if (culture_code == "zh-hk")
                            {
                                lang_code = "zh-HK";
                            }
                            else if (culture_code == "zh-tw")
                            {
                                lang_code = "zh-TW";
                            }
                            else
                            {
                                lang_code = "zh-CN";
                            }
                            break;
                        case "es":
                            lang_code = "es-ES";
                            break;
                        case "sv":
                            lang_code = "sv-SE";
                            break;
                        case "th":
                            lang_code = "th-TH";
                            break;
                        case "tr":
                            lang_code = "tr-TR";
                            break;
                        case "uk":
                            lang_code = "uk-UA";
                            break;
                        // Any language not listed, such as "hi-in", gets the English resource
                        // names.
                        default:
                            lang_code = "en-US";
                            break;
                    }
                }
                else
                {
                    // The invariant culture has an empty name, so it ends up here.
                    lang_code = "en-US";
                }

                return lang_code;
            }
            catch
            {
                // A culture name shorter than two characters makes Substring throw, and that case
                // also returns English.
                return "en-US";
            }

        }

        /// <summary>
        /// Returns the Path value of the named application's key under the vendor branch, adding
        /// the 32-bit redirect segment on 64-bit systems, or "" when the key or value is missing.
        /// </summary>
        private string getAppPath(string strApp)
        {
            RegistryKey key;
            try
            {
                key = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\" + strApp);
                Object obVal = key.GetValue("Path");
                // A non-string value would make the cast throw, which is also caught.
                return (string)obVal;

            }
            catch
            {
                return "";
            }


        }

        /// <summary>
        /// Builds the tools folder path from the Program Files variable, with a trailing separator
        /// for appending file names.
        /// </summary>
        private string getToolsPath()
        {
            try
            {
                string installPath = System.Environment.GetEnvironmentVariable("programfiles");
                // The programfiles variable already names "Program Files (x86)" when the process runs as
                // 32-bit on 64-bit Windows. In that case this appends a second " (x86)".
                if (is64BitSystem())
                    installPath = installPath + " (x86)";
                // The result ends in a backslash; setSharedUninstall relies on this when it
                // appends the executable name.
                return installPath + "\\MellaDor\\IXVEVO Health Check\\Tools\\";
            }
            catch
            {
                return "";
            }


        }

        /// <summary>
        /// Unlike the other path helpers, this one does not catch errors. A missing key throws
        /// NullReferenceException to the caller, which CreateTaskForGAFix swallows.
        /// </summary>
        internal string getActiveCheckPath()
        {
            RegistryKey key;
            // The Path value is expected to end in a separator, because callers append
            // "product_line\" directly.
            key = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\CPSS\ActiveCheck");
            Object obVal = key.GetValue("Path");
            return (string)obVal;
        }

        /// <summary>
        /// Returns the segment spliced between "Software\" and the vendor name. For example, on a
        /// 64-bit system "Software\" + "Wow6432Node\" + "Microsoft\..." reads from the 32-bit
        /// registry view.
        /// </summary>
        private static string set64BitPath()
        {
            try
            {
                string os64 = "";
                // The trailing backslash lets callers concatenate without adding a separator; on
                // 32-bit systems the empty string leaves the path unchanged.
                if (is64BitSystem()) { os64 = @"Wow6432Node\"; }
                return os64;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Decides 64-bit by whether a known system executable exists in the SysWOW64 folder of
        /// drive C, which only 64-bit Windows has. The folder, the 32-bit Program Files choice and
        /// the registry prefix all depend on this.
        /// </summary>
        internal static bool is64BitSystem()
        {
            if (System.IO.File.Exists(@"c:\windows\syswow64\notepad.exe"))
                return true;
            return false;

        }

        /// <summary>
        /// Reads the machine UUID from WMI and writes it to the System Properties key, replacing
        /// any earlier value.
        /// </summary>
        internal void setUUID()
        {
            try
            {
                //It should always be overwritten to get the right value
                string strUUID = getUUID();

                // CreateSubKey opens the key if it already exists, so this step also ensures the
                // path is present before the writable open below.
                using (RegistryKey created = Registry.LocalMachine.CreateSubKey(@"Software\" + set64BitPath() + @"MellaDor\System Properties"))
                {
                    if (created == null)
                    {
                        Registry.LocalMachine.CreateSubKey(@"Software\" + set64BitPath() + @"MellaDor\System Properties")?.Close();
                    }
                }
                // Opening separately with write access gives a handle for SetValue. If the key
                // still does not exist, the null handle throws and the catch logs the error.
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\System Properties", true);
                // When WMI fails, getUUID returns "", and the empty string is still written.
                key.SetValue("UUID", strUUID);
                key.Close();

                Program.sbInstall.AppendLine("Setting UUID: " + strUUID);
                Program.sbInstall.AppendLine("");

            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Copies every file in the updater resource folder to the ProgramData updater folder when
        /// the destination executable is missing or older than the source.
        /// </summary>
        internal void CopyHPSAUpdater(bool isUpgrade)
        {
            try
            {
                // Both paths depend on getMainAppPath returning a folder path that ends in a
                // separator.
                string srcFilepath = ISettings.getMainAppPath() + @"Resources\Updater\" + "GARRIRAUpdater.exe";
                string sourceDirectory = ISettings.getMainAppPath() + @"Resources\Updater";

                // The destination is under ProgramData, so it is shared by all users and kept
                // apart from the install folder.
                string dstFilepath = Environment.GetEnvironmentVariable("programdata") + @"\MellaDor\IXVEVO Support Framework\Resources\Updater\" + "GARRIRAUpdater.exe";
                string destinationDirectory = Environment.GetEnvironmentVariable("programdata") + @"\MellaDor\IXVEVO Support Framework\Resources\Updater";

                Boolean isCopyFiles = false;

                if (isUpgrade) { isCopyFiles = false; }


                //If the destination file already exist, we need to look at the version of both the src and dst file
                if (File.Exists(dstFilepath))
                {
                    //If the srcFile is greater than the dstFile then copy the files from the Resources\Updater folder instead
                    if (new Version(FileVersionInfo.GetVersionInfo(dstFilepath).FileVersion) < new Version(FileVersionInfo.GetVersionInfo(srcFilepath).FileVersion))
                    {
                        isCopyFiles = true;
                    }
                    else
                    {
                        isCopyFiles = false;
                    }
                }
                else
                {
                    //if the dstFile doesn't exist then copy anyway.
                    isCopyFiles = true;
                }



                // Once copying is chosen, the whole source folder is copied, not only the
                // executable that was compared.
                if (isCopyFiles)
                {
                    DirectoryInfo source = new DirectoryInfo(sourceDirectory);
                    if (!Directory.Exists(destinationDirectory))
                    {
                        Directory.CreateDirectory(destinationDirectory);
                    }

                    foreach (FileInfo fi in source.GetFiles())
                    {
                        // Existing destination files are overwritten, and each copy is logged.
                        fi.CopyTo(Path.Combine(destinationDirectory, fi.Name), true);
                        Program.sbInstall.AppendLine("Copying: " + fi.FullName + " --> " + Path.Combine(destinationDirectory, fi.Name));
                    }

                }
                else
                {
                    // This branch is reached only when the destination version is the same or
                    // newer.
                    Program.sbInstall.AppendLine("No files were copied for Upgrader due to installation being upgraded or same version in programdata.");
                }

                Program.sbInstall.AppendLine("");
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Copies the helper executable from the setup folder into the product_line subfolder of
        /// the ActiveCheck install, then starts it hidden without waiting for it to finish.
        /// </summary>
        internal void CreateTaskForGAFix()
        {
            try
            {
                // The copy overwrites any existing file. A missing ActiveCheck key, a missing
                // source file or an access error silently skips both the copy and the launch.
                System.IO.File.Copy(Application.StartupPath + @"\HPSAObjUtil.exe", getActiveCheckPath() + @"product_line\HPSAObjUtil.exe", true);

                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.FileName = getActiveCheckPath() + @"product_line\HPSAObjUtil.exe";
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                startInfo.CreateNoWindow = true;
                // The process handle is not kept, so setup continues while the helper runs.
                Process.Start(startInfo);

            }
            catch
            {
                //do nothing
            }

        }

        #region WMI Helpers

        /// <summary>
        /// Runs a WQL query against the local root namespace given by nSpace. It returns null on
        /// failure instead of throwing, so callers must handle a null result.
        /// </summary>
        private System.Management.ManagementObjectCollection wmiCall(
            string nSpace,
            string query)
        {
            try
            {
                // Only the namespace name after "root\" is passed in, such as "cimv2".
                System.Management.ManagementScope oManagementScope = new System.Management.ManagementScope(@"\\localhost\root\" + nSpace);
                System.Management.ObjectQuery oObjectQuery = new System.Management.ObjectQuery(query);
                System.Management.ManagementObjectSearcher oManagementObjectSearcher = new System.Management.ManagementObjectSearcher(oManagementScope, oObjectQuery);
                System.Management.ManagementObjectCollection oCollection = oManagementObjectSearcher.Get();

                return oCollection;

            }
            catch
            {
                // A null return makes the caller's foreach throw, which getUUID catches.
                return null;
            }
        }

        /// <summary>
        /// Returns the UUID property of Win32_ComputerSystemProduct, or "" if the query fails or
        /// returns no instances.
        /// </summary>
        private string getUUID()
        {
            string strUUID = "";

            try
            {
                System.Management.ManagementObjectCollection oReturnCollection;
                oReturnCollection = wmiCall(
                    "cimv2",
                    "Select * from Win32_ComputerSystemProduct");

                //loop through all target instances

                foreach (System.Management.ManagementObject oReturn in oReturnCollection)
                {
                    // Each instance overwrites the value, so with several instances the last one
                    // wins. A null UUID property makes ToString throw, and the empty string is
                    // kept.
                    strUUID = oReturn["UUID"].ToString();
                }

            }
            catch
            {
            }

            // The empty default is returned on any failure, and setUUID stores it as is.
            return strUUID;

        }
        #endregion


    }

}
