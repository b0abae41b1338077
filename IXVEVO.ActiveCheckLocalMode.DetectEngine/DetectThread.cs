/*
 * Carries out one detection run driven by Master.config in the ACLM home directory. It first
 * merges the exclusion lists, then for each cycle runs the HPAsset inventory steps and an optional
 * HPDObject step. Progress goes out through the owning DetectManager. Cancellation is polled
 * through Cancelled, which reads a registry flag and stays true once set. Files that the run
 * overwrites are copied to TEMP and recorded in RestoreFileList. A cancelled run copies them back,
 * and the TEMP copies are deleted at the end. ThreadProc is the entry point: it always reports
 * completion and then releases the lock that DetectManager.Detect took.
 */
using System;
using System.IO;
using System.Xml;
using IXVEVO.ActiveCheckLocalMode.ServiceFacade;
using IXVEVO.ActiveCheckLocalMode.SharedObjects;
using System.Collections.Generic;
using System.Threading;

namespace IXVEVO.ActiveCheckLocalMode.DetectEngine
{
    /// <summary>
    /// This class run Active Check in thread mode
    /// </summary>
    internal class DetectThread
    {
        /// <summary>
        /// Latched: once set to true it is never reset for this instance.
        /// </summary>
        private bool _cancelled;
        internal bool Cancelled
        {
            get
            {
                // Check to see if cancellation has been requested.
                lock (this)
                {
                    // Once latched, the registry is no longer read and the kill below is not
                    // repeated, so the processes are killed only on the read that first sees the
                    // flag. Any registry value other than a case-insensitive "true" leaves the run
                    // going.
                    if (!_cancelled)
                    {
                        // Assign cancel flag.
                        _cancelled = (string.Compare("true", RegistryHelper.ReadReg("MellaDor\\CPSS\\ActiveCheck", "Cancel"), true) == 0);

                        //  Kill the lanuched sub-process if got cancelled
                        if (_cancelled)
                        {
                            ProcessHelper.FindAndKillProcess("hpasset");
                            ProcessHelper.FindAndKillProcess("hpdobject");
                        }
                    }
                }
                return _cancelled;
            }
        }

        private readonly DetectManager detectManager;

        /// <summary>
        /// A relative name, joined to ACLMHomeConstant when Detect parses it.
        /// </summary>
        private string masterConfig = "Master.config";

        /// <summary>A temp location to backup original Active Check generated files, they will
        /// be deleted after detect and replaced with data collected from users' machine</summary>
        private static readonly string DetectBackupFilePath = System.Environment.GetEnvironmentVariable("TEMP");
        /// <summary>
        /// Result files already handled in this run, so that each one is backed up and deleted at
        /// most once and later cycles that name it keep adding to the new file.
        /// </summary>
        List<string> HPDObjResultFileBackupList = new List<string>();
        /// <summary>
        /// Maps each original path to its copy in TEMP. RestoreDetectionFiles and
        /// DeleteTempDetectionFiles both walk this map.
        /// </summary>
        Dictionary<string, string> RestoreFileList = new Dictionary<string, string>();

        internal DetectThread(DetectManager dm)
        {
            if (dm == null)
            {
                // Uses reflection to pass the name of the first parameter, "dm", to the exception.
                throw new ArgumentNullException(System.Reflection.MethodBase.GetCurrentMethod().GetParameters()[0].Name);
            }
            detectManager = dm;

        }

        /// <summary>
        /// The finally block releases the lock even when Detect or a DetectCompleted handler
        /// throws.
        /// </summary>
        internal void ThreadProc()
        {
            try
            {
                System.Exception error = null;
                // When cancellation is already set before the start, Detect is skipped and the
                // completion report carries Cancelled true and no error.
                if (!Cancelled)
                {
                    this.Detect(ref error);
                }
                this.ReportCompleted(ref error);
            }
            finally
            {
                SemHelper.UnLock(ACLMConstants.ACLMRunningSemFileConstant);
            }
        }

