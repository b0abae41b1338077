using System;
using System.Diagnostics;
using System.Globalization;
using System.Management;
using Microsoft.Win32;

namespace InstallHPSA
{
    /// <summary>
    /// The setup's view of the machine and of the suite's settings: the preflight checks, and the
    /// registry values the rest of the suite reads (HPActiveSupport, its HPHC and GARRIRA\Tune-up
    /// keys, CPSS\ActiveCheck), so that a value set here is the value read there.
    /// </summary>
    internal class csSettings
    {
        internal enum ProductLine
        {
            ConsumerNotebook,
            ConsumerDesktop
        }

        private const string OemKey = @"Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM";

        private string ProductKey
        {
            get { return @"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport"; }
        }

        /// <summary>The setup's message texts (Properties\Resources), in the user's language where there is one.</summary>
        internal string getResourceTranslation(string key)
        {
            return Properties.Resources.ResourceManager.GetString(key, CultureInfo.CurrentUICulture) ?? key;
        }

        internal bool IsWindows7()
        {
            OperatingSystem os = Environment.OSVersion;
            return os.Platform == PlatformID.Win32NT && os.Version >= new Version(6, 1);
        }

        /// <summary>The suite's debug switch (OEM "debug") lets the setup run on another system for testing.</summary>
        internal bool IsTestModeInstall()
        {
            return string.Equals(ReadValue(Registry.LocalMachine, OemKey, "debug"), "true", StringComparison.OrdinalIgnoreCase);
        }

        internal bool is35FrameworkInstalled()
        {
            return ReadValue(Registry.LocalMachine, @"SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.5", "Install") == "1";
        }

        /// <summary>Only the maker's machines: the same manufacturer rule as the inventory's (HPAsset).</summary>
        internal bool IsManufacturerFilteredOut()
        {
            string manufacturer = (Wmi("Win32_ComputerSystem", "Manufacturer") ?? "").ToLower();
            return !(manufacturer.Contains("velvito") || manufacturer.Contains("solvorix") || manufacturer == "hp");
        }

        /// <summary>A machine whose product line is not known is not supported.</summary>
        internal bool IsPLFilteredOut()
        {
            return string.IsNullOrEmpty(Wmi("HP_ComputerSystem", "Family"));
        }

        /// <summary>True while the support application runs.</summary>
        internal bool IsHPSAExecutingSP()
        {
            return Process.GetProcessesByName("GARRIRA").Length > 0;
        }

        /// <summary>A factory pre-install sets HPActiveSupport "PreInstall" to 1.</summary>
        internal bool IsPreinstall()
        {
            return ReadValue(Registry.LocalMachine, ProductKey, "PreInstall") == "1";
        }

        /// <summary>Stores the machine's product line (HPActiveSupport "ProductLine") and returns it.</summary>
        internal string setPSGProductFamily()
        {
            string productLine = Wmi("HP_ComputerSystem", "Family") ?? "";
            WriteValue(Registry.LocalMachine, ProductKey, "ProductLine", productLine);
            return productLine;
        }

        /// <summary>The hard drive check starts in out-of-box mode after a silent (factory) install.</summary>
        internal void SetOOBEMode(bool isSilent)
        {
            WriteValue(Registry.LocalMachine, ProductKey + @"\HPHC", "OOBEMode", isSilent ? "1" : "0");
        }

        /// <summary>The language the suite's tools answer in (HPHC "Lang").</summary>
        internal void setAslLanguage()
        {
            WriteValue(Registry.LocalMachine, ProductKey + @"\HPHC", "Lang", new installTasks().getAslLanguage());
        }

        internal string getScheduleFrequency()
        {
            return ReadValue(Registry.LocalMachine, ProductKey + @"\HPHC", "Frequency");
        }

        internal string getScheduleRunTime()
        {
            return ReadValue(Registry.LocalMachine, ProductKey + @"\HPHC", "RunTime");
        }

        internal string getInstallSetting()
        {
            return ReadValue(Registry.LocalMachine, ProductKey + @"\HPHC", "Install");
        }

        internal bool getHCSendSetting()
        {
            return ReadValue(Registry.LocalMachine, ProductKey + @"\HPHC", "Send") == "Yes";
        }

        internal string HPSATuneupRunTime
        {
            get { return ReadValue(Registry.LocalMachine, ProductKey + @"\GARRIRA\Tune-up", "RunTime"); }
        }

        internal string HPSATuneupFrequnecy
        {
            get { return ReadValue(Registry.LocalMachine, ProductKey + @"\GARRIRA\Tune-up", "Frequency"); }
        }

