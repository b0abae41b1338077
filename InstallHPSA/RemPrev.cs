/*
 * Runs one install or removal step on a background thread while a small progress window animates.
 * The caller picks the step with the RunTasks value given to RemPrev. The constructor sets the
 * label text. The Load handler starts a UI timer that drives the progress bar, and a
 * BackgroundWorker whose DoWork runs the matching step method. Every step but the ASL removal
 * starts an external program, waits for it and appends the command and exit code to the shared
 * Program.sbInstall log. When the worker ends, the completed handler logs any uncaught error, sets
 * DialogResult for the taskbar step only, stops the timer and closes the form.
 */
namespace InstallHPSA
{
    using Microsoft.Win32;
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Drawing;
    using System.IO;
    using System.Windows.Forms;

    public class RemPrev : Form
    {
        /// <summary>
        /// Supplies the translated label texts, the main application path, the 64-bit checks and
        /// the product GUID that the step methods use.
        /// </summary>
        private csSettings SFSettings = new csSettings();
        /// <summary>
        /// Step chosen at construction. It picks the label text, the timer interval and the method
        /// DoWork runs.
        /// </summary>
        private RunTasks _RunTasks;
        private BackgroundWorker bgInstaller;
        private bool isSilent;
        private bool _IsUpgrade;
        private System.ComponentModel.IContainer components = null;
        private Label lblInstall;
        private ProgressBar progressBar1;
        private Timer tim;

        /// <summary>
        /// In silent mode the form is hidden, minimized and kept off the taskbar, but it still runs
        /// the step and closes itself. Only InstallHelpSupportPre gets the init text. RemoveASL,
        /// RemoveALL and RemoveStandAloneResources get the removing text. Every other step,
        /// RemoveHPSA40 included, gets the finishing text.
        /// </summary>
        internal RemPrev(RunTasks runTasks, bool bIsSilent, bool isUpgrade)
        {
            this.InitializeComponent();

            isSilent = bIsSilent;
            _IsUpgrade = isUpgrade;

            if (bIsSilent)
            {
                this.Visible = false;
                this.WindowState = FormWindowState.Minimized;
                this.ShowInTaskbar = false;
            }

            if (runTasks == RunTasks.InstallHelpSupportPre)
            {
                this.lblInstall.Text = SFSettings.getResourceTranslation("Instal_Init");
            }
            else if (runTasks == RunTasks.RemoveASL)
            {
                this.lblInstall.Text = SFSettings.getResourceTranslation("Instal_removing");
            }
            else if (runTasks == RunTasks.RemoveALL)
            {
                this.lblInstall.Text = SFSettings.getResourceTranslation("Instal_removing");
            }
            else if (runTasks == RunTasks.RemoveStandAloneResources)
            {
                this.lblInstall.Text = SFSettings.getResourceTranslation("Instal_removing");
            }
            else
                this.lblInstall.Text = SFSettings.getResourceTranslation("Instal_finishing");

            _RunTasks = runTasks;
        }

        /// <summary>
        /// Load is where the work starts, so the timer and worker exist only after the form loads.
        /// The bar starts at 2 so the four-point steps in updateProgress land exactly on 30 after
        /// seven ticks.
        /// </summary>
        private void RemPrev_Load(object sender, EventArgs e)
        {
            this.progressBar1.Value = 2;
            this.progressBar1.Enabled = true;

            this.tim = new System.Windows.Forms.Timer();
            // The pre-install step ticks every 500 ms and all other steps every 3000 ms. The bar
            // therefore needs about 3.5 s or 21 s to reach 30.
            if (_RunTasks == RunTasks.InstallHelpSupportPre)
            {
                this.tim.Interval = 500;
            }
            else
            {
                this.tim.Interval = 3000;
            }
            
            this.tim.Tick += new EventHandler(tim_Tick);
            this.tim.Start();

            // The worker is started from the form's thread, so its completed event comes back on
            // that thread and can touch the form directly.
            this.bgInstaller = new BackgroundWorker();
            this.bgInstaller.DoWork += new DoWorkEventHandler(bgInstaller_DoWork);
            this.bgInstaller.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgInstaller_RunWorkerCompleted);
            this.bgInstaller.RunWorkerAsync();
        }

