/*
 * Updates help content packaged as cabs, plus their images, scripts and the homepage and
 * escalation pages, from a server catalog kept under /HAS. The caller runs isLearnUpdateNeeded to
 * load serverXml and compare its HASVersion with the locally stored one, then runs loadLearnXml,
 * buildUpdateList and downloadResources in that order, since each step reads fields the previous
 * one filled. For each queued Resource, getH1SFromServer closes HelpPane and either downloads one
 * script cab or one cab per supported language into the Windows Help\OEM folders, falling back to
 * en-US when a locale fails. Each cab is unpacked next to itself and then deleted. Afterwards the
 * new HAS version is recorded, and the server catalog replaces the local one and is copied into
 * the scripts folder.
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
    /// Downloads the .h1s files specified in the GARRIRA_H1S.xml located on the server in the same parent directory as GARRIRA
    /// </summary>
    class LearnDownloader
    {
        /// <summary>
        /// HASVersion from the server catalog. isLearnUpdateNeeded sets it, and downloadResources
        /// stores it as the local version at the end, so downloadResources needs
        /// isLearnUpdateNeeded to run first.
        /// </summary>
        System.Version serVer;
        XmlDocument serverXml, localXml;
        /// <summary>
        /// Local and server entries, including any Homepage and Escalation entries that addHomepage
        /// and addEscalation append.
        /// </summary>
        ArrayList localResources = new ArrayList();
        ArrayList serverResources = new ArrayList();
        /// <summary>
        /// Holds whole Resource objects rather than names, because getH1SFromServer needs IsScript
        /// and the custom info, and downloadResources needs GARRIRAImage.
        /// </summary>
        ArrayList updateList = new ArrayList();
        ArrayList verifyList = new ArrayList();
        string serverLocation;

        #region Constructor

        /// <summary>
        /// Constructor
        /// </summary>
        public LearnDownloader()
        {
            // Same base URL pattern as the other downloaders; help content lives under /HAS below
            // it and images under /images.
            this.serverLocation = "http://" + HelperMethods.getACServer() + "/HPApps/OnlineDiag/ActiveCheck/" + HelperMethods.getProductFamily() + "/" + HelperMethods.getGARRIRARelease() + "/GARRIRA";
        }

        #endregion

        #region Internal Methods

        /// <summary>
        /// Loads the local XML
        /// </summary>
        internal void loadLearnXml()
        {
            string resLocation = HelperMethods.getMainAppPath() + "Resources\\GARRIRA_H1S.xml";
            localXml = new XmlDocument();
            // A null resolver stops Load from fetching external DTDs or entities.
            localXml.XmlResolver = null;
            try
            {
                // With no readable local catalog the document stays empty, every server resource
                // counts as new, and addHomepage and addEscalation add no local entries.
                localXml.Load(resLocation);
            }
            catch { }
        }

        /// <summary>
        /// Parses the server XML and builds a list of Resources
        /// </summary>
        private void buildServerList()
        {
            XmlNodeList nodeList = serverXml.SelectNodes("/GARRIRA_H1S/Resource");
            foreach (XmlNode node in nodeList)
            {
                string name = node["Name"].InnerText;
                System.Version version = new System.Version(node["Version"].InnerText);
                Resource r = new Resource(name, version);
                // Optional elements: a missing GARRIRAImage becomes an empty string, and a missing
                // Script means the resource is not a script.
                r.GARRIRAImage = node["GARRIRAImage"] != null ? node["GARRIRAImage"].InnerText : "";
                // Script is parsed as an integer and then converted, so 0 gives false and any
                // non-zero value such as 1 gives true. Text such as true throws, and with no try
                // here the exception reaches the caller.
                r.IsScript = node["Script"] != null ? Convert.ToBoolean(Convert.ToInt32(node["Script"].InnerText)) : false;
                serverResources.Add(r);
            }
        }

        /// <summary>
        /// Parses the local XML and builds a list of Resources
        /// </summary>
        private void buildLocalList()
        {
            try
            {
                // A failure keeps the entries parsed before it, so any later local resources are
                // treated as new.
                XmlNodeList nodeList = localXml.SelectNodes("/GARRIRA_H1S/Resource");
                foreach (XmlNode node in nodeList)
                {
                    string name = node["Name"].InnerText;
                    System.Version version = new System.Version(node["Version"].InnerText);
                    Resource r = new Resource(name, version);
                    r.GARRIRAImage = node["GARRIRAImage"] != null ? node["GARRIRAImage"].InnerText : "";
                    r.IsScript = node["Script"] != null ? Convert.ToBoolean(Convert.ToInt32(node["Script"].InnerText)) : false;
                    localResources.Add(r);
                }
            }
            catch { }
        }

        /// <summary>
        /// Iterates through the local and server resource versions and build the list of resources to update
        /// </summary>
        internal void buildUpdateList()
        {
            // The plain resource lists are filled first; the homepage and escalation entries are
            // then appended to both lists so they go through the same name and version comparison.
            buildLocalList();
            buildServerList();
            addHomepage();
            addEscalation();

            // Each server entry is matched by exact, case-sensitive name, and the first local
            // match decides.
            for (int i = 0; i < serverResources.Count; i++)
            {
                string serverName = ((Resource)serverResources[i]).Name;
                System.Version serverVer = ((Resource)serverResources[i]).Version;

                // Set to true when a local entry with the same name exists; it stays false
                // otherwise.
                bool newResource = false;

                for (int j = 0; j < localResources.Count; j++)
                    if (serverName.Equals(((Resource)localResources[j]).Name))
                    {
                        newResource = true;
                        // Versions compare field by field, so a server 3.10 beats a local 3.9 and
                        // the Resource is queued.
                        if (serverVer > ((Resource)localResources[j]).Version)
                        {
                            updateList.Add(serverResources[i]);
                        }
                        break;
                    }

                // Resources with no local match are queued unconditionally.
                if (!newResource)
                    updateList.Add(serverResources[i]);
            }
        }

        /// <summary>
        /// Downloads the given file for every supported language
        /// </summary>
        /// <param name="strFile">Name of the file to download.</param>
        /// <returns></returns>
        internal bool getH1SFromServer(string strFile, Resource res)
        {
            #region Close Help Pane
            //Close helppane if it is running.
            bool helpPaneClosed = closeHelpPane();
            // If HelpPane cannot be killed, this resource is skipped and false is returned, so it
            // adds nothing to isH1SDeleted in downloadResources.
            if (helpPaneClosed == false)
                return false;
            #endregion

            bool retVal = false;
            string strRoot = "";
            string strFileExt = "";
            string strFilePath = "";
            string strUrl = "";
            // One download is attempted per locale name in this list.
            ArrayList locales = HelperMethods.getSupportedLanguages();

            // Script resources go to one language-neutral folder; retVal stays false on this path
            // because downloadScript returns nothing.
            if (res.IsScript)
            {
                downloadScript(strFile);
            }
            else
            {
                #region Resources
                for (int i = 0; i < locales.Count; i++)
                {
                    try
                    {
                        strRoot = System.Environment.GetEnvironmentVariable("SystemRoot");
                        string locale = locales[i].ToString();
                        // For resource Foo and locale de-DE, the target is
                        // SystemRoot\Help\OEM\de-DE\Foo_de-DE.cab.
                        strFileExt = "_" + locale + ".cab";
                        strFilePath = strRoot + "\\Help\\OEM\\" + locale + "\\" + strFile + strFileExt;
                        // A resolved path outside the locale folder skips only this locale.
                        if (!isInsideFolder(strRoot + "\\Help\\OEM\\" + locale + "\\", strFilePath))
                            continue;
                        strUrl = this.serverLocation + "/HAS/" + locale + "/" + strFile + strFileExt;

                        // If the locale-suffixed cab is not on the server, the unsuffixed Foo.cab
                        // in the same locale folder is tried instead.
                        if (!HelperMethods.HTTPFileExists(strUrl))
                            strUrl = this.serverLocation + "/HAS/" + locale + "/" + strFile + ".cab";


                        using (WebClient webClient = new WebClient())
                        {
                            webClient.Proxy = WebRequest.DefaultWebProxy;
                            webClient.Proxy.Credentials = CredentialCache.DefaultCredentials;
                            // DownloadFile throws if the locale folder does not exist or the
                            // request fails, which sends this locale to the en-US fallback below.
                            webClient.DownloadFile(strUrl, strFilePath);
                            // The cab is unpacked before the topic title and custom info are set
                            // and before the cab is deleted.
                            unzipCab(strFilePath);
                            HelperMethods.setTopicTitle(locale, strFile);
                            HelperMethods.setCustomH1SInfo(res);
                            removeZip(strFilePath);
                            // True once at least one locale succeeds, whether through its own cab
                            // or the en-US fallback.
                            retVal = true;
                        }
                    }
                    catch (Exception)
                    {
                        try
                        {
                            using (WebClient webClient = new WebClient())
                            {
                                // The fallback always writes en-US content into the en-US folder,
                                // so each failing locale fetches the same en-US cab again.
                                strFileExt = "_en-US.cab";
                                strFilePath = strRoot + "\\Help\\OEM\\en-US\\" + strFile + strFileExt;
                                // continue inside the catch still moves on to the next locale.
                                if (!isInsideFolder(strRoot + "\\Help\\OEM\\en-US\\", strFilePath))
                                    continue;
                                strUrl = this.serverLocation + "/HAS/en-US/" + strFile + strFileExt;
                                if (!HelperMethods.HTTPFileExists(strUrl))
                                    strUrl = this.serverLocation + "/HAS/en-US/" + strFile + ".cab";

                                webClient.DownloadFile(strUrl, strFilePath);
                                unzipCab(strFilePath);
                                // Only the title is set here; setCustomH1SInfo runs only on the
                                // locale path above.
                                HelperMethods.setTopicTitle("en-US", strFile);
                                removeZip(strFilePath);
                                retVal = true;
                            }
                        }
                        catch
                        {
                            // If the fallback also fails, the locale is skipped silently.
                            continue;
                        }
                    }
                }
                #endregion
            }


            return retVal;
        }


        private bool closeHelpPane()
        {
            try
            {
                // Every process named HelpPane is killed, with a 2000 ms pause after each kill;
                // when none are running the method returns true at once.
                System.Diagnostics.Process[] _helppane = System.Diagnostics.Process.GetProcessesByName("HelpPane");
                foreach (System.Diagnostics.Process hP in _helppane)
                {
                    hP.Kill();
                    System.Threading.Thread.Sleep(2000);
                }

                return true;
            }
            catch { return false; }
        }


        /// <summary>
        /// Downloads the script.
        /// </summary>
        /// <param name="strFile"></param>
        internal void downloadScript(string strFile)
        {
            string strRoot = "";
            string strFileExt = "";
            string strFilePath = "";
            string strUrl = "";

            try
            {
                // Scripts have no language variants and no fallback: the target is
                // SystemRoot\Help\OEM\scripts\Foo.cab, and any failure is swallowed.
                strRoot = System.Environment.GetEnvironmentVariable("SystemRoot");
                strFileExt = ".cab";
                strFilePath = strRoot + "\\Help\\OEM\\scripts\\" + strFile + strFileExt;
                // A resolved path outside the scripts folder ends the method without downloading.
                if (!isInsideFolder(strRoot + "\\Help\\OEM\\scripts\\", strFilePath))
                    return;
                strUrl = this.serverLocation + "/HAS/scripts/" + strFile + strFileExt;
                using (WebClient webClient = new WebClient())
                {
                    webClient.Proxy = WebRequest.DefaultWebProxy;
                    webClient.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    webClient.DownloadFile(strUrl, strFilePath);
                    unzipCab(strFilePath);
                    removeZip(strFilePath);
                }
            }
            catch { }
        }

        /// <summary>
        /// Downloads the given image from the images/ directory.  
        /// </summary>
        /// <param name="name">Service Note Number</param>
        internal void downloadImage(string name)
        {
            try
            {
                // Image cabs go to Resources\images under the application path and are unpacked
                // there.
                string localPath = HelperMethods.getMainAppPath() + "Resources\\images\\" + name + ".cab";
                if (!isInsideFolder(HelperMethods.getMainAppPath() + "Resources\\images\\", localPath))
                    return;
                // This method runs for every queued resource whatever its GARRIRAImage value, and
                // any download failure is swallowed below.
                string serverPath = this.serverLocation + "/images/" + name + ".cab";

                using (WebClient webClient = new WebClient())
                {
                    webClient.Proxy = WebRequest.DefaultWebProxy;
                    webClient.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    webClient.DownloadFile(serverPath, localPath);
                    unzipCab(localPath);
                    removeZip(localPath);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Returns whether the given path resolves to a location inside the given folder.
        /// </summary>
        private static bool isInsideFolder(string folder, string path)
        {
            try
            {
                // GetFullPath resolves .. segments, and invalid characters throw and end in false.
                string basePath = Path.GetFullPath(folder);
                // The trailing separator keeps a sibling folder whose name starts with the same
                // text from matching.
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
        /// Unzips h1s files without showing the progress bar
        /// </summary>
        /// <param name="path"></param>
        internal void unzipCab(string path)
        {
            string healthPath = HelperMethods.getHealthCheckPath();
            string toolsPath = healthPath + "Tools\\";

            // The extraction folder is the cab's own folder: for ...\Help\OEM\de-DE\Foo_de-DE.cab
            // it is ...\Help\OEM\de-DE. A path with no backslash makes Substring throw.
            string folder = "\"" + path.Substring(0, path.LastIndexOf("\\")) + "\"";
            string arg = "-qq \"" + path + "\" -d " + folder;

            // Only a signed cab is extracted; callers delete the cab either way.
            if (HelperMethods.isFileSigned("\"" + path + "\""))
            {
                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                startInfo.Arguments = arg;
                startInfo.FileName = toolsPath + "unzip.exe";
                Process process = new Process();
                process.StartInfo = startInfo;
                process.Start();
                // Waiting ensures extraction has finished before the caller's removeZip deletes
                // the cab.
                process.WaitForExit();
                process.Close();
            }
        }

        /// <summary>
        /// Deletes the downloaded zipped file
        /// </summary>
        /// <param name="path"></param>
        internal void removeZip(string path)
        {
            // Takes the full cab path, unlike the name-based removeZip of the other downloaders.
            File.Delete(path);
        }

        /// <summary>
        /// Adds the homepage to the resource list
        /// </summary>
        private void addHomepage()
        {
            // If the homepage is in the local resource file, put it into the local resource list
            try
            {
                // A missing Homepage node, RedirectURL or CSS throws here and is swallowed, so no
                // local homepage entry is added.
                XmlNode node = localXml.SelectSingleNode("/GARRIRA_H1S/Homepage");
                string name = node["Name"].InnerText;
                System.Version version = new System.Version(node["Version"].InnerText);
                Resource r = new Resource(name, version);
                r.GARRIRAImage =  "";
                r.RedirectURL = node["RedirectURL"].InnerText;
                r.CSS = node["CSS"].InnerText;
                // The flag marks the entry as the homepage.
                r.IsHomepage = true;
                localResources.Add(r);
            }
            catch { }

            // If the homepage is in the remote resource file, put it into the server resource list
            try
            {
                // If the server catalog has no homepage, it never enters serverResources and is
                // never queued.
                XmlNode node = serverXml.SelectSingleNode("/GARRIRA_H1S/Homepage");
                string name = node["Name"].InnerText;
                System.Version version = new System.Version(node["Version"].InnerText);
                Resource r = new Resource(name, version);
                r.GARRIRAImage = "";
                r.RedirectURL = node["RedirectURL"].InnerText;
                r.CSS = node["CSS"].InnerText;
                r.IsHomepage = true;
                serverResources.Add(r);
            }
            catch { }
        }


        /// <summary>
        /// Adds the escalation page to the resource list
        /// </summary>
        private void addEscalation()
        {
            // If the Escalation Page is in the local resource file, put it into the local resource list
            try
            {
                // On the local side, RedirectURL and CSS are required; if either is missing the
                // entry is dropped.
                XmlNode node = localXml.SelectSingleNode("/GARRIRA_H1S/Escalation");
                string name = node["Name"].InnerText;
                System.Version version = new System.Version(node["Version"].InnerText);
                Resource r = new Resource(name, version);
                r.GARRIRAImage = "";
                r.RedirectURL = node["RedirectURL"].InnerText;
                r.CSS = node["CSS"].InnerText;
                r.IsEscalationPage = true;
                localResources.Add(r);
            }
            catch { }

            // If the Escalation Page is in the remote resource file, put it into the server resource list
            try
            {
                XmlNode node = serverXml.SelectSingleNode("/GARRIRA_H1S/Escalation");
                string name = node["Name"].InnerText;
                System.Version version = new System.Version(node["Version"].InnerText);
                Resource r = new Resource(name, version);
                r.GARRIRAImage = "";
                // On the server side, RedirectURL and CSS are optional, so an escalation entry
                // with only Name and Version is still listed and can be queued.
                if (node["RedirectURL"] != null)
                {
                    r.RedirectURL = node["RedirectURL"].InnerText;
                }
                if (node["CSS"] != null)
                {
                    r.CSS = node["CSS"].InnerText;
                }
                r.IsEscalationPage = true;
                serverResources.Add(r);
            }
            catch { }
        }

        /// <summary>
        /// Returns which indicates whether an update is needed.
        /// </summary>
        /// <returns>Whether an update is needed</returns>
        internal bool isLearnUpdateNeeded()
        {
            // Locally stored HAS version, compared below against the catalog's HASVersion.
            System.Version locVer = HelperMethods.getHASVersion();

            string filename = "GARRIRA_H1S.xml";
            // This catalog lives under /HAS, unlike the disclaimer and resource catalogs.
            string serverPath = this.serverLocation + "/HAS/" + filename;

            using (WebClient webClient = new WebClient())
            {
                webClient.Proxy = WebRequest.DefaultWebProxy;
                webClient.Proxy.Credentials = CredentialCache.DefaultCredentials;
                webClient.Encoding = System.Text.Encoding.UTF8;
                // A network or HTTP error throws to Main, which then skips the whole help update.
                webClient.DownloadString(serverPath);
            }

            serverXml = new XmlDocument();
            serverXml.XmlResolver = null;
            // Builds the document that buildUpdateList and downloadResources later read and save.
            serverXml.Load(serverPath);

            // A catalog without HASVersion makes SelectSingleNode return null and throws here.
            serVer = new System.Version(serverXml.DocumentElement.SelectSingleNode("/GARRIRA_H1S/HASVersion").InnerText);

            // The comparison is strictly greater, so equal versions return false.
            if (serVer > locVer)
                return true;

            return false;
        }

        /// <summary>
        /// Downloads the H1S resources from the servers
        /// </summary>
        internal void downloadResources()
        {
            // The copy target below is built from windir, while the help downloads use SystemRoot.
            string strRoot = System.Environment.GetEnvironmentVariable("windir");
            bool isVista = HelperMethods.checkVista();
            bool isH1SDeleted = false;

            // Download all files from server
            for (int i = 0; i < updateList.Count; i++)
            {
                string name = ((Resource)updateList[i]).Name;
                string img = ((Resource)updateList[i]).GARRIRAImage;
                // The download call comes first in the OR so it still runs for every resource
                // after isH1SDeleted is already true; swapping the operands would skip later
                // downloads.
                isH1SDeleted = (getH1SFromServer(name, (Resource)updateList[i]) || isH1SDeleted);
                // Runs for every queued resource; downloadImage swallows its own failures.
                downloadImage(img);
            }

            //Close H&S if supported OS is not VISTA
            if (!isVista)
            {
                // endHelpUpd runs only on a system that is not Vista and only when at least one
                // locale cab was installed.
                if (isH1SDeleted)
                    HelperMethods.endHelpUpd();
            }

            localXml = null;
            // The version and catalog are recorded whether or not each resource downloaded, so a
            // failed item is fetched again only after the server's versions rise.
            HelperMethods.setHASVersion(serVer.ToString());
            serverXml.Save(HelperMethods.getMainAppPath() + "Resources\\GARRIRA_H1S.xml");
            // Overwrites any existing copy; if the scripts folder does not exist this throws to
            // Main after the local catalog has already been saved.
            File.Copy(HelperMethods.getMainAppPath() + "Resources\\GARRIRA_H1S.xml", strRoot + "\\Help\\OEM\\scripts\\GARRIRA_H1S.xml", true);
        }
        #endregion
    }
}