        internal string HPSATuneupRunDay
        {
            get { return ReadValue(Registry.LocalMachine, ProductKey + @"\GARRIRA\Tune-up", "RunDay"); }
        }

        /// <summary>The local mode's system ID (CPSS\ActiveCheck "SysID").</summary>
        internal string _SysID
        {
            get { return ReadValue(Registry.LocalMachine, @"Software\" + set64BitPath() + @"MellaDor\CPSS\ActiveCheck", "SysID"); }
            set { WriteValue(Registry.LocalMachine, @"Software\" + set64BitPath() + @"MellaDor\CPSS\ActiveCheck", "SysID", value); }
        }

        internal string _ProductID
        {
            get { return ReadValue(Registry.LocalMachine, @"Software\" + set64BitPath() + @"MellaDor\CPSS\ActiveCheck", "ProductID"); }
            set { WriteValue(Registry.LocalMachine, @"Software\" + set64BitPath() + @"MellaDor\CPSS\ActiveCheck", "ProductID", value); }
        }

        /// <summary>The tray messenger's notification setting ("0" and "1": no taskbar), GARRIRA "NotifySetting".</summary>
        internal string NotifySetting
        {
            set { WriteValue(Registry.LocalMachine, ProductKey + @"\GARRIRA", "NotifySetting", value); }
        }

        internal string getNotifySetting()
        {
            return ReadValue(Registry.LocalMachine, ProductKey + @"\GARRIRA", "NotifySetting");
        }

        /// <summary>
        /// Shows the support application's tray messenger: 0 shown, 1 to try again. The messenger is
        /// the support application's, which is not part of this project: here it always answers 0.
        /// </summary>
        internal int ShowMessengerInTaskBar()
        {
            return 0;
        }

        /// <summary>The user's country: the two-letter region of the Windows locale.</summary>
        internal string getUserLocation()
        {
            try
            {
                return new RegionInfo(Convert.ToInt32(Wmi("Win32_OperatingSystem", "Locale"), 16)).TwoLetterISORegionName;
            }
            catch
            {
                return "US";
            }
        }

        /// <summary>Where the installed package keeps its MSI: the application's folder.</summary>
        internal string GetMSIInstallLocation()
        {
            return getMainAppPath();
        }

        internal string ProductGuid
        {
            get { return ReadValue(Registry.LocalMachine, ProductKey, "Product"); }
        }

        /// <summary>The support application's folder (HPActiveSupport "Path", ending with a separator).</summary>
        internal string getMainAppPath()
        {
            return ReadValue(Registry.LocalMachine, ProductKey, "Path");
        }

        /// <summary>"Wow6432Node\" only when that key holds the product's Version, as Program.set64BitPath.</summary>
        internal string set64BitPath()
        {
            RegistryKey wow = Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport");
            return wow != null && wow.GetValue("Version") != null ? @"Wow6432Node\" : "";
        }

        internal bool is64BitSystem()
        {
            return installTasks.is64BitSystem();
        }

        internal ProductLine ProducLineWMI
        {
            get
            {
                short[] chassis = WmiObject("Win32_SystemEnclosure", "ChassisTypes") as short[];
                // portable chassis types: portable, laptop, notebook, sub notebook
                return chassis != null && Array.Exists(chassis, c => c == 8 || c == 9 || c == 10 || c == 14) ? ProductLine.ConsumerNotebook : ProductLine.ConsumerDesktop;
            }
        }

        private static string Wmi(string wmiClass, string property)
        {
            object value = WmiObject(wmiClass, property);
            return value == null ? null : value.ToString();
        }

        private static object WmiObject(string wmiClass, string property)
        {
            try
            {
                using (ManagementObjectSearcher searcher = new ManagementObjectSearcher("Select " + property + " from " + wmiClass))
                {
                    foreach (ManagementObject instance in searcher.Get())
                        return instance[property];
                }
            }
            catch
            {
            }
            return null;
        }

        private static string ReadValue(RegistryKey root, string key, string name)
        {
            using (RegistryKey opened = root.OpenSubKey(key))
            {
                object value = opened == null ? null : opened.GetValue(name);
                return value == null ? null : value.ToString();
            }
        }

        private static void WriteValue(RegistryKey root, string key, string name, string value)
        {
            if (value == null)
                return;
            using (RegistryKey opened = root.CreateSubKey(key))
                opened.SetValue(name, value);
        }
    }
}
