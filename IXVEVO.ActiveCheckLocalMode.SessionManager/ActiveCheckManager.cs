/*
 * Runs update and detection jobs by loading worker implementations named in the configuration file
 * through ProxyManager proxies. It relays the workers' progress and completion events to its own
 * subscribers and mirrors progress and cancellation state into the ActiveCheck registry key. Each
 * job-starting method refuses to begin while the running-marker file exists, then Reset clears the
 * static cancel flag and the registry values before the work runs inline or on a background
 * thread. The combined job runs App, Obj and Detect in that order, using pos and weight to map
 * each phase's percentage into one 0–100 range.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using IXVEVO.ActiveCheckLocalMode.ServiceFacade;

namespace IXVEVO.ActiveCheckLocalMode.SessionManager
{
    /// <summary>
    /// ActiveCheckManager class implementation. Proxy through appdomain
    /// to perform update and detect, it also knows how to write log and
    /// registry. At last, it will raise progress change and completed event.
    /// </summary>
    public class ActiveCheckManager : MarshalByRefObject, IActiveCheckManager, IDetect, IUpdate
    {
        /// <summary>
        /// Update Progress Changed Event
        /// </summary>
        public event EventHandler<ACLMProgressChangedEventArgs> UpdateAppProgressChanged;

        /// <summary>
        /// Update Completed Event
        /// </summary>
        public event EventHandler<ACLMCompletedEventArgs> UpdateAppCompleted;

        /// <summary>
        /// UpdateObj Progress Changed Event
        /// </summary>
        public event EventHandler<ACLMProgressChangedEventArgs> UpdateObjProgressChanged;

        /// <summary>
        /// UpdateObj Completed Event
        /// </summary>
        public event EventHandler<ACLMCompletedEventArgs> UpdateObjCompleted;

        /// <summary>
        /// Detect Progress Changed Event
        /// </summary>
        public event EventHandler<ACLMProgressChangedEventArgs> DetectProgressChanged;

        /// <summary>
        /// Detect Completed Event
        /// </summary>
        public event EventHandler<ACLMCompletedEventArgs> DetectCompleted;

        /// <summary>
        /// UpdateAndDetect Progress Changed Event
        /// </summary>
        public event EventHandler<ACLMProgressChangedEventArgs> UpdateAndDetectProgressChanged;

        /// <summary>
        /// UpdateAndDetect Completed Event
        /// </summary>
        public event EventHandler<ACLMCompletedEventArgs> UpdateAndDetectCompleted;

        /// <summary>
        /// Offset added to a worker's percentage when it is re-reported through
        /// UpdateAndDetectProgressChanged: 0 for the App phase, 25 for Obj and 50 for Detect.
        /// </summary>
        private int pos;
        /// <summary>
        /// Scale applied to a worker's percentage before pos is added: 1 for single jobs, 0.25 for
        /// the App and Obj phases, and 0.5 for Detect, so 100% in the last phase maps to 50 + 50 =
        /// 100.
        /// </summary>
        private float weight = 0.25f;
        /// <summary>
        /// Static, so one Cancel call is seen by every instance in this app domain; it is consulted
        /// only between the phases of UpdateAndDetectCore and is cleared by Reset.
        /// </summary>
        private static bool cancelled;

        /// <summary>
        /// Initializes a new instance of the ActiveCheckManager class.
        /// You must use this constructor.
        /// </summary>
        public ActiveCheckManager()
        {
            // Construction fails with an initialization exception if the system identity values
            // cannot be read or produced, so no job can start without them.
            InitRegItem();
        }

        /// <summary>
        /// Invoke CPSS hotfix or Critical Upgrade only
        /// </summary>
        public void UpdateAppAsync()
        {
            // The exception is thrown on the caller's thread before any worker thread exists, so
            // callers must catch it around the Async call itself rather than wait for a Completed
            // event.
            if (CheckAlreadyRunning(ACLMConstants.ACLMRunningSemFileConstant))
            {
                // Another acl task running is running
                LogUtil.LogErr("[   Aborted] UpdateAppAsync - as one IXVEVO Active Check Local Mode job already running.");
                ACLMAlreadyRunningException ex = new ACLMAlreadyRunningException("One IXVEVO Active Check Local Mode job already running.");
                throw ex;
            }

            // Reset runs before the thread starts so the registry shows zero progress and no
            // pending cancel by the time the caller returns.
            Reset();
            Thread thread = new Thread(new ThreadStart(UpdateAppAsyncCore));
            // As a background thread it does not keep the process alive; failures on it surface
            // only through UpdateAppCompleted with the exception attached.
            thread.IsBackground = true;
            // The caller's culture is copied so any culture-dependent formatting on the worker
            // thread matches the calling thread.
            thread.CurrentCulture = Thread.CurrentThread.CurrentCulture;
            thread.CurrentUICulture = Thread.CurrentThread.CurrentUICulture;
            thread.Start();
        }

        /// <summary>
        /// Invoke object components (HPAM/HPCA/SA/MADM/SD)
        /// </summary>
        public void UpdateObjAsync()
        {
            // Same guard, reset and thread start as UpdateAppAsync; only the core method and its
            // Completed event differ.
            if (CheckAlreadyRunning(ACLMConstants.ACLMRunningSemFileConstant))
            {
                // Another acl task running is running
                LogUtil.LogErr("[   Aborted] UpdateObjAsync - as one IXVEVO Active Check Local Mode job already running.");
                ACLMAlreadyRunningException ex = new ACLMAlreadyRunningException("One IXVEVO Active Check Local Mode job already running.");
                throw ex;
            }

            Reset();
            Thread thread = new Thread(new ThreadStart(UpdateObjAsyncCore));
            thread.IsBackground = true;
            thread.CurrentCulture = Thread.CurrentThread.CurrentCulture;
            thread.CurrentUICulture = Thread.CurrentThread.CurrentUICulture;
            thread.Start();
        }

        /// <summary>
        /// Invoke CPS driver detection
        /// </summary>
        public void DetectAsync()
        {
            // Same guard as the other entry points; the detection thread reports failures through
            // DetectCompleted.
            if (CheckAlreadyRunning(ACLMConstants.ACLMRunningSemFileConstant))
            {
                // Another acl task running is running
                LogUtil.LogErr("[   Aborted] DetectAsync - as one IXVEVO Active Check Local Mode job already running.");
                ACLMAlreadyRunningException ex = new ACLMAlreadyRunningException("One IXVEVO Active Check Local Mode job already running.");
                throw ex;
            }

            Reset();
            Thread thread = new Thread(new ThreadStart(DetectAsyncCore));
            thread.IsBackground = true;
            thread.CurrentCulture = Thread.CurrentThread.CurrentCulture;
            thread.CurrentUICulture = Thread.CurrentThread.CurrentUICulture;
            thread.Start();
        }

        /// <summary>
        /// First CPSS hotfix or Critical Upgrade, later, CPSS driver updating.
        /// </summary>
        public void UpdateAndDetectAsync()
        {
            // The combined job shares the single running marker, so no other job can start
            // alongside it.
            if (CheckAlreadyRunning(ACLMConstants.ACLMRunningSemFileConstant))
            {
                // Another acl task running is running
                LogUtil.LogErr("[   Aborted] UpdateAndDetectAsync - as one IXVEVO Active Check Local Mode job already running.");
                ACLMAlreadyRunningException ex = new ACLMAlreadyRunningException("One IXVEVO Active Check Local Mode job already running.");
                throw ex;
            }

            Reset();
            Thread thread = new Thread(new ThreadStart(UpdateAndDetectAsyncCore));
            thread.IsBackground = true;
            thread.CurrentCulture = Thread.CurrentThread.CurrentCulture;
            thread.CurrentUICulture = Thread.CurrentThread.CurrentUICulture;
            thread.Start();
        }

        /// <summary>
        /// Sync Invoke CPSS hotfix or Critical Upgrade only
        /// </summary>
        public void UpdateApp()
        {
            // Unlike the Async variants, this and the other synchronous entry points let
            // exceptions from the core escape to the caller instead of raising a Completed event.
            if (CheckAlreadyRunning(ACLMConstants.ACLMRunningSemFileConstant))
            {
                // Another acl task running is running
                LogUtil.LogErr("[   Aborted] UpdateApp - as one IXVEVO Active Check Local Mode job already running.");
                throw new ACLMAlreadyRunningException("One IXVEVO Active Check Local Mode job already running.");
            }

            Reset();
            // A weight of 1 and pos of 0 make UpdateAndDetectProgressChanged repeat the worker's
            // percentage unchanged, e.g. 40 stays 40.
            this.weight = 1f;
            this.pos = 0;
            this.UpdateAppCore();
        }

        /// <summary>
        /// Sync Invoke object components (HPAM/HPCA/SA/MADM/SD)
        /// </summary>
        public void UpdateObj()
        {
            if (CheckAlreadyRunning(ACLMConstants.ACLMRunningSemFileConstant))
            {
                // Another acl task running is running
                LogUtil.LogErr("[   Aborted] UpdateObj - as one IXVEVO Active Check Local Mode job already running.");
                throw new ACLMAlreadyRunningException("One IXVEVO Active Check Local Mode job already running.");
            }

            Reset();
            this.weight = 1f;
            this.pos = 0;
            this.UpdateObjCore();
        }

        /// <summary>
        /// Combination of UpdateApp, UpdateObj and Detect
        /// </summary>
        public void UpdateAndDetect()
        {
            if (CheckAlreadyRunning(ACLMConstants.ACLMRunningSemFileConstant))
            {
                // Another acl task running is running
                LogUtil.LogErr("[   Aborted] UpdateAndDetect - as one IXVEVO Active Check Local Mode job already running.");
                throw new ACLMAlreadyRunningException("One IXVEVO Active Check Local Mode job already running.");
            }

            Reset();
            // Starts the combined job at the first phase's scaling; UpdateAndDetectCore moves pos
            // and weight on as each phase begins.
            this.weight = 0.25f;
            this.pos = 0;
            this.UpdateAndDetectCore();
        }

        /// <summary>
        /// Sync Invoke CPS driver detection
        /// </summary>
        public void Detect()
        {
            if (CheckAlreadyRunning(ACLMConstants.ACLMRunningSemFileConstant))
            {
                // Another acl task running is running
                LogUtil.LogErr("[   Aborted] Detect - as one IXVEVO Active Check Local Mode job already running.");
                throw new ACLMAlreadyRunningException("One IXVEVO Active Check Local Mode job already running.");
            }

            Reset();
            this.weight = 1f;
            this.pos = 0;
            this.DetectCore();
        }

        /// <summary>
        /// HPAssetInventory to get telemetry
        /// </summary>
        /// <param name="ini">input ini</param>
        /// <param name="xmlout">output xml</param>
        public void HPAssetInventory(string ini, string xmlout)
        {
            // Runs the inventory helper with the given configuration file and writes its report to
            // xmlout; the helper is initialized and released around each call.
            GetTelemetry(ini, xmlout);
        }

        /// <summary>
        /// Cancel UpdateAppAsync
        /// </summary>
        public void UpdateAppAsyncCancel()
        {
            // All four cancel methods behave the same, regardless of which job is actually
            // running.
            Cancel();
        }

        /// <summary>
        /// Cancel UpdateObjAsync
        /// </summary>
        public void UpdateObjAsyncCancel()
        {
            Cancel();
        }

        /// <summary>
        /// Cancel DetectAsync
        /// </summary>
        public void DetectAsyncCancel()
        {
            Cancel();
        }

        /// <summary>
        /// Cancel UpdateAndDetectAsync
        /// </summary>
        public void UpdateAndDetectAsyncCancel()
        {
            Cancel();
        }

        /// <summary>
        /// The registry progress is written only when this event has a subscriber, so with no
        /// listeners nothing is recorded for the phase.
        /// </summary>
        private void OnUpdateAppProgressChanged(object sender, ACLMProgressChangedEventArgs e)
        {
            if (this.UpdateAppProgressChanged != null)
            {
                // Subscribers receive the details with any leading "[n] - " prefix removed, while
                // the percentage is passed through unscaled.
                this.UpdateAppProgressChanged(this, this.FormatEventArgs(e));
                // Both this handler and OnUpdateAndDetectProgressChanged are hooked to the same
                // worker event, so when both have subscribers the scaled value written afterwards
                // is the one left in the registry.
                this.SetRegProgressValue(e.ProgressPercentage);
            }
        }

        private void OnUpdateAppCompleted(object sender, ACLMCompletedEventArgs e)
        {
            if (this.UpdateAppCompleted != null)
            {
                this.UpdateAppCompleted(this, e);
                // Clears the registry cancel flag after subscribers have handled completion, but
                // only when someone is subscribed.
                RegistryHelper.WriteReg("MellaDor\\CPSS\\ActiveCheck", "Cancel", "false");
            }
        }

        private void OnUpdateObjProgressChanged(object sender, ACLMProgressChangedEventArgs e)
        {
            if (this.UpdateObjProgressChanged != null)
            {
                this.UpdateObjProgressChanged(this, this.FormatEventArgs(e));
                this.SetRegProgressValue(e.ProgressPercentage);
            }
        }

        private void OnUpdateObjCompleted(object sender, ACLMCompletedEventArgs e)
        {
            if (this.UpdateObjCompleted != null)
            {
                this.UpdateObjCompleted(this, e);
                RegistryHelper.WriteReg("MellaDor\\CPSS\\ActiveCheck", "Cancel", "false");
            }
        }

        private void OnDetectProgressChanged(object sender, ACLMProgressChangedEventArgs e)
        {
            if (this.DetectProgressChanged != null)
            {
                this.DetectProgressChanged(this, this.FormatEventArgs(e));
                this.SetRegProgressValue(e.ProgressPercentage);
            }
        }

        private void OnDetectCompleted(object sender, ACLMCompletedEventArgs e)
        {
            if (this.DetectCompleted != null)
            {
                this.DetectCompleted(this, e);
                RegistryHelper.WriteReg("MellaDor\\CPSS\\ActiveCheck", "Cancel", "false");
            }
        }

        private void OnUpdateAndDetectProgressChanged(object sender, ACLMProgressChangedEventArgs e)
        {
            if (this.UpdateAndDetectProgressChanged != null)
            {
                // Maps the phase percentage into the combined range and truncates it. For example,
                // 60% during the Obj phase gives (int)(25 + 60 * 0.25) = 40, and 60% during Detect
                // gives (int)(50 + 60 * 0.5) = 80. The details text is passed on without
                // FormatEventArgs.
                ACLMProgressChangedEventArgs newE = new ACLMProgressChangedEventArgs(e.ACLMEventDetails, (int)(this.pos + e.ProgressPercentage * this.weight), e.UserState);
                this.UpdateAndDetectProgressChanged(this, newE);
                this.SetRegProgressValue(newE.ProgressPercentage);
            }
        }

        private void OnUpdateAndDetectCompleted(object sender, ACLMCompletedEventArgs e)
        {
            if (this.UpdateAndDetectCompleted != null)
            {
                this.UpdateAndDetectCompleted(this, e);
                // Each worker's completion is forwarded here as well, so in the combined job this
                // event can fire once per phase that completes.
                RegistryHelper.WriteReg("MellaDor\\CPSS\\ActiveCheck", "Cancel", "false");
            }
        }

        /// <summary>
        /// Failures are logged and swallowed so that a registry problem never interrupts progress
        /// reporting.
        /// </summary>
        private void SetRegProgressValue(int progress)
        {
            try
            {
                RegistryHelper.WriteReg("MellaDor\\CPSS\\ActiveCheck", "Progress", progress.ToString());
            }
            catch (Exception e)
            {
                LogUtil.LogErr(string.Format("Failed to write progress into registry, ex: {0}", e.Message));
            }
        }

        private void UpdateDetail(string category)
        {
            // Kept outside the try so the finally block can hand whatever was created, possibly
            // null, to the unload step.
            IUpdate workerIU = null;
            try
            {
                // Create IU instance
                workerIU = this.GenerateUpdateWorker();
                // Any category other than "Obj" or "App" creates a worker but hooks and runs
                // nothing before it is unloaded.
                switch (category)
                {
                    case "Obj":
                        // Hook the update event
                        workerIU.UpdateObjProgressChanged += this.OnUpdateObjProgressChanged;
                        // The combined handler is hooked for single jobs too, so UpdateAndDetect
                        // subscribers also see Obj progress, scaled by the current pos and weight.
                        workerIU.UpdateObjProgressChanged += this.OnUpdateAndDetectProgressChanged;
                        workerIU.UpdateObjCompleted += this.OnUpdateObjCompleted;
                        workerIU.UpdateObjCompleted += this.OnUpdateAndDetectCompleted;

                        // Invoke update obj
                        workerIU.UpdateObj();
                        break;
                    case "App":
                        // Hook the update event
                        workerIU.UpdateAppProgressChanged += this.OnUpdateAppProgressChanged;
                        workerIU.UpdateAppProgressChanged += this.OnUpdateAndDetectProgressChanged;
                        workerIU.UpdateAppCompleted += this.OnUpdateAppCompleted;
                        workerIU.UpdateAppCompleted += this.OnUpdateAndDetectCompleted;

                        // Invoke update
                        workerIU.UpdateApp();
                        break;
                }
            }
            catch (Exception e)
            {
                LogUtil.LogErr("[        Fatal] Can not perform update job, reason:" + e.Message);
                // Every failure, including worker creation errors, reaches callers wrapped as
                // UpdatingFailedException with the original as inner exception.
                throw new UpdatingFailedException("Failed to perform update.", e);
            }
            finally
            {
                // The unload step can wait up to about a minute for the running marker to
                // disappear before it gives up.
                this.UnloadDynamicAppDomain(workerIU);
            }
        }

        private void Cancel()
        {
            // The registry flag is written before the in-process flag; the registry write is not
            // guarded, so a failure there leaves cancelled unchanged.
            RegistryHelper.WriteReg("MellaDor\\CPSS\\ActiveCheck", "Cancel", "true");
            cancelled = true;
        }

        /// <summary>
        /// Fills SysID, ProductLine, Architecture and CpcMachineType in the registry only where
        /// they are empty, generating at most one inventory report per call to supply them.
        /// </summary>
        private void InitRegItem()
        {
            // Throw an exception if Assethome is null or empty
            if (string.IsNullOrEmpty(ACLMConstants.AssetHomeConstant))
            {
                // Thrown before the try block, so this case reaches callers as
                // HPAssetFailedException rather than being wrapped in InitializationException.
                throw new HPAssetFailedException("HPAsset has not been installed, ACLM will depend on this component.");
            }

            try
            {
                // Get XMLConfig_SYSID file path
                string configFilePath = PathHelper.Combine(ACLMConstants.AssetHomeConstant, "XMLConfig_SYSID.ini");
                // The tick count gives each construction its own report file name, so an existing
                // report from another run is not reused.
                string xmlOutputFilePath = PathHelper.Combine(ACLMConstants.AssetHomeConstant, "hpasset_" + DateTime.Now.Ticks + ".xml");

                // Get SysID from registry if not exist, i will get it from report
                if (string.IsNullOrEmpty(RegistryHelper.ReadReg("MellaDor\\CPSS\\ActiveCheck", "SysID")))
                {
                    // The first missing value triggers the inventory; later missing values find
                    // the file already present and parse the same report.
                    if (!File.Exists(xmlOutputFilePath))
                    {
                        HPAssetInventory(configFilePath, xmlOutputFilePath);
                    }

                    // Parses the value out of the report just written; an empty result would be
                    // stored as is and produce another inventory on the next construction.
                    string sysId = HPAsset.HPAssetGetSysId(xmlOutputFilePath);
                    RegistryHelper.WriteReg("MellaDor\\CPSS\\ActiveCheck", "SysID", sysId);
                }

                // Get ProductLine from registry if not exist, i will get it from report
                if (string.IsNullOrEmpty(RegistryHelper.ReadReg("MellaDor\\CPSS\\ActiveCheck", "ProductLine")))
                {
                    if (!File.Exists(xmlOutputFilePath))
                    {
                        HPAssetInventory(configFilePath, xmlOutputFilePath);
                    }

                    string productLine = HPAsset.HPAssetGetProductLine(xmlOutputFilePath);
                    RegistryHelper.WriteReg("MellaDor\\CPSS\\ActiveCheck", "ProductLine", productLine);
                }

                // Get Architecture from registry if not exist, i will get it from report
                if (string.IsNullOrEmpty(RegistryHelper.ReadReg("MellaDor\\CPSS\\ActiveCheck", "Architecture")))
                {
                    if (!File.Exists(xmlOutputFilePath))
                    {
                        HPAssetInventory(configFilePath, xmlOutputFilePath);
                    }

                    string architecture = HPAsset.HPAssetGetArchitecture(xmlOutputFilePath);
                    RegistryHelper.WriteReg("MellaDor\\CPSS\\ActiveCheck", "Architecture", architecture);
                }

                // Get CPCMachineType from registry if not exist, i will get it from report
                if (string.IsNullOrEmpty(RegistryHelper.ReadReg("MellaDor\\CPSS\\ActiveCheck", "CpcMachineType")))
                {
                    if (!File.Exists(xmlOutputFilePath))
                    {
                        HPAssetInventory(configFilePath, xmlOutputFilePath);
                    }

                    string cpcMachineType = HPAsset.HPAssetGetCpcMachineType(xmlOutputFilePath);
                    RegistryHelper.WriteReg("MellaDor\\CPSS\\ActiveCheck", "CpcMachineType", cpcMachineType);
                }

                // delete temp xml file
                if (File.Exists(xmlOutputFilePath))
                {
                    // The report is deleted only when the try block completes; an exception before
                    // this point leaves the file in the asset home folder.
                    File.Delete(xmlOutputFilePath);
                }
            }
            catch (Exception ex)
            {
                // Any failure in reading, inventory, parsing or registry writes is wrapped, so the
                // constructor throws InitializationException.
                throw new InitializationException("Failed to initialize registry items", ex);
            }
        }

        private void GetTelemetry(string ini, string xmlout)
        {
            try
            {
                // Init and inventory are paired with the release in the finally block, so the
                // helper is released even when the inventory throws.
                HPAsset.HPAssetInit();
                HPAsset.HPAssetInventory(ini, xmlout);
            }
            finally
            {
                HPAsset.HPAssetRelease();
            }
        }

        private void UpdateAppCore()
        {
            this.UpdateDetail("App");
        }

        private void UpdateAppAsyncCore()
        {
            weight = 1f;
            pos = 0;
            try
            {
                // Like the other async cores this calls its Core method directly, so a cancel made
                // before the worker starts is not reset.
                this.UpdateAppCore();
            }
            catch (Exception e)
            {
                // The error is delivered as a completion with the exception attached and a false
                // flag; if UpdateAppCompleted has no subscribers the error is dropped silently.
                ACLMCompletedEventArgs args = new ACLMCompletedEventArgs(e, false, null);
                OnUpdateAppCompleted(this, args);
            }
        }

        private void UpdateObjCore()
        {
            this.UpdateDetail("Obj");
        }

        private void UpdateObjAsyncCore()
        {
            weight = 1f;
            pos = 0;
            try
            {
                this.UpdateObjCore();
            }
            catch (Exception e)
            {
                ACLMCompletedEventArgs args = new ACLMCompletedEventArgs(e, false, null);
                OnUpdateObjCompleted(this, args);
            }
        }

        private void DetectCore()
        {
            // Kept outside the try so the finally block can unload whatever was created; unlike
            // UpdateDetail there is no catch, so errors reach callers unwrapped.
            IDetect workerId = null;
            try
            {
                // Create ID instance
                workerId = this.GenerateDetectWorker();

                // Hook the detect event
                workerId.DetectProgressChanged += this.OnDetectProgressChanged;
                // As with updates, the combined handler is hooked even for a standalone detection,
                // where weight 1 and pos 0 leave the percentage unchanged.
                workerId.DetectProgressChanged += this.OnUpdateAndDetectProgressChanged;
                workerId.DetectCompleted += this.OnDetectCompleted;
                workerId.DetectCompleted += this.OnUpdateAndDetectCompleted;

                // Invoke detect
                workerId.Detect();
            }
            finally
            {
                // Waits for the running marker to clear before unloading, up to about 60 seconds.
                this.UnloadDynamicAppDomain(workerId);
            }
        }

        private void DetectAsyncCore()
        {
            weight = 1f;
            pos = 0;
            try
            {
                this.DetectCore();
            }
            catch (Exception e)
            {
                ACLMCompletedEventArgs args = new ACLMCompletedEventArgs(e, false, null);
                OnDetectCompleted(this, args);
            }
        }

        /// <summary>
        /// Each phase starts only if no cancel has been seen; a cancel during a phase does not stop
        /// that phase here but skips every later one, while pos and weight still advance.
        /// </summary>
        private void UpdateAndDetectCore()
        {
            // Check cancelled
            if (!cancelled)
            {
                this.UpdateDetail("App");
            }

            // Check cancelled
            pos = 25;
            // From here Obj progress maps to 25–50, e.g. 100% gives 25 + 100 * 0.25 = 50.
            if (!cancelled)
            {
                this.UpdateDetail("Obj");
            }

            // Check Cancelled
            pos = 50;
            // Detect covers the remaining half, so its 0–100% maps to 50–100.
            weight = 0.5f;
            if (!cancelled)
            {
                this.DetectCore();
            }
        }

        private void UpdateAndDetectAsyncCore()
        {
            // Re-applies the first-phase scaling on the worker thread, since the same instance
            // fields may have been changed by an earlier run.
            weight = 0.25f;
            pos = 0;
            try
            {
                this.UpdateAndDetectCore();
            }
            catch (Exception e)
            {
                // Errors from any phase end the combined job and are reported once through
                // UpdateAndDetectCompleted; later phases are not attempted.
                ACLMCompletedEventArgs args = new ACLMCompletedEventArgs(e, false, null);
                OnUpdateAndDetectCompleted(this, args);
            }
        }

        private string GetFullPathforGAC(string strongName)
        {
            // An empty string is returned when the assembly cannot be loaded; the error is logged
            // here.
            string fullpath = "";
            try
            {
                // The strong name is parsed as an assembly display name; Assembly.Load resolves it
                // and Location gives the file it was loaded from.
                AssemblyName aname = new AssemblyName(strongName);
                Assembly a = Assembly.Load(aname);
                fullpath = a.Location;
            }
            catch (Exception ex)
            {
                LogUtil.LogMsg("[  Aborted] GetFullPathforGAC - failed to load " + strongName + ", reason is " + ex.Message);
            }

            return fullpath;
        }

        /// <summary>
        /// Called by every job-starting method after the running check passes, so each job starts
        /// with no cancel pending and progress at 0.
        /// </summary>
        private void Reset()
        {
            cancelled = false;
            SetRegProgressValue(0);
            RegistryHelper.WriteReg("MellaDor\\CPSS\\ActiveCheck", "Cancel", "false");
        }

        /// <summary>
        /// A name containing "PublicKeyToken" is treated as a strong name and resolved to its
        /// loaded location; any other name is taken as a file under the ACLM home folder. For
        /// example "Worker.dll" becomes that file in the ACLM home.
        /// </summary>
        private string GetAssemblyFileByName(string name)
        {
            string assemblyFileName = "";
            if (!string.IsNullOrEmpty(name) && name.Contains("PublicKeyToken"))
            {
                assemblyFileName = GetFullPathforGAC(name);
            }
            else
            {
                assemblyFileName = PathHelper.Combine(ACLMConstants.ACLMHomeConstant, name);
            }

            return assemblyFileName;
        }
        
        private void UnloadDynamicAppDomain(object obj)
        {
            // Polls once per second: with i starting at 60 the loop checks and sleeps 60 times
            // before giving up, about one minute.
            const int timeout = 60;
            int i = timeout;
            do
            {
                // The same marker file that blocks new jobs gates the unload, so the worker's app
                // domain stays loaded while the marker is present.
                if (!this.CheckAlreadyRunning(ACLMConstants.ACLMRunningSemFileConstant))
                {
                    ProxyManager.UnloadDynamicAppDomain(obj);
                    return;
                }

                Thread.Sleep(1000);
            }
            while ((--i) > 0);

            // On timeout the proxy's app domain is not unloaded; only a log line records it.
            LogUtil.LogMsg("[    Fatal] UnloadDynamicAppDomain - failed to unload due to timeout(exceeds 60 seconds).");
        }

        /// <summary>
        /// A job counts as running purely by the marker file's existence; this class only reads the
        /// file and never creates or deletes it.
        /// </summary>
        private bool CheckAlreadyRunning(string sem)
        {
            return File.Exists(sem);
        }

        private IUpdate GenerateUpdateWorker()
        {
            IUpdate workerIU = null;
            try
            {
                // The implementation class and the interface are each looked up by assembly and
                // class name in the configuration file, and both assemblies are resolved through
                // GetAssemblyFileByName.
                string assemblyForIUImpl = this.GetAssemblyFileByName(XmlHelper.GetValue(ACLMConstants.ACLMConfigFileConstant, "Update/ImplementClass", "AssemblyName"));
                string typeForIUImpl = XmlHelper.GetValue(ACLMConstants.ACLMConfigFileConstant, "Update/ImplementClass", "ClassName");
                string assemblyForIUI = this.GetAssemblyFileByName(XmlHelper.GetValue(ACLMConstants.ACLMConfigFileConstant, "Update/Interface", "AssemblyName"));
                string typeForIUI = XmlHelper.GetValue(ACLMConstants.ACLMConfigFileConstant, "Update/Interface", "ClassName");
                workerIU = (IUpdate)ProxyManager.GenerateProxy(assemblyForIUImpl, typeForIUImpl, assemblyForIUI, typeForIUI);
            }
            catch (TypeInitializationException e)
            {
                // Only TypeInitializationException is converted here; other errors from
                // configuration reading or proxy creation propagate unchanged.
                LogUtil.LogErr("ACLM cannot continue due to bad initialization from registry or configuration file. Message is: " + e.Message);
                throw new InitializationException("Fatal error. ACLM cannot continue due to bad initialization from registry or configuration file.");
            }

            return workerIU;
        }

        /// <summary>
        /// Mirrors GenerateUpdateWorker but reads the Detect section of the configuration file and
        /// returns the proxy as IDetect.
        /// </summary>
        private IDetect GenerateDetectWorker()
        {
            IDetect workerId = null;
            try
            {
                string assemblyForIDImpl = this.GetAssemblyFileByName(XmlHelper.GetValue(ACLMConstants.ACLMConfigFileConstant, "Detect/ImplementClass", "AssemblyName"));
                string typeForIDImpl = XmlHelper.GetValue(ACLMConstants.ACLMConfigFileConstant, "Detect/ImplementClass", "ClassName");
                string assemblyForIDI = this.GetAssemblyFileByName(XmlHelper.GetValue(ACLMConstants.ACLMConfigFileConstant, "Detect/Interface", "AssemblyName"));
                string typeForIDI = XmlHelper.GetValue(ACLMConstants.ACLMConfigFileConstant, "Detect/Interface", "ClassName");
                workerId = (IDetect)ProxyManager.GenerateProxy(assemblyForIDImpl, typeForIDImpl, assemblyForIDI, typeForIDI);
            }
            catch (TypeInitializationException e)
            {
                LogUtil.LogErr("ACLM cannot continue due to bad initialization from registry or configuration file. Message is: " + e.Message);
                throw new InitializationException("Fatal error. ACLM cannot continue due to bad initialization from registry or configuration file.");
            }

            return workerId;
        }

        private ACLMProgressChangedEventArgs FormatEventArgs(ACLMProgressChangedEventArgs e)
        {
            // Removes only a leading "[digits] - " prefix. For example "[3] - Checking drivers"
            // becomes "Checking drivers", while text without that prefix is left unchanged.
            return new ACLMProgressChangedEventArgs(Regex.Replace(e.ACLMEventDetails, @"^\[\d+\] - ", ""), e.ProgressPercentage, e.UserState);
        }
    }
}
