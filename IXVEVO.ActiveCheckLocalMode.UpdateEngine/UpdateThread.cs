using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Xml;
using IXVEVO.ActiveCheckLocalMode.ServiceFacade;
using IXVEVO.ActiveCheckLocalMode.SharedObjects;

namespace IXVEVO.ActiveCheckLocalMode.UpdateEngine
{
    /// <summary>
    /// One update job: downloads every file first (as "&lt;file&gt;.new" beside its place), then puts
    /// them in place; a cancel or a failure before that leaves the installed files as they were.
    /// </summary>
    internal class UpdateThread
    {
        private readonly UpdateManager updateManager;
        private readonly bool app;
        private readonly string phase;
        private bool _cancelled;

        internal UpdateThread(UpdateManager um, bool app)
        {
            updateManager = um;
            this.app = app;
            phase = app ? "[30] - [Updating application] - " : "[40] - [Updating object components] - ";
        }

        /// <summary>Polls the registry Cancel value, as the detect engine does, until it is set.</summary>
        internal bool Cancelled
        {
            get
            {
                lock (this)
                {
                    if (!_cancelled)
                        _cancelled = string.Compare("true", RegistryHelper.ReadReg("MellaDor\\CPSS\\ActiveCheck", "Cancel"), true) == 0;
                }
                return _cancelled;
            }
        }

        internal void ThreadProc()
        {
            Exception error = null;
            List<string> staged = new List<string>();
            try
            {
                if (!Cancelled)
                    Update(staged);
            }
            catch (Exception ex)
            {
                LogUtil.LogMsg(string.Format("[    Fatal] Update - failed to update. Reason is {0}", ex.Message));
                error = ex;
            }
            finally
            {
                foreach (string file in staged)
                    File.Delete(file);
            }
            updateManager.OnCompleted(app, new ACLMCompletedEventArgs(error, Cancelled, null));
        }

        private void Update(List<string> staged)
        {
            string server = "http://" + RegistryHelper.ReadReg("MellaDor\\CPSS", "ServerName") + "/ACLM/" + (app ? "App/" : "Obj/");
            Report("Start updating from " + server, 0);
            // server file -> its place
            List<KeyValuePair<string, string>> files = new List<KeyValuePair<string, string>>();
            using (WebClient client = new WebClient())
            {
                if (app)
                {
                    XmlDocument manifest = new XmlDocument();
                    manifest.XmlResolver = null;
                    manifest.LoadXml(client.DownloadString(server + "AppUpdate.xml"));
                    foreach (XmlNode file in manifest.SelectNodes("/AppUpdate/File"))
                        files.Add(new KeyValuePair<string, string>(file.InnerText, PathHelper.Combine(ACLMConstants.ACLMHomeConstant, file.InnerText)));
                }
                else
                {
                    // Master.config first: the content it names is taken from the new one.
                    string master = PathHelper.Combine(ACLMConstants.ACLMHomeConstant, "Master.config");
                    Download(client, server + "Master.config", master, staged);
                    files.Add(new KeyValuePair<string, string>("Master.config", master));
                    foreach (ActiveCheckCycle cycle in ActiveCheckParser.ParseMasterConfiguration(master + ".new").ActiveCheckCycleCollection)
                    {
                        foreach (HPAssetRun run in cycle.HPAssetRunCollection)
                            AddContent(files, run.InputINIFile);
                        if (cycle.HPDObjectRun != null)
                            AddContent(files, cycle.HPDObjectRun.InputIssueListFile);
                    }
                    files.Add(new KeyValuePair<string, string>("hpasset.exe", PathHelper.Combine(ACLMConstants.AssetHomeConstant, "hpasset.exe")));
                    files.Add(new KeyValuePair<string, string>("hpdobject.exe", PathHelper.Combine(ACLMConstants.AssetHomeConstant, "hpdobject.exe")));
                }

                for (int idx = app ? 0 : 1; idx < files.Count && !Cancelled; idx++)
                {
                    Download(client, server + files[idx].Key, files[idx].Value, staged);
                    Report("Downloaded " + files[idx].Key, (idx + 1) * 90 / files.Count);
                }
            }
            if (Cancelled)
                return;

            // Written into the installed file, which keeps that file's attributes, then removed.
            foreach (KeyValuePair<string, string> file in files)
            {
                using (FileStream source = File.OpenRead(file.Value + ".new"))
                using (FileStream target = new FileStream(file.Value, FileMode.Create, FileAccess.Write))
                    source.CopyTo(target);
                File.Delete(file.Value + ".new");
                staged.Remove(file.Value + ".new");
            }
            Report("All files updated", 100);
        }

        /// <summary>A file of the detection content, by its place under the ACLM home.</summary>
        private static void AddContent(List<KeyValuePair<string, string>> files, string place)
        {
            string home = Path.GetFullPath(PathHelper.Combine(ACLMConstants.ACLMHomeConstant)) + "/";
            string full = Path.GetFullPath(place);
            if (!full.StartsWith(home, StringComparison.OrdinalIgnoreCase))
                throw new UpdatingFailedException("Master.config names a file outside the ACLM home: " + place);
            files.Add(new KeyValuePair<string, string>(full.Substring(home.Length).Replace('\\', '/'), full));
        }

        private static void Download(WebClient client, string url, string place, List<string> staged)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(place));
            staged.Add(place + ".new");
            client.DownloadFile(url, place + ".new");
        }

        private void Report(string details, int progressPercentage)
        {
            updateManager.OnProgressChanged(app, new ACLMProgressChangedEventArgs(phase + details, progressPercentage, null));
        }
    }
}
