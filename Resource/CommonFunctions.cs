using System;
using System.Collections.Generic;
using System.IO;
using IWshRuntimeLibrary;
using Microsoft.Win32;

namespace Resource
{
    /// <summary>
    /// Registry, path and file helpers shared by the flag installers.
    /// </summary>
    internal class CommonFunctions
    {
        private const string OemKey = @"Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM";

        /// <summary>The suite's debug switch: OEM "debug", as "true" or "false".</summary>
        internal string DetectDebug()
        {
            return readOemSwitch("debug");
        }

        /// <summary>The logging switch beside it: OEM "logging", as "true" or "false".</summary>
        internal string DetectLogging()
        {
            return readOemSwitch("logging");
        }

        private string readOemSwitch(string name)
        {
            try
            {
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(OemKey))
                    return Convert.ToString(key.GetValue(name, "false")).ToLower() == "true" ? "true" : "false";
            }
            catch
            {
                return "false";
            }
        }

        /// <summary>
        /// The support application's folder (HPActiveSupport "Path", ending with a separator); the
        /// Wow6432Node key is read only when the native one is missing.
        /// </summary>
        internal string getHPSAPath()
        {
            string hpsaPath = @"C:\Program Files\MellaDor\HP Support Framework\";
            try
            {
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\MellaDor\HPActiveSupport", false);
                if (key == null)
                {
                    hpsaPath = @"C:\Program Files (x86)\MellaDor\HP Support Framework\";
                    key = Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport", false);
                }
                if (key != null)
                    hpsaPath = (string)key.GetValue("Path", hpsaPath);
            }
            catch
            {
            }
            return hpsaPath;
        }

        /// <summary>The all-users Programs folder, or "" on failure.</summary>
        internal string getStartUpPath()
        {
            try
            {
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders");
                return (string)key.GetValue("Common Programs");
            }
            catch
            {
                return "";
            }
        }

        internal bool is64BitSystem()
        {
            return System.IO.File.Exists(Environment.GetEnvironmentVariable("windir") + @"\syswow64\notepad.exe");
        }

        /// <summary>
        /// Writes a string value; the text after the last '\' of the path is the value name (empty:
        /// the key's default value).
        /// </summary>
        internal List<string> RegistryWriter(string fullPathWithValueName, string value, List<string> log)
        {
            try
            {
                int cut = fullPathWithValueName.LastIndexOf('\\');
                Registry.SetValue(fullPathWithValueName.Substring(0, cut), fullPathWithValueName.Substring(cut + 1), value);
                log.Add("CommonFunctions.RegistryWriter(): " + fullPathWithValueName + " = " + value);
            }
            catch (Exception e)
            {
                log.Add("CommonFunctions.RegistryWriter(): " + fullPathWithValueName + " Error = " + e.Message);
            }
            return log;
        }

        /// <summary>
        /// Reads HKLM Software\[Wow6432Node\]&lt;path&gt;, the text after the last '\' being the value
        /// name; returns { value or "", log }.
        /// </summary>
        internal object[] RegistryReaderSoftware(string relPathWithValueName, List<string> log)
        {
            int cut = relPathWithValueName.LastIndexOf('\\');
            string name = relPathWithValueName.Substring(cut + 1);
            string value = "";
            foreach (string root in new[] { @"Software\", @"Software\Wow6432Node\" })
            {
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(root + relPathWithValueName.Substring(0, cut)))
                {
                    if (key == null || key.GetValue(name) == null)
                        continue;
                    value = Convert.ToString(key.GetValue(name));
                    break;
                }
            }
            log.Add("CommonFunctions.RegistryReaderSoftware(): " + relPathWithValueName + " = " + value);
            return new object[] { value, log };
        }

        internal void createShortCutFile(WshShellClass WshShell, string strLink, string strDesc, string strExe, string strDir, string strHotKey, string strIcon, string strArgs)
        {
            IWshShortcut shortcut = (IWshShortcut)WshShell.CreateShortcut(strLink);
            shortcut.TargetPath = strExe;
            shortcut.Arguments = strArgs;
            shortcut.Description = strDesc;
            shortcut.WorkingDirectory = strDir;
            shortcut.Hotkey = strHotKey;
            shortcut.IconLocation = strIcon;
            shortcut.Save();
        }

        /// <summary>Copies a flag file shipped beside Resource.exe into destDir.</summary>
        internal void copyFileToResourceDir(string destDir, string fileName)
        {
            System.IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName), destDir + "\\" + fileName, true);
        }
    }

    /// <summary>The accessories page is a resource folder, Resources\Accessories, as the thermal tool's is.</summary>
    internal class AccessoriesDetection
    {
        internal bool IsAccessoriesPageResourceAvailable()
        {
            return Directory.Exists(new CommonFunctions().getHPSAPath() + "Resources\\Accessories");
        }
    }

    /// <summary>Places and removes the accessories flag file, Accessories.dll, in that folder.</summary>
    internal class AccessoriesInstall
    {
        private static CommonFunctions cf = new CommonFunctions();
        private static string strFlagDir = cf.getHPSAPath() + "Resources\\Accessories";

        internal int installAccessoriesFlag()
        {
            try
            {
                Directory.CreateDirectory(strFlagDir);
                cf.copyFileToResourceDir(strFlagDir, "Accessories.dll");
                return 0;
            }
            catch
            {
                return 1;
            }
        }

        internal int uninstallAccessoriesFlag()
        {
            try
            {
                if (System.IO.File.Exists(strFlagDir + "\\Accessories.dll"))
                    System.IO.File.Delete(strFlagDir + "\\Accessories.dll");
                return 0;
            }
            catch
            {
                return 1;
            }
        }
    }
}
