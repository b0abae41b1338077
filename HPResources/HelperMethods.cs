using System;
using System.IO;
using System.Net;
using System.Diagnostics;
using System.Collections;
using Microsoft.Win32;
using System.Xml;
using System.Management;

namespace HPResources
{
    /// <summary>
    /// This class is used for helper methods.
    /// </summary>
    class HelperMethods
    {
        public static ArrayList installedLanguages = new ArrayList();

        /// <summary>
        /// Helper method to run an executable.
        /// </summary>
        /// <param name="path">Full path to the executable.</param>
        /// <param name="args">Arguments to pass to the executable.</param>
        internal static void runProcess(string path, string args)
        {

            try
            {
                ProcessStartInfo processInfo = new ProcessStartInfo();
                processInfo.FileName = Path.GetFullPath(path); // a full path: Mono finds the program's own folder (its assemblies) only in one without \
                processInfo.Arguments = args;

                Process process = new Process();
                process.StartInfo = processInfo;
                process.Start();
                process.WaitForExit();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Checks to see if a file exists on the server.
        /// </summary>
        /// <param name="filename">Name of the file to check, should include the full path</param>
        /// <returns>True if the file exists. False otherwise.</returns>
        internal static Boolean HTTPFileExists(string filename)
        {

            try
            {

                WebRequest request = WebRequest.Create(filename);
                request.Method = "HEAD";

                request.Credentials = CredentialCache.DefaultCredentials;
                using (HttpWebResponse response = (HttpWebResponse) request.GetResponse())
                {

                    Boolean result = false;

                    if (response.StatusCode == HttpStatusCode.OK)
                    {
                        result = true;
                    }

                    response.Close();
                    return result;

                }

            }
            catch (WebException)
            {
                return false;
            }

        }

        /// <summary>
        /// Method used to check all the supported languages found on the server.
        /// </summary>
        /// <returns>An array list of all supported languages.</returns>
        internal static ArrayList getSupportedLanguages()
        {

            string serverLocation = "http://" + getACServer() + "/HPApps/OnlineDiag/ActiveCheck/" + getProductFamily() + "/" + getGARRIRARelease() + "/GARRIRA";
            if (installedLanguages.Count > 0)
            {
                return installedLanguages;
            }

            string[] languages;
            RegistryKey rk;

            try
            {
                rk = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Control\MUI\UILanguages");
                languages = rk.GetSubKeyNames();
            }
            catch
            {
                languages = new string[] { "en-US" };
            }

            for (int i = 0; i < languages.Length; i++)
            {
                bool exists = false;
                String windowsRoot = Environment.GetEnvironmentVariable("systemroot");
                String currentLocale = languages[i].ToString();
                String filepath = serverLocation + "/Translations/" + currentLocale + "/localize_" + currentLocale + ".cab";

                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(filepath);
                req.KeepAlive = false;
                req.Timeout = 3000;

                try
                {
                    using (HttpWebResponse resp = (HttpWebResponse)req.GetResponse())
                    {
                        exists = true;
                        installedLanguages.Add(currentLocale);
                        resp.Close();
                    }

                }
                catch (WebException)
                {
                }

                if (exists)
                {

                    Directory.CreateDirectory(getMainAppPath() + "Resources\\Translations\\" + currentLocale);
                    Directory.CreateDirectory(windowsRoot + "\\Help\\OEM\\" + currentLocale);
                }

            }


            return installedLanguages;

        }

        /// <summary>
        /// Used to get the path that GARRIRA is installed in.
        /// </summary>
        /// <returns>A string representing the full path to GARRIRA.</returns>
        internal static string getMainAppPath()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport");
            object path = rk.GetValue("Path");
            return (String)path;
        }

        /// <summary>
        /// Returns a string depending on if windows is either 64bit or 32bit.
        /// </summary>
        /// <returns>A string that points to the registry depending on if it is 64bit or 32bit.</returns>
        internal static string set64BitPath()
        {

            try
            {

                string path = "";
                if ((Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport") != null) &&
                        (Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport").GetValue("Version", null) != null))
                    path = "Wow6432Node\\";
                return path;
            }
            catch
            {
                return "";
            }

        }

        /// <summary>
        /// Used to get the ProductFamily value from the registry.
        /// </summary>
        /// <returns>A string that represents the GARRIRA product that is currently installed.</returns>
        internal static string getProductFamily()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport");
            object product = rk.GetValue("ProductLine");
            return (String)product;
        }

        /// <summary>
        /// Used to get the GARRIRA Resource Version.
        /// </summary>
        /// <returns>A Version object that represents the current GARRIRA Resource version that is installed.</returns>
        internal static Version getResourceVersion()
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA");
                object curVersion = rk.GetValue("ResourceVersion");
                return new Version((String)curVersion);
            }
            catch
            {
                return new Version("0.0.0.0");
            }
        }

        /// <summary>
        /// Sets a registry value indicating that the Help and Support files have been updated.
        /// </summary>
        internal static void setHASUpdated()
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA", true);
                rk.SetValue("InitHelpUpdater", "1");
            }
            catch { }
        }