        /// <summary>
        /// Runs after DoWork returns or throws. Steps that don't catch their own exceptions, such
        /// as doHPHASInstallTasks, reach the log only through e.Error here.
        /// </summary>
        private void bgInstaller_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null)
            {
                Program.sbInstall.AppendLine("An Error occured: " + e.Error.Message);
                Program.sbInstall.AppendLine("");
            }
            if(_RunTasks == RunTasks.InstallTaskBar)
            {
                // The Error check must come first: reading e.Result after DoWork threw would raise
                // an exception. The short-circuit skips the cast in that case.
                if(e.Error == null && (bool)e.Result == true)
                {
                    this.DialogResult = DialogResult.Yes;
                }
                else
                {
                    this.DialogResult = DialogResult.No;
                }
            }
            // Every step ends here, so stopping the timer keeps the form from being invoked by
            // ticks after it closes.
            this.tim.Stop();
            this.Close();
        }

        /// <summary>
        /// Does nothing when the script is missing next to the executable. Otherwise wscript.exe
        /// runs the script with the PRE argument and waits up to 900000 ms (15 minutes).
        /// </summary>
        private void doHPHASInstallTasks()
        {
            if (File.Exists(Application.StartupPath + "\\HPHASInstall.jse"))
            {
                int exitCode;
                Process process = new Process();
                process.StartInfo.Arguments = "\"" + Application.StartupPath + "\\HPHASInstall.jse\" PRE";
                process.StartInfo.FileName = "wscript.exe";
                process.StartInfo.CreateNoWindow = true;
                process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                process.Start();
                process.WaitForExit(900000);
                exitCode = process.ExitCode;
                Program.sbInstall.AppendLine("Executing: wscript.exe \"" + Application.StartupPath + "\\HPHASInstall.jse\" PRE");
                Program.sbInstall.AppendLine("Exit Code: " + exitCode.ToString());
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Runs on the worker thread. Each of the ten RunTasks values maps to exactly one method,
        /// and only InstallTaskBar sets e.Result, which the completed handler then reads.
        /// </summary>
        private void bgInstaller_DoWork(object sender, DoWorkEventArgs e)
        {
            if (_RunTasks == RunTasks.InstallHelpSupportPre)
            { doHPHASInstallTasks(); }
            else if (_RunTasks == RunTasks.InstallCeement)
            { installCeement(); }
            else if (_RunTasks == RunTasks.InstallHelpSupportPost)
            { doHelpSupportInstallPOST(); }
            else if (_RunTasks == RunTasks.RemoveASL)
            { removeASLProduct(); }
            else if (_RunTasks == RunTasks.RemoveHPSA40)
            { removeHPSA40Product(); }
            else if (_RunTasks == RunTasks.RemoveALL)
            { removeAllProduct(); }
            else if (_RunTasks == RunTasks.InstallResources)
            { installResources(); }
            else if (_RunTasks == RunTasks.RemoveStandAloneResources)
            { removeResources(); }
            else if (_RunTasks == RunTasks.InstallACLM)
            { installACLM(); }
            else if(_RunTasks == RunTasks.InstallTaskBar)
            { e.Result = InstallTaskBar(); }
        }

        /// <summary>
        /// Runs the utility from the startup folder with /hasinstall, hidden, and waits up to 15
        /// minutes. Errors are logged here rather than passed to the completed handler.
        /// </summary>
        private void doHelpSupportInstallPOST()
        {
            try
            {
                int exitCode;
                Process process = new Process();
                process.StartInfo.FileName = Application.StartupPath + @"\HPHASUtil.exe";
                process.StartInfo.Arguments = "/hasinstall";
                process.StartInfo.CreateNoWindow = true;
                process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                process.Start();
                process.WaitForExit(900000);
                exitCode = process.ExitCode;
                Program.sbInstall.AppendLine("Executing: " + Application.StartupPath + "\\HPHASUtil.exe /hasinstall");
                Program.sbInstall.AppendLine("Exit Code: " + exitCode.ToString());
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        private void removeResources()
        {
            try
            {
                string fullPath = this.SFSettings.getMainAppPath() + "Resources\\Install";
                if (Directory.Exists(fullPath))
                {
                    DirectoryInfo directoryInfo = new DirectoryInfo(fullPath);
                    foreach (FileInfo fInfo in directoryInfo.GetFiles())
                    {
                        Process process = new Process();
                        string executable = File.ReadAllText(fInfo.FullName);
                        string[] spl = executable.Split(new char[] { '"' });
                        // A file with no quote character gives a single piece and is skipped
                        // without a log entry.
                        if (spl.Length > 1)
                        {
                            process.StartInfo.FileName = spl[1];
                            if (spl.Length > 2)
                            {
                                process.StartInfo.Arguments = executable.Substring(executable.IndexOf(spl[2]));
                            }
                            process.StartInfo.CreateNoWindow = true;
                            process.Start();
                            process.WaitForExit();
                            int exitCode = process.ExitCode;
                            Program.sbInstall.AppendLine("Executing: " + spl[1] + " " + process.StartInfo.Arguments);
                            Program.sbInstall.AppendLine("Exit Code: " + exitCode.ToString());
                            Program.sbInstall.AppendLine("");
                        }
                    }
                }
                else
                {
                    Program.sbInstall.AppendLine("No Standalone resources were found in path: " + fullPath);
                    Program.sbInstall.AppendLine("");
                }
            }
            catch (Exception e)
            {
                Program.sbInstall.AppendLine("An Error occured: " + e.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Starts the uninstaller from the %temp% folder and waits without a timeout. The window
        /// isn't hidden, so any UI it shows stays visible.
        /// </summary>
        private void removeAllProduct()
        {
            try
            {
                int exitCode;
                Process process = new Process();
                process.StartInfo.FileName = System.Environment.GetEnvironmentVariable("temp") + @"\UninstallHPSA.exe";
                process.Start();
                process.WaitForExit();
                exitCode = process.ExitCode;
                Program.sbInstall.AppendLine("Executing: " + System.Environment.GetEnvironmentVariable("temp") + "\\UninstallHPSA.exe");
                Program.sbInstall.AppendLine("Exit Code: " + exitCode.ToString());
                Program.sbInstall.AppendLine("");
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Installs the MSI from %temp% with msiexec /i and /qn (no UI). After it exits, whatever
        /// the exit code, the code writes the server name into the HKLM key built from the prefix
        /// set64BitPath returns.
        /// </summary>
        private void installACLM()
        {
            try
            {
                int exitCode;
                Process process = new Process();
                ProcessStartInfo startInfo = new ProcessStartInfo();
                string winPath = System.Environment.GetEnvironmentVariable("windir");
                string tempPath = System.Environment.GetEnvironmentVariable("temp")+"\\IXVEVO ActiveCheck Local Mode.msi";
                startInfo.FileName = winPath + "\\system32\\msiexec.exe";
                startInfo.Arguments = "/i \"" + tempPath + "\" /qn";
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                startInfo.CreateNoWindow = true;
                process.StartInfo = startInfo;
                process.Start();
                process.WaitForExit();
                exitCode = process.ExitCode;
                Program.sbInstall.AppendLine("Executing: " + winPath + "\\system32\\msiexec.exe /i \\\"" + tempPath + "\" /qn");
                Program.sbInstall.AppendLine("Exit Code: " + exitCode.ToString());

                string aclmServer = "aclm-server.example";

                // The key is opened writable because SetValue needs write access. Any failure here
                // falls to the catch, and the step is logged as an error.
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\" + this.SFSettings.set64BitPath() + "MellaDor\\CPSS", true);
                key.SetValue("ServerName", aclmServer);
                key.Close();
                Program.sbInstall.AppendLine("Set ACLM Server: " + aclmServer);

                Program.sbInstall.AppendLine("");
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Runs Resources\Resource.exe under the main application path only if it exists. When it
        /// is absent, nothing is logged.
        /// </summary>
        private void installResources()
        {
            try
            {
                string resourceFile = this.SFSettings.getMainAppPath() + "Resources\\Resource.exe";
                if (File.Exists(resourceFile))
                {
                    Process process = new Process();
                    ProcessStartInfo startInfo = new ProcessStartInfo();
                    startInfo.FileName = Path.GetFullPath(resourceFile); // a full path: Mono finds the program's own folder (its assemblies) only in one without \
                    startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    startInfo.CreateNoWindow = true;
                    process.StartInfo = startInfo;
                    process.Start();
                    process.WaitForExit();
                    int exitCode = process.ExitCode;
                    Program.sbInstall.AppendLine("Executing: " + resourceFile);
                    Program.sbInstall.AppendLine("Exit Code: " + exitCode.ToString());
                    Program.sbInstall.AppendLine("");
                }
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Installs the x86 or x64 redistributable from %temp% with /q, then registers the taskbar
        /// DLL when the version rules allow. Returns true on success or when the tray install is
        /// turned off. Returns false when the staged DLL can't be moved into place or when anything
        /// throws. The completed handler maps the result to DialogResult.Yes or No.
        /// </summary>
        private bool InstallTaskBar()
        {
            try
            {
                if (Program.InstallSystemTray)
                {
                    string radFile = System.Environment.GetEnvironmentVariable("temp") + "\\vcredist_x86";
                    if (this.SFSettings.is64BitSystem())
                    {
                        radFile = System.Environment.GetEnvironmentVariable("temp") + "\\vcredist_x64";
                    }
                    
                    Process process = new Process();
                    ProcessStartInfo startInfo = new ProcessStartInfo();
                    startInfo.FileName = radFile;
                    startInfo.Arguments = "/q";
                    startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    startInfo.CreateNoWindow = true;
                    process.StartInfo = startInfo;
                    process.Start();
                    process.WaitForExit();
                    int exitCode = process.ExitCode;
                    Program.sbInstall.AppendLine("Executing: " + radFile + " /q");
                    Program.sbInstall.AppendLine("Exit Code: " + exitCode.ToString());

                    // The tray DLL is handled when upgrading from a VersionUpgrading below 6, or
                    // on any fresh install. For example, version 5 with _IsUpgrade true installs
                    // it, while version 7 with _IsUpgrade true skips it and still returns true.
                    bool bInstallTray = false;

                    if (Program.VersionUpgrading < 6)
                        bInstallTray = true;
                    else
                    {
                        if (_IsUpgrade != true)
                            bInstallTray = true;
                    }

                    if (bInstallTray == true)
                    {
                        string strTaskBarDLL = this.SFSettings.getMainAppPath() + "Resources\\GARRIRAMessenger\\GARRIRATaskbar.dll";
                        string tempTaskBarDLL = this.SFSettings.getMainAppPath() + "Resources\\GARRIRATaskbar.dll";

                        // A staged copy in Resources replaces the one in the messenger folder. The
                        // old file is deleted first because File.Move fails if the target exists.
                        if (File.Exists(tempTaskBarDLL))
                        {
                            try
                            {
                                File.Delete(strTaskBarDLL);
                                File.Move(tempTaskBarDLL, strTaskBarDLL);
                            }
                            catch (Exception ex)
                            {
                                // A delete or move failure is taken to mean the DLL is locked. The
                                // step reports false so the caller can ask for the taskbar to be
                                // installed after a reboot.
                                Program.sbInstall.AppendLine(ex.ToString());
                                Program.sbInstall.AppendLine("System Tray DLL is in use. Could be from recent uninstall. Will request that taskbar gets installed after reboot. Returning 3010.");
                                Program.sbInstall.AppendLine("");
                                return false;
                            }
                        }
                        // Registration runs on the existing DLL path even when no staged copy was
                        // present.
                        installTasks instTasks = new installTasks();
                        instTasks.RegisterDll(strTaskBarDLL);
                    }
                }
                else
                {
                    Program.sbInstall.AppendLine("System Tray was not upgraded. Same version");
                    Program.sbInstall.AppendLine("");
                }
                return true;
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
                return false;
            }
        }

        /// <summary>
        /// Silently uninstalls the MSI product identified by SFSettings.ProductGuid through msiexec
        /// /x with /qn, and waits without a timeout.
        /// </summary>
        private void removeHPSA40Product()
        {
            try
            {
                int exitCode;
                Process process = new Process();
                process.StartInfo.FileName = "msiexec";
               
                string cmd = "/x " + this.SFSettings.ProductGuid + " /qn";
                process.StartInfo.Arguments = cmd;

                process.Start();
                process.WaitForExit();
                exitCode = process.ExitCode;
                Program.sbInstall.AppendLine("Executing: /x " + this.SFSettings.ProductGuid + " /qn");
                Program.sbInstall.AppendLine("Exit Code: " + exitCode.ToString());
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// All of the ASL removal work happens in csRemASL.removeASL. This wrapper only logs an
        /// exception if one is thrown.
        /// </summary>
        private void removeASLProduct()
        {
            try
            {
                csRemASL.removeASL();
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }
        /// <summary>
        /// Runs install.cmd from its own folder under %temp%.
        /// </summary>
        private void installCeement()
        {
            try
            {
                bool doCeemInstall = true;

                if (doCeemInstall)
                {
                    int exitCode;
                    Process process = new Process();
                    // The working directory is set to the script's folder so relative paths inside
                    // install.cmd resolve there.
                    process.StartInfo.WorkingDirectory = System.Environment.GetEnvironmentVariable("temp") + @"\Ceement";
                    process.StartInfo.FileName = System.Environment.GetEnvironmentVariable("temp") + @"\Ceement\install.cmd";
                    process.StartInfo.CreateNoWindow = true;
                    process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    process.Start();
                    process.WaitForExit();
                    exitCode = process.ExitCode;
                    Program.sbInstall.AppendLine("Executing: " + System.Environment.GetEnvironmentVariable("temp") + "\\Ceement\\install.cmd");
                    Program.sbInstall.AppendLine("Exit Code: " + exitCode.ToString());
                }
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Tick events of this Windows Forms timer are raised on the form's thread. Invoke runs
        /// updateProgress there synchronously.
        /// </summary>
        private void tim_Tick(object sender, EventArgs e)
        {
            UpdateProgress pDelegate = new UpdateProgress(updateProgress);
            this.Invoke(pDelegate);
        }

        private delegate void UpdateProgress();
        /// <summary>
        /// Moves the bar in slowing steps that loop and never finish: +4 below 30, +3 from 30 to
        /// 59, +2 from 60 to 89, and +1 from 90 to 99. With the default Maximum of 100, one tick
        /// goes 99→100 and the next resets 100 to 30 and then adds 3, giving 33. The bar keeps
        /// cycling until the worker ends.
        /// </summary>
        private void updateProgress()
        {
            try
            {
                if (this.progressBar1.Value < 101)
                {
                    if (this.progressBar1.Value > 99)
                    {
                        this.progressBar1.Value = 30;
                    }
                    if (this.progressBar1.Value > 89 && this.progressBar1.Value < 100)
                    {
                        this.progressBar1.Value++;
                    }
                    if (this.progressBar1.Value < 90 && this.progressBar1.Value > 59)
                    {
                        this.progressBar1.Value = this.progressBar1.Value + 2;
                    }
                    else if (this.progressBar1.Value < 60 && this.progressBar1.Value > 29)
                    {
                        this.progressBar1.Value = this.progressBar1.Value + 3;
                    }
                    else if (this.progressBar1.Value < 30)
                    {
                        this.progressBar1.Value = this.progressBar1.Value + 4;
                    }
                }
            }
            catch
            {
                // Setting a value outside the bar's range throws. Resetting to 20 keeps the
                // animation going, and 20, 24, 28, 32 then joins the three-point band.
                this.progressBar1.Value = 20;
            }
        }

        /// <summary>
        /// Selects the single step a RemPrev instance performs.
        /// </summary>
        internal enum RunTasks
        {
            InstallCeement,
            InstallHelpSupportPre,
            InstallHelpSupportPost,
            RemoveASL,
            RemoveHPSA40,
            RemoveALL,
            InstallACLM,
            InstallResources,
            RemoveStandAloneResources,
            InstallTaskBar
        }

        /// <summary>
        /// Only components is released here. The timer and worker created in Load are not added to
        /// it.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// ControlBox is false, so the window has no close button. It closes only when the
        /// completed handler calls Close.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(InstallHPSA.RemPrev));
            this.lblInstall = new System.Windows.Forms.Label();
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.SuspendLayout();
            this.lblInstall.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right));
            this.lblInstall.ForeColor = System.Drawing.Color.White;
            this.lblInstall.Location = new System.Drawing.Point(12, 9);
            this.lblInstall.Name = "lblInstall";
            this.lblInstall.Size = new System.Drawing.Size(330, 13);
            this.lblInstall.TabIndex = 0;
            this.lblInstall.Text = "Installing";
            this.lblInstall.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.progressBar1.BackColor = System.Drawing.SystemColors.ControlDarkDark;
            this.progressBar1.ForeColor = System.Drawing.SystemColors.ButtonFace;
            this.progressBar1.Location = new System.Drawing.Point(25, 51);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(300, 23);
            this.progressBar1.TabIndex = 1;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.ControlDarkDark;
            this.ClientSize = new System.Drawing.Size(350, 120);
            this.ControlBox = false;
            this.Controls.Add(this.progressBar1);
            this.Controls.Add(this.lblInstall);
            this.ForeColor = System.Drawing.SystemColors.InactiveCaptionText;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "RemPrev";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "IXVEVO Support Assistant";
            this.Load += new System.EventHandler(this.RemPrev_Load);
            this.ResumeLayout(false);

        }
    }
}
