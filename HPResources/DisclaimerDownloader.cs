/*
 * Brings the local scenario-mode disclaimer files up to the versions listed in a server XML
 * catalog. The caller first runs isDisclaimerUpdateNeeded, which loads the server catalog into
 * serverXml and compares its DiscVersion with the locally recorded version. It then runs
 * loadDisclaimerXml, buildUpdateList and downloadDisclaimers in that order, because each step
 * reads fields the previous one filled, and calling them out of order leaves serverXml or localXml
 * null. The last step fetches, unpacks and deletes one .cab per queued name. The server catalog
 * replaces the local one only when every queued cab is found on disk.
 */
namespace HPResources
{
    using System;
    using System.Collections;
    using System.Diagnostics;
    using System.IO;
    using System.Net;
    using System.Text;
    using System.Xml;

    /// <summary>
    /// Downloads the disclaimers used in scenario mode.
    /// </summary>
    class DisclaimerDownloader
    {
        /// <summary>
        /// Overall catalog version parsed from the server's DiscVersion element by
        /// isDisclaimerUpdateNeeded.
        /// </summary>
        private System.Version serVer;
        private XmlDocument serverXml, localXml;
        /// <summary>
        /// Name and version pairs parsed from the local catalog; it stays empty when that file is
        /// missing or unreadable.
        /// </summary>
        private ArrayList localResources = new ArrayList();
        private ArrayList serverResources = new ArrayList();
        /// <summary>
        /// Names (strings) of disclaimers whose cab must be fetched; buildUpdateList fills it and
        /// downloadDisclaimers consumes it.
        /// </summary>
        private ArrayList updateList = new ArrayList();
        /// <summary>
        /// Gets one entry per queued cab found on disk after its download; only its count is used,
        /// compared against updateList.
        /// </summary>
        private ArrayList verifyList = new ArrayList();
        private string serverLocation;

        #region Constructor

        /// <summary>
        /// Constructor
        /// </summary>
        public DisclaimerDownloader()
        {
            // Built from the configured server, a fixed path, the product family and the release,
            // ending in /GARRIRA; the catalog and every cab are fetched relative to this base.
            this.serverLocation = "http://" + HelperMethods.getACServer() + "/HPApps/OnlineDiag/ActiveCheck/" + HelperMethods.getProductFamily() + "/" + HelperMethods.getGARRIRARelease() + "/GARRIRA";
        }

        #endregion

        #region Internal Methods
        
        /// <summary>
        /// Loads the local disclaimer xml file
        /// </summary>
        internal void loadDisclaimerXml()
        {
            string resLocation = HelperMethods.getMainAppPath() + "Resources\\Disc\\GARRIRA_Disc.xml";
            localXml = new XmlDocument();
            // A null resolver stops Load from fetching external DTDs or entities referenced by the
            // file.
            localXml.XmlResolver = null;
            try
            {
                // A missing or malformed local catalog is ignored: localXml stays an empty
                // document, buildLocalList finds no entries, and every server disclaimer is
                // treated as new.
                localXml.Load(resLocation);
            }
            catch { }
        }

        /// <summary>
        /// Parses the server XML and builds a list of Resources
        /// </summary>
        private void buildServerList()
        {
            // Unlike buildLocalList there is no try here, so an entry without Name or Version, or
            // a version string System.Version cannot parse, throws out to the caller.
            XmlNodeList nodeList = serverXml.SelectNodes("/GARRIRA_Disc/Disclaimer");
            foreach (XmlNode node in nodeList)
            {
                string name = node["Name"].InnerText;
                System.Version version = new System.Version(node["Version"].InnerText);
                Disclaimer d = new Disclaimer(name, version);
                serverResources.Add(d);
            }
        }

