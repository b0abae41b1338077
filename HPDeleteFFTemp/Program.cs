/*
 * Empties the cache folder of each browser profile under the current user's local application data
 * folder, and skips the whole job while the browser process is running. It reports progress and a
 * result over a subscribed resource communicator channel. Main registers and subscribes first,
 * then starts a one-second timer whose ticks send a rising progress value, runs the deletion, and
 * finally sends a translated success or failure message. The static resultSent and cancelled flags
 * are shared by the timer thread, the deletion walk and the Stop callback. The process-exit
 * handler closes the connection and confirms a stop if one was requested.
 */
namespace HPDeleteFFTemp
{
    using HP.SupportFramework.Communicator.ResourceComm;
    using Microsoft.Win32;
    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Reflection;
    using System.Security.Principal;
    using System.Threading;
    using System.Timers;
    using System.Xml;

    internal static class Program
    {
        private const string SUCCESS = "success";
        private const string FAILURE = "failure";
        /// <summary>
        /// Starts at 10 and rises by 5 per tick; the value 100 is turned back into 50 before it can
        /// be sent, so after 10, 15, …, 95 the ticks repeat 50 to 95 until the result goes out.
        /// </summary>
        public static int progress = 10;
        public static bool resultSent = false;
        public static bool cancelled = false;
        // A progress tick and the result are sent one at a time.
        private static readonly object sendLock = new object();
        private static IResourceCommunicator contract;
        private static ResourcePublisher publisher;

        [STAThread]
        private static void Main(string[] args)
        {

            try
            {
                // Registered before anything else so that every later Environment.Exit, including
                // the one in cancel(), runs the handler that closes the publisher connection.
                AppDomain.CurrentDomain.ProcessExit += CurrentDomain_ProcessExit;

                initializeCommunication("HPDeleteFFTemp");
                // The timer must start after initializeCommunication because each tick uses
                // contract.
                initializeTimer();
                int exitCode = deleteTempInternetFirefox();
                // When a Stop arrived, cancel() exits with code 0 here, so no result is sent and
                // the exit handler confirms the stop instead.
                if (cancelled) { cancel(); }
                sendResult(exitCode);
                // The exit code matches the result: 0 when the profiles were walked, -1 when the
                // browser was running or listing failed.
                Environment.Exit(exitCode);
            }
            catch
            {
                // Any failure in setup or sending ends the process with -1 and no result.
                Environment.Exit(-1);
            }
        }

        /// <summary>
        /// Returns 0 after walking every profile, even when some files could not be deleted or a
        /// stop cut the walk short. Returns -1 when the browser is running or listing the profiles
        /// throws, as when the Profiles folder does not exist.
        /// </summary>
        public static int deleteTempInternetFirefox()
        {
            try
            {
                //checks if firefox is running before proceeding with deletion
                if (!isProcessRunning("firefox"))
                {

                    // If the value cannot be read the helper returns null, and the concatenation
                    // below treats null as an empty string.
                    string path = readRegistryValueHKCU("Volatile Environment", "LOCALAPPDATA");

                    string usrPath = path + @"\Mozilla\Firefox\Profiles\";

                    DirectoryInfo directoryInfo = new DirectoryInfo(usrPath);

                    // Only a Cache subfolder directly inside each profile folder is emptied; other
                    // profile data is left alone.
                    foreach (DirectoryInfo dir in directoryInfo.GetDirectories())
                    {
                        if (Directory.Exists(usrPath + dir.Name + @"\Cache"))
                        {
                            emptyFolder(new DirectoryInfo(usrPath + dir.Name + @"\Cache"));
                        }
                    }
                    return 0;
                }
                else
                {
                    return -1;
                }
            }
            catch
            {
                return -1;
            }
        }