        /// <summary>
        /// Used to set the GARRIRA Resource Version.
        /// </summary>
        /// <param name="strVersion">The new version string.</param>
        internal static void setResourceVersion(string strVersion)
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA", true);
                rk.SetValue("ResourceVersion", strVersion);
            }
            catch { }
        }

        /// <summary>
        /// Used to get the Warranty Version.
        /// </summary>
        /// <returns>A Version object that represents the current Warranty version that is installed.</returns>
        internal static Version getWarrantyVersion()
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA");
                object curVersion = rk.GetValue("WarrantyVersion");
                return new Version((String)curVersion);
            }
            catch
            {
                return new Version("0.0.0.0");
            }
        }

        /// <summary>
        /// Used to get the Disclaimer Version.
        /// </summary>
        /// <returns>A Version object that represents the current Disclaimer version that is installed.</returns>
        internal static Version getDisclaimerVersion()
        {
            try
            {
                string hpscPath = getMainAppPath();
                string discXml = hpscPath + @"Resources\Disc\GARRIRA_Disc.xml";
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.Load(discXml);
                return new Version(xmlDoc.DocumentElement.SelectSingleNode("/GARRIRA_Disc/DiscVersion").InnerText);
            }
            catch
            {
                return new Version("0.0.0.0");
            }
        }

        /// <summary>
        /// Used to set the Warranty Version.
        /// </summary>
        /// <param name="strVersion">The new version string.</param>
        internal static void setWarrantyVersion(string strVersion)
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA", true);
                rk.SetValue("WarrantyVersion", strVersion);
            }
            catch { }
        }

        /// <summary>
        /// Sets the redirect title to an empty string so it is not shown a default
        /// in the Help Library.
        /// </summary>
        /// <param name="locale">The locale of the title to set.</param>
        /// <param name="name">The ResourceName of the title to set.</param>
        internal static void setTopicTitle(String locale, String name)
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Assistance\Client\1.0\Namespaces\OEM\" + locale + "\\Titles", true);
                rk.SetValue(name + "_" + locale, "");
            }
            catch
            {
                RegistryKey rk = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Assistance\Client\1.0\Namespaces\OEM\" + locale + "\\Titles");
                rk.SetValue(name + "_" + locale, "");

            }
        }

        /// <summary>
        /// Used to get the GARRIRA version.
        /// </summary>
        /// <returns>A Version object that represents the current GARRIRA version that is installed.</returns>
        internal static Version getHASVersion()
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA");
                object curVersion = rk.GetValue("HASVersion");
                return new Version((String)curVersion);
            }
            catch
            {
                return new Version("0.0.0.0");
            }
        }

        /// <summary>
        /// Used to set the GARRIRA version.
        /// </summary>
        /// <param name="strVersion">The new version string.</param>
        internal static void setHASVersion(string strVersion)
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA", true);
                rk.SetValue("HASVersion", strVersion);
            }
            catch { }
        }

        /// <summary>
        /// Used to get the location of the Health Check files.
        /// </summary>
        /// <returns>A string that is the full path of the Health Check files.</returns>
        internal static string getHealthCheckPath()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC");
            object path = rk.GetValue("Path");
            return (String)path;
        }

        /// <summary>
        /// Used to request the start page to reload.
        /// </summary>
        internal static void setReload()
        {

            RegistryKey rk = Registry.CurrentUser.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA", true);
            rk.SetValue("Reload", "1");

        }

        /// <summary>
        /// Returns the AC server the system is configured for
        /// </summary>
        /// <returns>A string containing the ACServer value in the registry.</returns>
        internal static string getACServer()
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\CPSS");
                object serverName = rk.GetValue("ServerName");
                return (string)serverName;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Returns the GARRIRA version that was configured for the system
        /// </summary>
        ///  <returns>A string containing the GARRIRA release configured</returns>
        internal static string getGARRIRARelease()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA");
            object release = rk.GetValue("ConfigVersion");
            return (String)release;
        }

        internal static string getLang()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC");
            object lang = rk.GetValue("Lang");
            return (String)lang;
        }

        internal static Boolean isFileSigned(string fileName)
        {
            try
            {
                string toolsDir = getMainAppPath() + "GARRIRA_utils.exe";
                ProcessStartInfo processInfo = new ProcessStartInfo();
                processInfo.FileName = toolsDir;
                processInfo.Arguments = "/Verify " + fileName;
                processInfo.WindowStyle = ProcessWindowStyle.Hidden;

                Process process = new Process();
                process.StartInfo = processInfo;
                process.Start();
                process.WaitForExit();
                int result = process.ExitCode;
                if (result == 0)
                {
                    return true;
                }
                else
                { return false; }
            }
            catch
            {
                return false;
            }
        }

        internal static Boolean checkVista()
        {
            ManagementScope oMs = new ManagementScope(@"\\.\root\cimv2");
            ObjectGetOptions oGetOp = new ObjectGetOptions();
            ManagementPath oPath = new ManagementPath("Win32_OperatingSystem=@");
            ManagementObject oMo = new ManagementObject(oMs, oPath, oGetOp);
            String name = oMo["Name"].ToString();
            if (name.ToLower().IndexOf("vista") != -1)
            {
                return true;
            }
            return false;
        }


        internal static void endHelpUpd()
        {
            setHASUpdated();
        }

        


        /// <summary>
        /// Used to set the the custom attributes that help H1 decide on what to do for certain topics.
        /// </summary>
        /// <param name="res">The resource object that represents the topic.</param>
        internal static void setCustomH1SInfo(Resource res)
        {
            try
            {
                string curSetting = "SOFTWARE\\Microsoft\\Assistance\\Client\\1.0\\Namespaces\\OEM\\TopicProperties\\";
                if (res.IsHomepage)
                {
                    curSetting += "mshelp://help/?id=home";
                }
                else if (res.IsEscalationPage)
                {
                    curSetting += "mshelp://help/?id=escalation";
                }

                if (res.IsHomepage || res.IsEscalationPage)
                {

                    RegistryKey rk = Registry.LocalMachine.CreateSubKey(curSetting);
                    // A server's escalation page may lack RedirectURL or CSS; each given one is written.
                    if (res.RedirectURL != null)
                    {
                        rk.SetValue("RedirectURL", res.RedirectURL);
                    }
                    if (res.CSS != null)
                    {
                        rk.SetValue("CSS", res.CSS);
                    }
                }


            }
            catch (Exception) { }
        }

    }
}