        private void Detect(ref Exception error)
        {
            try
            {
                // Runs before Master.config is parsed. Its own failures are logged and swallowed,
                // so detection continues.
                MergeExclusionList();

                // A parse failure lands in the catch below and becomes the error that is reported
                // as complete.
                ActiveCheckDetection acd = ActiveCheckParser.ParseMasterConfiguration(PathHelper.Combine(ACLMConstants.ACLMHomeConstant, masterConfig));
                int nFinishedCount = 0;
                ReportProgressChanged("[10] - [Collecting standard inventory] - Start detecting...", 0);
                // Paired with HPAssetRelease in the finally block, which also runs on exceptions.
                HPAsset.HPAssetInit();
                // Cancelled is read again before each cycle. With zero cycles the loop never runs,
                // so the division below never sees a zero count.
                for (int idx = 0; idx < acd.ActiveCheckCycleCollection.Count && !Cancelled; idx++)
                {
                    ActiveCheckCycle activeCheckCycle = acd.ActiveCheckCycleCollection[idx];
                    LogUtil.LogMsg(string.Format("[ Watching] Detect - ActiveCheckCycle Name: {0}.", activeCheckCycle.Name));
                    // Integer percentage of the cycles already done. For example, with 4 cycles
                    // the second one starts at 1*100/4 = 25.
                    int percent = nFinishedCount * 100 / acd.ActiveCheckCycleCollection.Count;

                    ReportProgressChanged(GetHPSAScriptPhase(activeCheckCycle.Name) + string.Format("Start Detecting - activeCheckCycle name: {0}.", activeCheckCycle.Name), percent);

                    // 1.a run HPAsset
                    for (int idx_hpar = 0; idx_hpar < activeCheckCycle.HPAssetRunCollection.Count && !Cancelled; idx_hpar++)
                    {
                        HPAssetRun hpAssetRun = activeCheckCycle.HPAssetRunCollection[idx_hpar];
                        string inputINIFile = string.Empty;
                        string outXmllitePath = string.Empty;

                        // HPHW and Software runs resolve their paths the same way. Any other type
                        // leaves inputINIFile empty and is skipped below.
                        if (hpAssetRun.Type == HPAssetRunTypes.HPHW)
                        {
                            inputINIFile = PathHelper.Combine(hpAssetRun.InputINIFile);
                            if (!String.IsNullOrEmpty(hpAssetRun.ResultFile))
                            {
                                // When ResultFile is empty, an empty output path is passed to
                                // HPAssetInventory.
                                outXmllitePath = PathHelper.Combine(hpAssetRun.ResultFile);
                            }

                        }
                        else if (hpAssetRun.Type == HPAssetRunTypes.Software)
                        {
                            inputINIFile = PathHelper.Combine(hpAssetRun.InputINIFile);
                            if (!String.IsNullOrEmpty(hpAssetRun.ResultFile))
                            {
                                outXmllitePath = PathHelper.Combine(hpAssetRun.ResultFile);
                            }
                        }
                        if (!String.IsNullOrEmpty(inputINIFile))
                        {
                            LogUtil.LogMsg(string.Format("[ Watching]\t\t Run HPAsset with  /silent /newcycle:\"{0}\", /xmloutlite:\"{1}\".", inputINIFile, outXmllitePath));
                            HPAsset.HPAssetInventory(inputINIFile, outXmllitePath);
                        }
                    }
                    // 1.b run HPDObject
                    if (!Cancelled)
                    {
                        // The wait loop polls once per second and does not check Cancelled while
                        // it waits.
                        if (activeCheckCycle.HPDObjectRun != null)
                        {
                            //hpdobject need waiting until hpasset run completed if there are multiple hpsaruns
                            while (ProcessHelper.HasMultiHPAssetRunning())
                            {
                                System.Threading.Thread.Sleep(1000);
                            }

                            string inputIssueListFile = PathHelper.Combine(activeCheckCycle.HPDObjectRun.InputIssueListFile);
                            string resultIssueResultFile = PathHelper.Combine(activeCheckCycle.HPDObjectRun.ResultIssueResultFile);
                            // Must run before HPDObjectRun, so that the first write to a result
                            // file in this run starts from a fresh file while the old one sits in
                            // TEMP.
                            BackupResultIssueResultFile(resultIssueResultFile);

                            LogUtil.LogMsg(string.Format("[ Watching]\t\t Run HPDobject with  /xmlin:\"{0}\" /xmlout:\"{1}\" {2}", inputIssueListFile, resultIssueResultFile, (activeCheckCycle.HPDObjectRun.Append) ? "/append" : ""));
                            HPDObject.HPDObjectRun(inputIssueListFile, resultIssueResultFile, activeCheckCycle.HPDObjectRun.Append);
                        }
                    }
                    else
                    {
                        //restore detection file generated by hpAssetRun, we just want to keep the newest once
                        this.RestoreDetectionFiles();
                    }
                    // Counted even when the cycle was cut short by cancellation, but no progress
                    // is reported for it then.
                    nFinishedCount++;

                    if (!Cancelled)
                    {
                        // After the last cycle this gives 100, which makes ReportProgressChanged
                        // add the final "End of the process" message.
                        percent = nFinishedCount * 100 / acd.ActiveCheckCycleCollection.Count;
                        ReportProgressChanged(GetHPSAScriptPhase(activeCheckCycle.Name) + string.Format("End Detecting - activeCheckCycle name: {0}.", activeCheckCycle.Name), percent);
                    }

                }

                LogUtil.LogMsg(string.Format("[Completed] Detect with masterConfig = {0}.", masterConfig));

            }
            catch (Exception ex)
            {
                LogUtil.LogMsg(string.Format("[    Fatal] Detect - failed to run detect. Reason is {0}, stack trace is {1}", ex.Message, ex.StackTrace));
                // Stored for ReportCompleted, and the exception is not rethrown.
                error = ex;
            }
            finally
            {
                // Runs on success, failure and cancel alike, so the TEMP backups never outlive the
                // run; a cancelled run gets its backups restored first.
                HPAsset.HPAssetRelease();
                // Reading Cancelled here can still latch a cancel requested after the loop ended,
                // so the backups are restored in that case too.
                if (Cancelled)
                {
                    this.RestoreDetectionFiles();
                }
                // Delete temp files which are backud from detection
                this.DeleteTempDetectionFiles();
            }
        }

