using System;
using System.IO;
using System.Net;
using System.Diagnostics;
using System.Xml;
using System.Collections;

namespace HPResources
{
    /// <summary>
    /// This class is used to download the warranty utility.
    /// </summary>
    class WarrantyDownloader
    {
        private ArrayList localResources = new ArrayList();
        private ArrayList serverResources = new ArrayList();
        private ArrayList updateList = new ArrayList();
        private ArrayList verifyList = new ArrayList();
        private Version serVer;
        private XmlDocument serverXml, localXml;
        private string serverLocation;

        public WarrantyDownloader()
        {
            serverLocation = "http://" + HelperMethods.getACServer() + "/HPApps/OnlineDiag/ActiveCheck/" + HelperMethods.getProductFamily() + "/" + HelperMethods.getGARRIRARelease() + "/GARRIRA";
        }

        /// <summary>
        /// Checks to see if the local Warranty version is up to date.
        /// </summary>
        /// <returns>False if local version is up to date.
        /// True if local version is out of date.</returns>
        internal bool isWarrantyUpdateNeeded()
        {
            Version localVersion = HelperMethods.getWarrantyVersion();
            string serverXmlName = "GARRIRA_Warranty.xml";
            string serverXmlLoc = serverLocation+"/"+serverXmlName;
            using (WebClient loWebClient = new WebClient())
            {
                loWebClient.Proxy = WebRequest.DefaultWebProxy;
                loWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials;
                loWebClient.Encoding = System.Text.Encoding.UTF8;

                loWebClient.DownloadString(serverXmlLoc);
            }

            serverXml = new XmlDocument();
            serverXml.Load(serverXmlLoc);
            serVer = new Version(serverXml.DocumentElement.SelectSingleNode("/GARRIRA_Warranty/WarrantyVersion").InnerText);

            if (serVer > localVersion)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Downloads the new version of the warranty utility from the server.
        /// </summary>
        internal void downloadWarranty()
        {
            try
            {
                string fileLoc = HelperMethods.getMainAppPath() + "\\Warranty\\BRIVAZA.cab";
                string serverWarrantyFileLoc = serverLocation+"/BRIVAZA.cab";
                using (WebClient loWebClient = new WebClient())
                {
                    loWebClient.Proxy = WebRequest.DefaultWebProxy;
                    loWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    loWebClient.DownloadFile(serverWarrantyFileLoc, fileLoc);
                    bool unzipped = unzipCab(fileLoc);
                    removeZip(fileLoc);
                    if (unzipped)
                        HelperMethods.setWarrantyVersion(serVer.ToString());
                }
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Unzips the cab file using the unzip.exe tool.
        /// </summary>
        /// <param name="path">Full path to the cab file.</param>
        /// <returns>False when the cab is not signed and nothing was unpacked.</returns>
        internal bool unzipCab(string path)
        {
            string garriraPath = HelperMethods.getHealthCheckPath();
            // execute unzip.exe tool
            string toolsDir = garriraPath + @"Tools\";
            string outputLocation = "\"" + path.Substring(0, path.LastIndexOf(@"\")) + "\"";
            string args = "-qq \"" + path + "\" -d " + outputLocation;
            //before we unzip the cab, validate digital signature before running as admin
            if (HelperMethods.isFileSigned("\"" + path + "\""))
            {
                ProcessStartInfo processInfo = new ProcessStartInfo();
                processInfo.WindowStyle = ProcessWindowStyle.Hidden;
                processInfo.Arguments = args;
                processInfo.FileName = toolsDir + "unzip.exe";

                Process process = new Process();
                process.StartInfo = processInfo;
                process.Start();
                process.WaitForExit();
                process.Close();
                return true;
            }
            return false;
        }

        /// <summary>
        /// Removes the warranty cab file after it has been unzipped.
        /// </summary>
        /// <param name="path">Full path to the cab file.</param>
        internal void removeZip(string path)
        {
            File.Delete(path);
        }

    }


}
