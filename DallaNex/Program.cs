using HP.SupportFramework.Communicator.ResourceComm;
using Microsoft.Win32;
using System;
using System.IO;
using System.Reflection;
using System.ServiceModel;
using System.Timers;
using System.Xml;
using ResourceResult = HP.SupportFramework.Communicator.ResourceComm.ResourceCommunicator.ResourceResult;

namespace DallaNex
{
    static class Program
    {
        public static int progress = 0;
        public static bool resultSent = false;
        public static bool cancelled = false;
        // A progress tick and the result are sent one at a time.
        private static readonly object sendLock = new object();
        private static IResourceCommunicator contract;
        private static ResourcePublisher publisher;
        private const string SUCCESS = "success";
        private const string FAILURE = "failure";

        [STAThread]
        static void Main(string[] args)
        {
            try
            {
                // Registered first so that every Environment.Exit path, including cancel(), closes
                // the publisher connection and, after a stop request, confirms it.
                AppDomain.CurrentDomain.ProcessExit += new EventHandler(CurrentDomain_ProcessExit);
                initializeCommunication("DallaNex");
                initializeTimer();
                int exitCode = deleteTemp();
                if (cancelled)
                    cancel();
                sendResult(exitCode);
                Environment.Exit(exitCode);
            }
            catch
            {
                // A failure during setup exits with -1 without sending a result.
                Environment.Exit(-1);
            }
        }

        ///<summary>deletes the files in the temp directory and its subfolders. Any files in use are simply not deleted.</summary>
        public static int deleteTemp()
        {
            try
            {
                string path = System.IO.Path.GetTempPath();
                //empty the folder and its child directories
                DirectoryInfo directoryInfo = new DirectoryInfo(path);
                emptyFolder(directoryInfo);
            }
            catch (Exception) { return -1; }

            return 0;
        }

        ///<summary> Adapted from http://msdn.microsoft.com/en-us/library/bb762914.aspx </summary>
        private static void emptyFolder(DirectoryInfo directoryInfo)
        {
            try
            {
                foreach (FileInfo file in directoryInfo.GetFiles())
                {
                    if (cancelled)
                        return;
                    // Each file is tried separately, so a locked or protected file is skipped
                    // without stopping the rest.
                    try
                    {
                        file.Delete();
                    }
                    catch (Exception) { }
                }
                // Only files are deleted; the subfolders themselves are emptied but left in place.
                foreach (DirectoryInfo subfolder in directoryInfo.GetDirectories())
                {
                    if (cancelled)
                        return;
                    emptyFolder(subfolder);
                }
            }
            catch { }
        }

        private static string getResultMessage(int exitCode)
        {
            if (exitCode == 0)
            {
                return getTranslatedMessage(SUCCESS);
            }
            return getTranslatedMessage(FAILURE);
        }

        ///<summary> Gets a translated message for RSD's progress/result messages </summary>
        private static string getTranslatedMessage(string type)
        {
            string language = getLanguage();
            string message = "";
            try
            {
                System.IO.Stream configStream = Assembly.GetExecutingAssembly().GetManifestResourceStream("DallaNex.logMessages.xml");
                XmlDocument xdoc = new XmlDocument();
                StreamReader sr = new StreamReader(configStream);
                xdoc.LoadXml(sr.ReadToEnd());
                sr.Close();

                /* XPath is case sensitive - the cultures in the XML should match the manifest define in logMessages.xml */
                XmlNode languageNode = xdoc.SelectSingleNode("messages/" + language + "/" + type);
                XmlNode defaultNode = xdoc.SelectSingleNode("messages/en-US/" + type);
                // A missing culture falls back to en-US. If en-US also lacks the key, the null
                // dereference is caught below and the generic text is returned.
                message = languageNode != null ? languageNode.InnerText : defaultNode.InnerText;
            }
            catch { message = "Error retrieving results."; }

            return message;
        }

        private static string getLanguage()
        {
            try
            {
                RegistryKey HPHCKey = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC");
                object val = HPHCKey.GetValue("Lang");
                HPHCKey.Close();
                // A missing key makes HPHCKey null, and a non-string value fails the cast; both
                // cases are caught and give en-US, as a missing value does.
                return (string)val ?? "en-US";
            }
            catch { return "en-US";}
        }

        ///<summary> Used to access HKEY_LOCAL_MACHINE\SOFTWARE\MellaDor\HPActiveSupport on all platforms </summary>
        private static string set64BitPath()
        {
            try
            {
                // The Wow6432Node path is used only if that subkey exists; otherwise the plain
                // SOFTWARE path is read.
                RegistryKey wow = Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node\\MellaDor\\HPActiveSupport");
                if (wow != null)
                {
                    wow.Close();
                    return "Wow6432Node\\";
                }
                return "";
            }
            catch { return ""; }
        }

        internal static void cancel()
        {
            Environment.Exit(0);
        }

        public static void CurrentDomain_ProcessExit(object sender, EventArgs e)
        {
            try
            {
                // StopComplete goes only to a stop request; a normal exit has already reported
                // through SendResult.
                if (cancelled)
                    contract.StopComplete();

                publisher.closeConnection();
            }
            catch (Exception) { }
        }

        private static void initializeTimer()
        {
            System.Timers.Timer timer = new System.Timers.Timer();
            timer.Interval = 1000;
            timer.AutoReset = true;
            timer.Elapsed += new System.Timers.ElapsedEventHandler(timComplete_Elapsed);
            timer.Start();
        }

        private static void timComplete_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Each one-second tick reports 0, 10, …, 90, then wraps to 50, 60, …, 90 and repeats
            // until a result is sent or a stop is requested.
            lock (sendLock)
            {
                if (!resultSent)
                {
                    contract.SendProgress(progress);
                    progress += 10;

                    //if we have run through the loop once, reset the progress to 50%
                    if (progress == 100)
                        progress = 50;
                }
            }
        }

        private static void sendResult(int resultCode)
        {
            // This is set before the result is built, once a tick that is sending has finished,
            // so the timer sends no progress after the result.
            lock (sendLock) { resultSent = true; }
            ResourceResult resResult = new ResourceResult();
            resResult.ReturnCode = resultCode;
            resResult.WarrantyID = "";

            if (resultCode == 0)
                resResult.ReturnType = ResourceResult.MessageType.Success;
            else
                resResult.ReturnType = ResourceResult.MessageType.Error;

            resResult.ReturnMessage = getResultMessage(resultCode);
            contract.SendResult(resResult);
        }

        private static void initializeCommunication(string resourceName)
        {
            publisher = new ResourcePublisher();
            InstanceContext ctx = new InstanceContext(new ResourceCommunication());
            contract = publisher.RegisterGARRIRAClient(resourceName, ctx);
            contract.Subscribe();
        }
    }
    public class ResourceCommunication : IResourceCommunicatorCallback
    {
        public void Stop()
        {
            // resultSent stops the timer from sending further progress, and cancelled makes the
            // exit handler call StopComplete before it closes the connection.
            Program.resultSent = true;
            Program.cancelled = true;
            // The deletion then stops and Main calls cancel(), which exits with code 0, so a
            // stopped run ends the same way as a successful one and no result is sent.
        }
    }
}