        /// <summary>
        /// Parses the local XML and builds a list of Resources
        /// </summary>
        private void buildLocalList()
        {
            try
            {
                // A parse failure stops the loop but keeps the entries added before it, so any
                // later local entries count as absent and are downloaded again.
                XmlNodeList nodeList = localXml.SelectNodes("/GARRIRA_Disc/Disclaimer");
                foreach (XmlNode node in nodeList)
                {
                    string name = node["Name"].InnerText;
                    System.Version version = new System.Version(node["Version"].InnerText);
                    Disclaimer d = new Disclaimer(name, version);
                    localResources.Add(d);
                }
            }
            catch { }
        }

        /// <summary>
        /// Iterates through the local and server resource versions and build the list of resources to update
        /// </summary>
        internal void buildUpdateList()
        {
            buildLocalList();
            buildServerList();

            // Each server entry is matched against the local list by exact, case-sensitive name,
            // and the first match decides.
            for (int i = 0; i < serverResources.Count; i++)
            {
                string serverName = ((Disclaimer)serverResources[i]).Name;
                System.Version serverVer = ((Disclaimer)serverResources[i]).Version;

                // Set to true when a local entry with the same name is found; it stays false for a
                // name that is absent locally.
                bool newResource = false;

                for (int j = 0; j < localResources.Count; j++)
                    if (serverName.Equals(((Disclaimer)localResources[j]).Name))
                    {
                        newResource = true;
                        // System.Version compares field by field, so a server 1.10 beats a local
                        // 1.2 and is queued, while an equal or lower server version is left alone.
                        if (serverVer > ((Disclaimer)localResources[j]).Version)
                        {
                            updateList.Add(serverName);
                        }
                        break;
                    }

                // Names with no local match are queued unconditionally.
                if (!newResource)
                    updateList.Add(serverName);

            }
        }

        /// <summary>
        /// Returns whether an update is needed.
        /// </summary>
        /// <returns></returns>
        internal bool isDisclaimerUpdateNeeded()
        {
            // Locally recorded catalog version; the per-file comparison happens later, in
            // buildUpdateList.
            System.Version locVer = HelperMethods.getDisclaimerVersion();

            string filename = "GARRIRA_Disc.xml";
            string serverPath = this.serverLocation + "/" + filename;

            using (WebClient webClient = new WebClient())
            {
                webClient.Proxy = WebRequest.DefaultWebProxy;
                webClient.Proxy.Credentials = CredentialCache.DefaultCredentials;
                webClient.Encoding = System.Text.Encoding.UTF8;
                // A network or HTTP error here throws to the caller, so Main's catch skips the
                // whole disclaimer update.
                webClient.DownloadString(serverPath);
            }

            serverXml = new XmlDocument();
            serverXml.XmlResolver = null;
            // Load fetches the catalog from the URL to build the document that buildUpdateList and
            // downloadDisclaimers later read and save.
            serverXml.Load(serverPath);

            // If the catalog has no DiscVersion element, SelectSingleNode returns null and this
            // line throws.
            serVer = new System.Version(serverXml.DocumentElement.SelectSingleNode("/GARRIRA_Disc/DiscVersion").InnerText);

            // The comparison is strictly greater: equal versions such as 2.0 and 2.0 return false.
            if (serVer > locVer)
                return true;

            return false;
        }

        /// <summary>
        /// Downloads the disclaimers from the server.
        /// </summary>
        /// <returns></returns>
        internal bool downloadDisclaimers()
        {
            // Download all files from server
            for (int i = 0; i < updateList.Count; i++)
            {
                string name = updateList[i].ToString();
                // The containment check resolves the full path. A name such as ..\x points outside
                // Resources\Disc and is skipped, which also leaves verifyList short, so nothing is
                // unpacked.
                if (!isInsideFolder(HelperMethods.getMainAppPath() + "Resources\\Disc\\", HelperMethods.getMainAppPath() + "Resources\\Disc\\" + name + ".cab"))
                    continue;
                // Success is judged by the cab existing on disk afterwards, not by this call's
                // return value.
                getDisclaimerFromServer(name + ".cab");

                if (File.Exists(HelperMethods.getMainAppPath() + "Resources\\Disc\\" + name+ ".cab"))
                    verifyList.Add("true");
            }

            // If all downloaded successfully, unzip the files and save the xml.
            if (verifyList.Count == updateList.Count)
            {
                // Reached only when every queued cab is present. With 3 queued and 3 found the
                // cabs are unpacked; with 2 of 3, nothing is unpacked and the method returns
                // false.
                for (int i = 0; i < updateList.Count; i++)
                {
                    string name = updateList[i].ToString();
                    // Unpacking must finish before removeZip deletes the cab, which is why
                    // unzipDisclaimer waits for the extractor process.
                    unzipDisclaimer(name);
                    removeZip(name);
                }
                localXml = null;
                // Saving the server catalog as the local one records the new per-file versions, so
                // the next buildUpdateList run sees them as current.
                serverXml.Save(HelperMethods.getMainAppPath() + "Resources\\Disc\\GARRIRA_Disc.xml");
                return true;
            }
            return false;
        }
        