        private void ReportProgressChanged(string details, int progressPercentage)
        {            
            ACLMProgressChangedEventArgs eventArgs =
                new ACLMProgressChangedEventArgs(details, progressPercentage, null);

            detectManager.OnDetectProgressChanged(eventArgs);
            
            // Reaches 100 only after the last cycle finishes without cancellation. The start
            // message at 0 never triggers this.
            if (progressPercentage >= 100)
            {
                details = "[20] - [End of the process] - All steps completed";
                ACLMProgressChangedEventArgs eventArgs2 =
                    new ACLMProgressChangedEventArgs(details, progressPercentage, null);

                detectManager.OnDetectProgressChanged(eventArgs2);
            }
        }

        /// <summary>
        /// Cancelled is read once more while the args are built, so a cancel set after detection
        /// finished is still reported as cancelled.
        /// </summary>
        private void ReportCompleted(ref Exception error)
        {            
            // Specifies whether an asynchronous operation has been canceled.
            ACLMCompletedEventArgs eventArgs =
                new ACLMCompletedEventArgs(error, Cancelled, null);

            detectManager.OnDetectCompleted(eventArgs);
        }

        /// <summary>
        /// Combine exclusion list from FilteredObjects.xml and ExclusionList.xml to ExclusionData.xml
        /// </summary>
        private void MergeExclusionList()
        {
            string filteredObjectsFile = PathHelper.Combine(ACLMConstants.ACLMHomeConstant, "FilteredObjects.xml");
            string exclusionListFile = PathHelper.Combine(ACLMConstants.ACLMHomeConstant, "ExclusionList.xml");
            string exclusionDataFile = PathHelper.Combine(ACLMConstants.ACLMHomeConstant, "ExclusionData.xml");

            bool bFiltered = true;
            // Backup exclud data data
            try
            {
                // ExclusionData.xml is backed up before it is rebuilt, so a cancelled run gets the
                // previous version back.
                this.BackupFileToTempDir(exclusionDataFile);

                XmlDocument doc1 = new XmlDocument();
                doc1.XmlResolver = null;

                // With neither source file present nothing is saved, and any existing
                // ExclusionData.xml is left as it is.
                if (!File.Exists(filteredObjectsFile) && !File.Exists(exclusionListFile))
                {
                    bFiltered = false;
                }
                else if (!File.Exists(exclusionListFile))
                {
                    doc1.Load(filteredObjectsFile);
                }
                else if (!File.Exists(filteredObjectsFile))
                {
                    doc1.Load(exclusionListFile);
                }
                else
                {
                    doc1.Load(filteredObjectsFile);
                    XmlDocument doc2 = new XmlDocument();
                    doc2.XmlResolver = null;
                    doc2.Load(exclusionListFile);

                    XmlElement docRoot1 = doc1.DocumentElement;
                    // Every child element under the EXCLUSIONLIST root goes after the existing
                    // children of the root of FilteredObjects.xml. For example, two File elements
                    // in ExclusionList.xml add two entries to the merged document.
                    XmlNodeList files = doc2.SelectNodes("/EXCLUSIONLIST/*");
                    // Adding node<File/> 
                    for (int idx = 0; idx < files.Count; idx++)
                    {
                        // Nodes of doc2 are imported into doc1 before they are appended.
                        docRoot1.AppendChild(doc1.ImportNode(files[idx], true));
                    }
                }

                if (bFiltered)
                {
                    // Only ExclusionData.xml is written. The two source files are not changed.
                    doc1.Save(exclusionDataFile);
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogMsg(string.Format("[    Error] MergeExclusionList - failed to build {0}. Reason is {1}", exclusionDataFile, ex.Message));
            }
        }

        /// <summary>
        /// Matches case-insensitively through ToLower, and the first rule that matches wins. A name
        /// such as "Collecting Standard Inventory" gets the "[10]" prefix, and any name that
        /// matches neither rule gets an empty prefix.
        /// </summary>
        private string GetHPSAScriptPhase (string activeCheckCycleName)
        {
            string phase = "";
            if (!string.IsNullOrEmpty(activeCheckCycleName))
            {
                if (activeCheckCycleName.ToLower().Contains("collecting standard inventory"))
                {
                    phase = "[10] - [Collecting standard inventory] - ";
                }
                else if (activeCheckCycleName.ToLower().Contains("detecting sysid"))
                {
                    phase = "[15] - [Detecting SysID objects] - ";
                }
            }
            return phase;
        }

        private void BackupFileToTempDir(string srcFullFileName)
        {
            if (File.Exists(srcFullFileName))
            {
                string FileName = Path.GetFileName(srcFullFileName);
                string destFileName = string.Empty;
                // The copy is named by file name alone, directly in the TEMP directory.
                destFileName = PathHelper.Combine(DetectBackupFilePath, FileName);
                try
                {
                    // Overwrites an existing TEMP copy. The map entry is added only after the copy
                    // succeeds, and failures are silent, so a file that failed to back up is never
                    // restored.
                    File.Copy(srcFullFileName, destFileName, true);
                    RestoreFileList.Add(srcFullFileName, destFileName);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Any failure, including a failed delete, is swallowed and detection continues.
        /// </summary>
        private void BackupResultIssueResultFile(string resultFileName)
        {
            try
            {
                //Backup the generated result issue result files only once
                if (!HPDObjResultFileBackupList.Contains(resultFileName))
                {
                    // A result file that does not exist yet is recorded too, so a later cycle that
                    // names it appends to what this run wrote.
                    if (File.Exists(resultFileName))
                    {
                        BackupFileToTempDir(resultFileName);
                        //  Delete the leftover result issue result files, hpd will append the generated issues into this file
                        File.Delete(resultFileName);
                    }
                    HPDObjResultFileBackupList.Add(resultFileName);
                }
            }
            catch
            {
            }
        }

        private void RestoreDetectionFiles()
        {
            try
            {
                // A single try wraps the whole loop, so the first failed copy stops every restore
                // after it.
                foreach (KeyValuePair<string, string> KP in this.RestoreFileList)
                {
                    File.Copy(KP.Value, KP.Key, true);
                }
            }
            catch
            {
            }
        }

        private void DeleteTempDetectionFiles()
        {
            try
            {
                // As with restoring, the first failed delete leaves the remaining TEMP copies in
                // place. The map itself is not cleared.
                foreach (string value in this.RestoreFileList.Values)
                {
                    File.Delete(value);
                }
            }
            catch
            {
            }
        }

    }
}
