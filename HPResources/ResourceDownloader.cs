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
    /// Downloads resources related to GARRIRA
    /// </summary>
    class ResourceDownloader
    {
        System.Version serVer;
        XmlDocument serverXml, localXml;
        ArrayList localResources = new ArrayList();
        ArrayList serverResources = new ArrayList();
        ArrayList updateList = new ArrayList();
        ArrayList verifyList = new ArrayList();
        string serverLocation;

        #region Constructor

        /// <summary>
        /// Constructor
        /// </summary>
        public ResourceDownloader()
        {
            this.serverLocation = "http://" + HelperMethods.getACServer() + "/HPApps/OnlineDiag/ActiveCheck/" + HelperMethods.getProductFamily() + "/" + HelperMethods.getGARRIRARelease() + "/GARRIRA";
        }

        #endregion


        #region Public Member

        /// <summary>
        /// Returns a value which indicates whether all files have been downloaded successfully.
        /// </summary>
        /// <returns></returns>
        public bool downloadedSuccessfully()
        {
            return verifyList.Count == updateList.Count;
        }

        #endregion


        #region Internal Methods

        /// <summary>
        /// Given a list of resources, this method downloads the resources to the local resource folder, and updates the GARRIRA_Resources.xml file.
        /// </summary>
        /// <returns></returns>
        internal bool downloadResources()
        {
            // Download all files from server
            for (int i = 0; i < updateList.Count; i++)
            {
                string name = updateList[i].ToString();
                if (!isInsideFolder(HelperMethods.getMainAppPath() + "Resources\\", HelperMethods.getMainAppPath() + "Resources\\" + name + ".cab"))
                    continue;
                getResourceFromServer(name + ".cab");
                if (File.Exists(HelperMethods.getMainAppPath() + "Resources\\" + name + ".cab"))
                    verifyList.Add("true");
            }

            // If all downloaded successfully, unzip the files and save the xml.
            if (verifyList.Count == updateList.Count)
            {
                for (int i = 0; i < updateList.Count; i++)
                {
                    string name = updateList[i].ToString();
                    unzipResource(name);
                    removeZip(name);
                }
                localXml = null;
                serverXml.Save(HelperMethods.getMainAppPath() + "Resources\\GARRIRA_Resources.xml");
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
                string basePath = Path.GetFullPath(folder);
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
        /// Downloads the GARRIRA_Config.ini file from the server and saves it locally.
        /// This file should be downloaded every time
        /// </summary>
        internal void downloadConfig()
        {
            try
            {
                string localPath = HelperMethods.getMainAppPath() + "Resources\\GARRIRA_Config.cab";
                string serverPath = this.serverLocation + "/GARRIRA_Config.cab";

                using (WebClient webClient = new WebClient())
                {
                    webClient.Proxy = WebRequest.DefaultWebProxy;
                    webClient.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    webClient.DownloadFile(serverPath, localPath);
                }

                unzipResource("GARRIRA_Config");
                removeZip("GARRIRA_Config");

                if (downloadedSuccessfully())
                    HelperMethods.setResourceVersion(serVer.ToString());

                // Set Session to reload on next GARRIRA launch.
                HelperMethods.setReload();
            }
            catch (Exception){
                // Do Nothing.  Application will use locally saved config file to launch.
                // Check connectivity and make sure there is access to download the file.
            }
        }

        /// <summary>
        /// Iterates through the local and server resource versions and build the list of resources to update
        /// </summary>
        internal void buildUpdateList()
        {
            buildLocalList();
            buildServerList();

            for (int i = 0; i < serverResources.Count; i++)
            {
                string serverName = ((Resource)serverResources[i]).Name;
                System.Version serverVer = ((Resource)serverResources[i]).Version;

                bool newResource = false;

                for (int j = 0; j < localResources.Count; j++)
                    if (serverName.Equals(((Resource)localResources[j]).Name))
                    {
                        newResource = true;
                        if (serverVer > ((Resource)localResources[j]).Version)
                        {
                            updateList.Add(serverName);
                        }
                        break;
                    }

                if (!newResource)
                    updateList.Add(serverName);

            }
        }

        /// <summary>
        /// Parses the server XML and builds a list of Resources
        /// </summary>
        private void buildServerList()
        {
            XmlNodeList nodeList = serverXml.SelectNodes("/GARRIRA_Resources/Resource");
            foreach (XmlNode node in nodeList)
            {
                string name = node["Name"].InnerText;
                System.Version version = new System.Version(node["Version"].InnerText);
                serverResources.Add(new Resource(name, version));
            }
        }

        /// <summary>
        /// Parses the local XML and builds a list of Resources
        /// </summary>
        private void buildLocalList()
        {
            try
            {
                XmlNodeList nodeList = localXml.SelectNodes("/GARRIRA_Resources/Resource");
                foreach (XmlNode node in nodeList)
                {
                    string name = node["Name"].InnerText;
                    System.Version version = new System.Version(node["Version"].InnerText);
                    localResources.Add(new Resource(name, version));
                }
            }
            catch { 
            }
        }

        /// <summary>
        /// Loads the local XML file.
        /// </summary>
        internal void loadLocalXml()
        {
            string resLocation = HelperMethods.getMainAppPath() + "Resources\\GARRIRA_Resources.xml";
            localXml = new XmlDocument();
            localXml.XmlResolver = null;
            try
            {
                localXml.Load(resLocation);
            }
            catch { }
        }

        /// <summary>
        /// Downloads the given file from the same directory on the server.
        /// </summary>
        /// <param name="strFile">File to download</param>
        /// <returns>Whether the file was downloaded successfully</returns>
        internal bool getResourceFromServer(string strFile)
        {
            try
            {
                string localPath = HelperMethods.getMainAppPath() + "Resources\\" + strFile;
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
                return false;
            }
        }

        /// <summary>
        /// Returns which indicates whether an update is needed.
        /// </summary>
        /// <returns>Whether an update is needed</returns>
        internal bool isResourceUpdateNeeded()
        {
            System.Version locVer = HelperMethods.getResourceVersion();

            string filename = "GARRIRA_Resources.xml";
            string serverPath = this.serverLocation + "/" + filename;

            using (WebClient webClient = new WebClient())
            {
                webClient.Proxy = WebRequest.DefaultWebProxy;
                webClient.Proxy.Credentials = CredentialCache.DefaultCredentials;
                webClient.Encoding = System.Text.Encoding.UTF8;
                webClient.DownloadString(serverPath);
            }

            serverXml = new XmlDocument();
            serverXml.XmlResolver = null;
            serverXml.Load(serverPath);

            serVer = new System.Version(serverXml.DocumentElement.SelectSingleNode("/GARRIRA_Resources/ResourceVersion").InnerText);

            if (serVer > locVer)
                return true;

            return false;
        }

        /// <summary>
        /// Unzips the resource with the given name.
        /// </summary>
        /// <param name="resName">Resource to unzip</param>
        internal void unzipResource(string resName)
        {
            string healthPath = HelperMethods.getHealthCheckPath();
            string toolsPath = healthPath + "Tools\\";

            string file = "\"" + HelperMethods.getMainAppPath() + "Resources\\" + resName + ".cab\"";
            string to = "\"" + HelperMethods.getMainAppPath() + "Resources\"";
            string arg = "-qq " + file + " -d " + to;

            if (HelperMethods.isFileSigned(file))
            {
                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                startInfo.Arguments = arg;
                startInfo.FileName = toolsPath + "unzip.exe";
                Process process = new Process();
                process.StartInfo = startInfo;
                process.Start();
                process.WaitForExit();
                process.Close();
            }
        }

        /// <summary>
        /// Deletes the downloaded Zip file
        /// </summary>
        /// <param name="resName">Name of the resource</param>
        internal void removeZip(string resName)
        {
            string filename = HelperMethods.getMainAppPath() + "Resources\\" + resName + ".cab";
            File.Delete(filename);
        }

        /// <summary>
        /// Downloads the translation files from the server.
        /// </summary>
        /// <returns></returns>
        internal bool downloadTranslations()
        {
            ArrayList locales = HelperMethods.getSupportedLanguages();

            try
            {
                for (int i = 0; i < locales.Count; i++)
                {
                    string locale = locales[i].ToString();
                    string localPath = HelperMethods.getMainAppPath() + "Resources\\Translations\\" + locale + "\\localize_" + locale + ".cab";
                    string serverPath = this.serverLocation + "/Translations/" + locales[i] + "/localize_" + locales[i] + ".cab";
                    using (WebClient webClient = new WebClient())
                    {
                        webClient.Proxy = WebRequest.DefaultWebProxy;
                        webClient.Proxy.Credentials = CredentialCache.DefaultCredentials;
                        webClient.DownloadFile(serverPath, localPath);
                    }
                    
                    unzipTranslation(locale);
                    removeTranslationZip(locale);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Unzips the translation file
        /// </summary>
        /// <param name="locale">Locale where the file resides</param>
        internal void unzipTranslation(string locale)
        {
            string healthPath = HelperMethods.getHealthCheckPath();
            string toolsPath = healthPath + "Tools\\";

            string file = "\"" + HelperMethods.getMainAppPath() + "Resources\\Translations\\" + locale + "\\localize_" + locale + ".cab\"";
            string to = "\"" + HelperMethods.getMainAppPath() + "Resources\\Translations\\" + locale + "\"";
            string arg = "-qq " + file + " -d " + to;

            if (HelperMethods.isFileSigned(file))
            {
                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                startInfo.Arguments = arg;
                startInfo.FileName = toolsPath + "unzip.exe";
                Process process = new Process();
                process.StartInfo = startInfo;
                process.Start();
                process.WaitForExit();
                process.Close();
            }
        }

        /// <summary>
        /// Deletes the downloaded Zip translation file
        /// </summary>
        /// <param name="locale"></param>
        internal void removeTranslationZip(string locale)
        {
            string filepath = HelperMethods.getMainAppPath() + "Resources\\Translations\\" + locale + "\\localize_" + locale + ".cab";
            File.Delete(filepath);
        }

        /// <summary>
        /// Runs Resource.exe
        /// </summary>
        internal void runResourceEXE()
        {
            try
            {
                string file = HelperMethods.getMainAppPath() + "Resources\\Resource.exe";
                HelperMethods.runProcess(file, "");
            }
            catch
            {
            }
        }
        
        #endregion
    }
}
