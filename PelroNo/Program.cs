/*
 * Runs the tune-up resources that are both configured and opted in, or force-kills a named process
 * when started with "/cancel". Main loads two configuration sections through PririVio.ConfigHelper
 * into static fields, then chooses the 32- or 64-bit registry key before any registry read. A
 * resource is used only when it appears in the maintain tune-up list, resolves in the troubleshoot
 * configuration, and its name is in the comma-separated "Optin" registry value. Each one is
 * launched hidden and waited on before the next starts. TuneUp wraps the registry, path and
 * shutdown calls, and HPSFlog reads values from an XML file in a fixed folder.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using System.Xml;
using PririVio;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;

namespace PelroNo
{
    static class Program
    {
        /// <summary>
        /// Default location, which setRegKeyLocation resets and may switch to the Wow6432Node path
        /// before Main reads anything.
        /// </summary>
        static String regKeyLocation = @"SOFTWARE\MellaDor\HPActiveSupport\GARRIRA\Tune-up";

        static String currentTask = "currentTask";
        static String order = "execOrder";
        static String returnValues = "returnValues";
        /// <summary>
        /// Comma-separated names built by updateExecOrder; it starts empty so the first name gets
        /// no leading comma.
        /// </summary>
        static String execOrder = "";
        static TuneUp tuneup = new TuneUp();
        static int rc = 0;

        /// <summary>
        /// Set in Main. loadRegistry, cancelResources and the path lookup in runResources read
        /// these statics, so Main must assign them before those run.
        /// </summary>
        static PririVio.ConfigHelper xml;
        static PririVio.Troubleshoot trouble;
        static PririVio.Maintain maintain;

        [STAThread]
        static void Main(string[] args)
        {
            xml = new PririVio.ConfigHelper();
            trouble = xml.getTroubleshootProperties();
            maintain = xml.getMaintainProperties();
            // Must come before any registry access, because every later read and write goes
            // through regKeyLocation.
            setRegKeyLocation();

            // Only the first argument is checked, and case-insensitively, so "/CANCEL" also
            // matches.
            if ((args.Length > 0) && args[0].ToLower().Equals("/cancel"))
            {
                cancelProcess("BelmeNix.exe");
            }
            else
            {
                runResources();
            }
        }

        /// <summary>
        /// Writes "-999" under each opted-in resource's name and then saves the joined names as
        /// "execOrder". With list A,B,C and Optin "C,A", the result is "A,C", because the order
        /// follows the maintain list and not the Optin value. execOrder is never cleared, so a
        /// second call appends to the first list.
        /// </summary>
        static void loadRegistry()
        {
            string[] tuneupSettings = loadTuneUpSettings();

            PririVio.Maintain.Tuneup.Resources.Resource[] resources = maintain.TuneupSection.ResourcesSection.ResourceList;
            for (int i = 0; i < resources.Length; i++)
            {
                PririVio.Troubleshoot.Resource troubleResource = trouble.getResource(resources[i].Name);
                if (troubleResource != null && contains(tuneupSettings, troubleResource.Name))
                {
                    tuneup.writeRegistryValueHKLM(regKeyLocation, resources[i].Name, "-999");
                    updateExecOrder(resources[i].Name);
                }
            }

            tuneup.writeRegistryValueHKLM(regKeyLocation, "execOrder", execOrder);
        }

        /// <summary>
        /// A missing key or value reads as null, which becomes "" and then a one-element array
        /// holding an empty string. Entries are not trimmed here; contains trims both sides, so "A,
        /// B" still matches "B".
        /// </summary>
        static String[] loadTuneUpSettings()
        {
            string[] tuneupSettings = (tuneup.readRegistryValueHKLM(
                regKeyLocation,
                "Optin") ?? "").Split(new char[] { ',' });
            return tuneupSettings;
        }

        /// <summary>
        /// Membership test that ignores case and surrounding whitespace; a null search term is
        /// never found.
        /// </summary>
        static bool contains(String[] array, String search)
        {
            if (search == null) {
                return false;
            }
            for (int i = 0; i < array.Length; i++)
            {
                if (array[i].Trim().ToLower().Equals(search.Trim().ToLower()))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// For each opted-in resource, this asks its executable to cancel and then force-kills its
        /// image name. The Optin value is re-read on every loop pass.
        /// </summary>
        static void cancelResources()
        {
            PririVio.Maintain.Tuneup.Resources.Resource[] resources = maintain.TuneupSection.ResourcesSection.ResourceList;
            foreach (var res in resources)
            {
                string resName = res.Name;
                String filePath;

                String[] tuneupSettings = loadTuneUpSettings();
                PririVio.Troubleshoot.Resource troubleResource = trouble.getResource(resName);

                if (troubleResource != null && contains(tuneupSettings, troubleResource.Name))
                {
                    // With a Path, the kill target becomes the Command's executable name without
                    // its extension, so taskkill gets the real image name. Without one, the
                    // resource name plus ".exe" in the main Resources folder is used.
                    if (troubleResource.Path != "")
                    {
                        String path = xml.getExecutablePath(troubleResource.Path);
                        resName = xml.getExecutableName(troubleResource.Command);

                        filePath = path + resName;
                        resName = Path.GetFileNameWithoutExtension(resName);
                    }
                    else
                    {
                        filePath = TuneUp.getMainAppPath() + @"Resources\" + resName + ".exe";
                    }

                    // execProcess blocks until the cancel run exits. Only then does taskkill
                    // remove any copy still running.
                    execProcess(filePath, "/cancel");
                    cancelProcess(resName + ".exe");
                }

            }

        }

        /// <summary>
        /// Loads its own configuration into locals that shadow the static fields. The path lookup
        /// below names Program.xml explicitly, so it still uses the instance Main created.
        /// </summary>
        static void runResources()
        {
            PririVio.ConfigHelper xml = new PririVio.ConfigHelper();
            PririVio.Maintain maintainConfig = xml.getMaintainProperties();
            PririVio.Troubleshoot troubleConfig = xml.getTroubleshootProperties();

            string fileName = "";
            string args = "";

            PririVio.Maintain.Tuneup.Resources.Resource[] resources = maintainConfig.TuneupSection.ResourcesSection.ResourceList;
            String[] tuneupSettings = loadTuneUpSettings();
            for (int i = 0; i < resources.Length; i++)
            {
                string resName = resources[i].Name;
                PririVio.Troubleshoot.Resource troubleResource = troubleConfig.getResource(resName);
                if (troubleResource != null && contains(tuneupSettings, troubleResource.Name))
                {
                    String exe = xml.getExecutableName(troubleResource.Command);
                    args = xml.getExecutableArguments(troubleResource.Command);

                    // The path from getExecutablePath is joined directly to the executable name,
                    // so it must end with a separator.
                    if (troubleResource.Path != "")
                    {
                        String path = Program.xml.getExecutablePath(troubleResource.Path);
                        fileName = path + exe;
                    }
                    else
                    {
                        fileName = TuneUp.getMainAppPath() + @"Resources\" + exe;
                    }

                    // Runs one at a time, since execProcess waits for exit. The returned exit code
                    // is ignored.
                    execProcess(fileName, args);
                }
            }

        }

        /// <summary>
        /// Returns the child's exit code. It returns -1 when the file is missing or any step
        /// throws, so a child that itself exits with -1 cannot be told apart.
        /// </summary>
        static int execProcess(String filePath, String args)
        {
            try {
                if (File.Exists(filePath)) {
                    ProcessStartInfo startInfo = new ProcessStartInfo();
                    startInfo.FileName = Path.GetFullPath(filePath); // a full path: Mono finds the program's own folder (its assemblies) only in one without \
                    startInfo.Arguments = args;

                    //---- Hide the window
                    startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    Process process = new Process();
                    process.StartInfo = startInfo;
                    process.Start();
                    // Blocks until the child ends, which makes ExitCode valid to read on the next
                    // line.
                    process.WaitForExit();

                    return process.ExitCode;
                }
                return -1;
            } catch {
                return -1;
            }
        }

        /// <summary>
        /// Example: from "" adding "A" gives "A", then adding "B" gives "A,B".
        /// </summary>
        static void updateExecOrder(String res)
        {
            if (execOrder == "")
            {
                execOrder = res;
            }
            else
            {
                execOrder = execOrder + "," + res;
            }
        }

        /// <summary>
        /// Uses the Wow6432Node path only when that key exists and also holds a "Version" value;
        /// otherwise the default stays. This is the same test TuneUp.set64BitPath makes.
        /// </summary>
        static void setRegKeyLocation()
        {
            regKeyLocation = @"SOFTWARE\MellaDor\HPActiveSupport\GARRIRA\Tune-up";
            String wow = @"Software\Wow6432Node\MellaDor\HPActiveSupport";
            RegistryKey keyCheck = Registry.LocalMachine.OpenSubKey(wow);
            if (keyCheck != null && keyCheck.GetValue("Version") != null)
            {
                regKeyLocation = @"SOFTWARE\Wow6432Node\MellaDor\HPActiveSupport\GARRIRA\Tune-up";
            }
        }

        static void cancelProcess(String appName)
        {
            ProcessStartInfo startInfo = new ProcessStartInfo();
            startInfo.FileName = "taskkill.exe";
            // Null becomes empty, and embedded quotes are stripped so the name stays one quoted
            // /im argument. /f forces termination, and the exit code is not checked.
            startInfo.Arguments = "/f /im \"" + (appName ?? "").Replace("\"", "") + "\"";

            //---- Hide the window
            startInfo.WindowStyle = ProcessWindowStyle.Hidden;
            Process process = new Process();
            process.StartInfo = startInfo;
            process.Start();
            process.WaitForExit();
        }

    }

    /// <summary>
    /// Registry read and write helpers, install-path lookup and a restart helper used by Program.
    /// </summary>
    class TuneUp
    {

        [System.Runtime.InteropServices.DllImport("advapi32.dll")]
        public static extern bool InitiateSystemShutdown(string Machinename, string Message, long Timeout, int ForceAppsClosed, int RebootAfterShutdown);

        /// <summary>
        /// Looks for shutdown.exe in system32, then syswow64, under %SystemDrive%. "/g /t 000"
        /// restarts at once and then restarts registered applications. If neither file exists
        /// nothing happens, and exceptions are swallowed.
        /// </summary>
        public void shutdownSystem()
        {
            try
            {
                string shutdown = systemDrive + @"\windows\system32\shutdown.exe";
                if (!File.Exists(shutdown))
                {
                    shutdown = systemDrive + @"\windows\syswow64\shutdown.exe";
                }
                if (File.Exists(shutdown))
                {
                    ProcessStartInfo startInfo = new ProcessStartInfo();
                    startInfo.FileName = shutdown;
                    startInfo.Arguments = "/g /t 000";

                    //---- Hide the window
                    startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    Process process = new Process();
                    process.StartInfo = startInfo;
                    process.Start();
                    process.WaitForExit();
                }
            }
            catch { }
        }

        private string readRegistryValueHKCU(String key, String value)
        {
            try
            {
                // CreateSubKey creates the key if it is absent. A missing value makes ToString
                // throw, which the catch turns into null.
                RegistryKey tuneupKey = Registry.CurrentUser.CreateSubKey(key);
                return (tuneupKey.GetValue(value)).ToString();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// A missing key (OpenSubKey gives null) or a missing value both end in an exception, so
        /// both return null.
        /// </summary>
        internal string readRegistryValueHKLM(String key, String value)
        {
            try
            {
                RegistryKey tuneupKey = Registry.LocalMachine.OpenSubKey(key);
                return (tuneupKey.GetValue(value)).ToString();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// CreateSubKey builds any missing part of the path. Failures, such as no write access to
        /// HKLM, are swallowed, so callers cannot tell a write failed.
        /// </summary>
        internal void writeRegistryValueHKLM(String subkey, String key, String value)
        {
            try
            {
                RegistryKey tuneupKey = Registry.LocalMachine.CreateSubKey(subkey);
                tuneupKey.SetValue(key, value);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Evaluated when a TuneUp is constructed, for example "C:", so paths built from it have no
        /// trailing backslash of their own.
        /// </summary>
        String systemDrive = Environment.ExpandEnvironmentVariables("%SystemDrive%");

        /// <summary>
        /// Not wrapped in try: a missing key throws NullReferenceException to the caller. Callers
        /// append "Resources\" directly, so the stored Path needs a trailing separator.
        /// </summary>
        internal static String getMainAppPath()
        {
            RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport");
            object val = key.GetValue("Path");
            return (String)val;
        }

        /// <summary>
        /// Returns "Wow6432Node\" or "". The trailing backslash lets it sit between "Software\" and
        /// the vendor part, giving "Software\Wow6432Node\MellaDor\HPActiveSupport". Any exception
        /// yields "".
        /// </summary>
        internal static String set64BitPath()
        {
            try
            {
                string regWow6432Node = @"";
                if (Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport") != null
                    && Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport").GetValue("Version", null) != null)
                {
                    regWow6432Node = @"Wow6432Node\";
                }
                return regWow6432Node;
            }
            catch { return ""; }
        }

    }

    /// <summary>
    /// Holds cleanup and restart flags read from HPSFlog.xml in a fixed folder. Each getValue
    /// reopens and rescans the file, so initialize parses it nine times.
    /// </summary>
    class HPSFlog
    {
        private String execFolder = @"C:\GARRIRATest\";
        public bool recycle = false;
        public bool temp = false;
        public bool tempInternet = false;
        public bool tempInternetFirefox = false;
        public String chckDsk = "";
        public bool winChkDsk = false;
        public bool sysRestore = false;
        public bool defrag = false;
        /// <summary>
        /// True only until initialize runs; after that, a missing Restart element makes it false.
        /// </summary>
        public bool restart = true;

        public void initialize()
        {
            // Convert.ToBoolean accepts "true"/"false" in any case and throws FormatException on
            // other text.
            recycle = Convert.ToBoolean(getValue("Recycle"));
            temp = Convert.ToBoolean(getValue("Temp"));
            tempInternet = Convert.ToBoolean(getValue("TempInternet"));
            tempInternetFirefox = Convert.ToBoolean(getValue("TempInternetFirefox"));
            chckDsk = getValue("ChkDisk");
            winChkDsk = Convert.ToBoolean(getValue("WinChkDisk"));
            sysRestore = Convert.ToBoolean(getValue("SystemRestore"));
            defrag = Convert.ToBoolean(getValue("Defrag"));
            restart = Convert.ToBoolean(getValue("Restart"));
        }

        /// <summary>
        /// Shows a message box with each element name. The first Read consumes the first node, so
        /// if the file has no XML declaration, the root element is not shown.
        /// </summary>
        public void readXML()
        {
            XmlTextReader reader = new XmlTextReader(execFolder + "HPSFlog.xml");
            // With no resolver, external DTDs or entities are not fetched.
            reader.XmlResolver = null;
            reader.Read();
            while (reader.Read())
            {
                XmlNodeType nType = reader.NodeType;
                if (nType == XmlNodeType.Element)
                {
                    System.Windows.Forms.MessageBox.Show(reader.Name);
                }
            }
            reader.Close();
        }

        /// <summary>
        /// Returns the value of the node right after the first start tag whose name matches
        /// case-sensitively. For &lt;Recycle&gt;true&lt;/Recycle&gt; that gives "true". A missing
        /// file throws from Read, and nothing here catches it.
        /// </summary>
        public String getValue(String element)
        {
            XmlTextReader reader = new XmlTextReader(execFolder + "HPSFlog.xml");
            reader.XmlResolver = null;
            reader.Read();
            while (reader.Read())
            {
                XmlNodeType nType = reader.NodeType;
                if (nType == XmlNodeType.Element && reader.Name == element)
                {
                    // Moves from the start tag to its child node, normally the text.
                    reader.Read();
                    string value = reader.Value;
                    reader.Close();
                    return value;
                }
            }
            reader.Close();
            // A missing element gives null, which Convert.ToBoolean in initialize reads as false.
            return null;
        }
    }

}