        /// <summary>
        /// Returns whether the given path resolves to a location inside the given folder.
        /// </summary>
        private static bool isInsideFolder(string folder, string path)
        {
            try
            {
                // GetFullPath collapses .. segments so the prefix test sees the real target;
                // invalid path characters throw and end in false.
                string basePath = Path.GetFullPath(folder);
                // The trailing separator stops a sibling folder such as Disc2 from matching the
                // prefix Disc.
                if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
                    basePath += Path.DirectorySeparatorChar;
                return Path.GetFullPath(path).StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Gets the disclaimer from the server.
        /// </summary>
        /// <param name="strFile">Disclaimer name</param>
        /// <returns></returns>
        internal bool getDisclaimerFromServer(string strFile)
        {
            try
            {
                // The cab is saved directly in Resources\Disc under its server name.
                string localPath = HelperMethods.getMainAppPath() + "Resources\\Disc\\" + strFile;
                string serverPath = this.serverLocation + "/" + strFile;

                using (WebClient webClient = new WebClient())
                {
                    webClient.Proxy = WebRequest.DefaultWebProxy;
                    webClient.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    webClient.DownloadFile(serverPath, localPath);
                }
                return true;
            }
            catch (Exception)
            {
                // Any failure, such as an HTTP error or a write error, is reported as false
                // instead of being thrown.
                return false;
            }
        }

        /// <summary>
        /// Unzips the disclaimer.
        /// </summary>
        /// <param name="resName">Disclaimer name</param>
        internal void unzipDisclaimer(string resName)
        {
            string healthPath = HelperMethods.getHealthCheckPath();
            string toolsPath = healthPath + "Tools\\";

            // Quotes keep a path with spaces as one argument; the same quoted string is passed to
            // isFileSigned.
            string file = "\"" + HelperMethods.getMainAppPath() + "Resources\\Disc\\" + resName + ".cab\"";
            string to = "\"" + HelperMethods.getMainAppPath() + "Resources\\Disc\"";
            // -qq suppresses unzip's output, and -d extracts into Resources\Disc.
            string arg = "-qq " + file + " -d " + to;

            // Only a signed cab is extracted; an unsigned one is not unpacked, but
            // downloadDisclaimers still deletes it afterwards.
            if (HelperMethods.isFileSigned(file))
            {
                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                startInfo.Arguments = arg;
                startInfo.FileName = toolsPath + "unzip.exe";
                Process process = new Process();
                process.StartInfo = startInfo;
                process.Start();
                // Waiting keeps extraction ahead of the caller's removeZip call.
                process.WaitForExit();
                process.Close();
            }
        }

        /// <summary>
        /// Deletes the downloaded zip file.
        /// </summary>
        /// <param name="resName">Name of the disclaimer to delete</param>
        internal void removeZip(string resName)
        {
            string filename = HelperMethods.getMainAppPath() + "Resources\\Disc\\" + resName + ".cab";
            // File.Delete does nothing when the file is absent, but it throws if the folder is
            // missing or the file is locked.
            File.Delete(filename);
        }
        #endregion
    }
}