        /// <summary>
        /// Reports false when the process list cannot be read, so the deletion then goes ahead.
        /// </summary>
        private static bool isProcessRunning(string processName)
        {
            Process[] processes;

            try
            {
                processes = Process.GetProcessesByName(processName);
            }
            catch
            {
                return false;
            }

            if (processes.Length > 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Deletes files first, then recurses into subfolders, leaving the folder tree itself in
        /// place. A stop is checked before each file and folder and ends the walk early, and a
        /// listing error silently ends that folder.
        /// </summary>
        private static void emptyFolder(DirectoryInfo directoryInfo)
        {
            try
            {
                foreach (FileInfo file in directoryInfo.GetFiles())
                {
                    if (cancelled) { return; }
                    try
                    {
                        file.Delete();
                    }
                    catch (Exception)
                    {
                        //skip file if it cannot be deleted
                    }
                }
                foreach (DirectoryInfo subfolder in directoryInfo.GetDirectories())
                {
                    if (cancelled) { return; }
                    emptyFolder(subfolder);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// CreateSubKey opens the key, creating it if absent. A missing value makes GetValue return
        /// null, whose ToString throws, so the method then returns null.
        /// </summary>
        private static string readRegistryValueHKCU(string key, string value)
        {
            try
            {
                RegistryKey regKey = Registry.CurrentUser.CreateSubKey(key);
                return regKey.GetValue(value).ToString();
            }
            catch (Exception)
            {
                return null;
            }
        }

        private static string getResultMessage(int exitCode)
        {
            if (exitCode == 0) { return getTranslatedMessage(SUCCESS); }
            else { return getTranslatedMessage(FAILURE); }
        }

        /// <summary>
        /// Looks up messages/&lt;lang&gt;/&lt;type&gt; in the embedded XML and falls back to the
        /// en-US node, so a language absent from the XML yields the en-US text. If the resource,
        /// the XML or both nodes are missing, it returns a fixed English error text.
        /// </summary>
        private static string getTranslatedMessage(string type)
        {
            string currentLang = getLanguage();
            string resultMessage = "";
            try
            {
                Stream messageXmlstream = Assembly.GetExecutingAssembly().GetManifestResourceStream("HPDeleteFFTemp.logMessages.xml");
                XmlDocument logMessages = new XmlDocument();
                StreamReader reader = new StreamReader(messageXmlstream);
                logMessages.LoadXml(reader.ReadToEnd());
                reader.Close();
                XmlNode selectedMessageNode = logMessages.SelectSingleNode("messages/" + currentLang + "/" + type);
                XmlNode defaultMessageNode = logMessages.SelectSingleNode("messages/en-US/" + type);
                resultMessage = (selectedMessageNode != null) ? selectedMessageNode.InnerText : defaultMessageNode.InnerText;
            }
            catch
            {
                resultMessage = "Error retrieving results.";
            }
            return resultMessage;
        }

        private static string getLanguage()
        {
            try
            {
                // When set64BitPath finds the Wow6432Node branch, the path becomes
                // Software\Wow6432Node\ followed by the rest.
                RegistryKey HPHCKey = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\HPHC");
                Object o = HPHCKey.GetValue("Lang");
                // A missing value gives en-US too.
                return (string)o ?? "en-US";
            }
            catch
            {
                // Also reached when the key is missing, since HPHCKey is then null.
                return "en-US";
            }
        }

        /// <summary>
        /// Chooses the registry layout by whether the product key exists under Wow6432Node, not by
        /// asking the OS; any error counts as the 32-bit layout.
        /// </summary>
        private static string set64BitPath()
        {
            try
            {
                if (Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport") != null)
                {
                    //64 bit OS
                    return @"Wow6432Node\";
                }
                else
                {
                    //32 bit OS
                    return "";
                }
            }
            catch
            {
                //32 bit OS
                return "";
            }

        }
        /// <summary>
        /// Exits with code 0 on a requested stop; the ProcessExit handler then calls StopComplete.
        /// </summary>
        internal static void cancel()
        {
            Environment.Exit(0);
        }

        public static void CurrentDomain_ProcessExit(object sender, EventArgs e)
        {
            try
            {
                // StopComplete is sent only for a stop, and before the connection is closed;
                // exceptions are ignored as the process is ending.
                if (cancelled) { contract.StopComplete(); }
                publisher.closeConnection();
            }
            catch (Exception) { }
        }

        /// <summary>
        /// The timer is never stopped; it keeps ticking until Environment.Exit ends the process.
        /// </summary>
        private static void initializeTimer()
        {
            System.Timers.Timer progressTimer = new System.Timers.Timer();
            progressTimer.Interval = 1000;
            progressTimer.AutoReset = true;
            progressTimer.Elapsed += new System.Timers.ElapsedEventHandler(timComplete_Elapsed);
            progressTimer.Start();
        }

        private static void timComplete_Elapsed(object sender, ElapsedEventArgs e)
        {
            lock (sendLock)
            {
                if (!resultSent)
                {
                    // Ticks run on thread-pool threads, so the check and the send happen under
                    // sendLock.
                    contract.SendProgress(progress);
                    progress += 5;
                    if (progress == 100) { progress = 50; }
                }
            }
        }

        private static void sendResult(int resultCode)
        {
            // Set before the result is built, once a tick that is sending has finished, so no
            // progress follows the result.
            lock (sendLock) { resultSent = true; }
            ResourceCommunicator.ResourceResult result = new ResourceCommunicator.ResourceResult();
            result.ReturnCode = resultCode;
            // WarrantyID is left empty, and the return type follows the code: SUCCESS for 0, ERROR
            // for anything else.
            result.WarrantyID = "";
            if (resultCode == 0)
            { result.ReturnType = ResourceCommunicator.ResourceResult.MessageType.SUCCESS; }
            else
            { result.ReturnType = ResourceCommunicator.ResourceResult.MessageType.ERROR; }
            result.ReturnMessage = getResultMessage(resultCode);

            // Sent even when the deletion returned -1; only a stop skips this call, because
            // cancel() exits first.
            contract.SendResult(result);
        }

        private static void initializeCommunication(string resourceName)
        {
            publisher = new ResourcePublisher();
            // Callbacks from the channel, such as Stop, are handled by a ResourceCommunication
            // instance.
            System.ServiceModel.InstanceContext context = new System.ServiceModel.InstanceContext(new ResourceCommunication());
            contract = publisher.RegisterGARRIRAClient(resourceName, context);
            // Subscribing registers for those callbacks; contract is later used by the timer,
            // sendResult and the exit handler.
            contract.Subscribe();
        }
    }


    /// <summary>
    /// Receives channel callbacks; Stop only sets flags and leaves exiting to Main.
    /// </summary>
    public class ResourceCommunication : IResourceCommunicatorCallback
    {
        public void Stop()
        {
            // Setting resultSent first keeps the progress timer from sending more progress once a
            // stop is requested, and cancelled stops the deletion, makes Main call cancel() and
            // tells the exit handler to confirm the stop.
            Program.resultSent = true; Program.cancelled = true;
        }
    }
}
