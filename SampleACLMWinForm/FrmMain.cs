/*
 * Builds a window with one button per manager job plus Inventory and Cancel, above a progress bar
 * and a read-only text box of progress lines. The manager and its EventSink are created on Load,
 * and every button does nothing while the manager is null, so a failed CreateManager only leaves
 * its message in the text box. Start allows one job at a time: it records the job in
 * OperationType, hooks the sink to that job's events and launches it. The sink sets OperationType
 * back to None when the job finishes, which re-enables Start and Inventory. CancelOperation reads
 * OperationType to pick the matching cancel call.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using IXVEVO.ActiveCheckLocalMode.ServiceFacade;
using IXVEVO.ActiveCheckLocalMode.SessionManager;

namespace SampleACLMWinForm
{
    /// <summary>
    /// The sample client of the local mode: one button per job of the ActiveCheckManager, one to
    /// cancel the running job, its progress bar and the progress lines.
    /// </summary>
    public class FrmMain : Form
    {
        /// <summary>
        /// Internal so EventSink can check InvokeRequired on it and post its updates through its
        /// BeginInvoke.
        /// </summary>
        internal ProgressBar pgbCurrOpProgress = new ProgressBar { Dock = DockStyle.Top };
        internal TextBox txtProgressDescription = new TextBox { Dock = DockStyle.Fill, Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical };
        private readonly FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true };
        private ActiveCheckManager manager;
        private EventSink sink;
        private OperationType operationType = OperationType.None;

        public FrmMain()
        {
            Text = "IXVEVO Active Check Local Mode";
            ClientSize = new Size(640, 400);
            // Docking is laid out from the last added control back, so the button strip takes the
            // top edge, the progress bar sits under it and the text box fills the rest; reordering
            // these three calls rearranges the window.
            Controls.Add(txtProgressDescription);
            Controls.Add(pgbCurrOpProgress);
            Controls.Add(buttons);
            // The lambdas read the manager field when clicked, not now, so they use the manager
            // created later on Load.
            AddButton("Detect", delegate { Start(OperationType.Detect, () => manager.DetectAsync()); });
            AddButton("Update App", delegate { Start(OperationType.UpdateApp, () => manager.UpdateAppAsync()); });
            AddButton("Update Obj", delegate { Start(OperationType.UpdateObj, () => manager.UpdateObjAsync()); });
            AddButton("Update and Detect", delegate { Start(OperationType.UpdateAndDetect, () => manager.UpdateAndDetectAsync()); });
            AddButton("Inventory", delegate { Inventory(); });
            AddButton("Cancel", delegate { CancelOperation(); });
            // Creating the manager on Load means the window handle already exists before any job
            // can post events through the sink.
            Load += delegate { CreateManager(); };
        }

        /// <summary>The running job; None when idle.</summary>
        public OperationType OperationType
        {
            get { return operationType; }
            set { operationType = value; }
        }

        public void SetProgressValue(int value)
        {
            // ProgressBar.Value throws outside its default 0 to 100 range, so the value is clamped
            // first: 120 gives 100 and -5 gives 0.
            pgbCurrOpProgress.Value = Math.Max(0, Math.Min(100, value));
        }

        public void AppendProgressDescription(string text)
        {
            txtProgressDescription.AppendText(text + Environment.NewLine);
        }

        /// <summary>Creates the manager, which reads the machine facts, and the sink that shows its events.</summary>
        private void CreateManager()
        {
            try
            {
                manager = new ActiveCheckManager();
                sink = new EventSink(this);
            }
            catch (Exception e)
            {
                AppendProgressDescription("Initialization failed: " + e.Message);
            }
        }

        /// <summary>
        /// Hooks the sink to the events of this job only: the manager raises the combined job's
        /// events during single jobs too, which would show each line twice.
        /// </summary>
        private void HookEvents(OperationType type)
        {
            // Removing a handler that is not attached does nothing, so detaching all of them first
            // leaves each event with at most one sink subscription however many jobs have run.
            manager.DetectProgressChanged -= sink.WatchProgress;
            manager.DetectCompleted -= sink.WatchCompleted;
            manager.UpdateAppProgressChanged -= sink.WatchProgress;
            manager.UpdateAppCompleted -= sink.WatchCompleted;
            manager.UpdateObjProgressChanged -= sink.WatchProgress;
            manager.UpdateObjCompleted -= sink.WatchCompleted;
            manager.UpdateAndDetectProgressChanged -= sink.WatchProgress;
            manager.UpdateAndDetectCompleted -= sink.WatchCompleted;
            switch (type)
            {
                case OperationType.Detect:
                    manager.DetectProgressChanged += sink.WatchProgress;
                    manager.DetectCompleted += sink.WatchCompleted;
                    break;
                case OperationType.UpdateApp:
                    manager.UpdateAppProgressChanged += sink.WatchProgress;
                    manager.UpdateAppCompleted += sink.WatchCompleted;
                    break;
                case OperationType.UpdateObj:
                    manager.UpdateObjProgressChanged += sink.WatchProgress;
                    manager.UpdateObjCompleted += sink.WatchCompleted;
                    break;
                case OperationType.UpdateAndDetect:
                    manager.UpdateAndDetectProgressChanged += sink.WatchProgress;
                    manager.UpdateAndDetectCompleted += sink.WatchCompleted; // raised after each stage
                    break;
            }
        }

        private void AddButton(string text, EventHandler click)
        {
            Button button = new Button { Text = text, AutoSize = true };
            button.Click += click;
            buttons.Controls.Add(button);
        }

        private void Start(OperationType type, Action job)
        {
            // Stops a second job from starting while OperationType still names a running one.
            if (manager == null || OperationType != OperationType.None)
                return;
            try
            {
                txtProgressDescription.Clear();
                SetProgressValue(0);
                // Set before the job starts, so the None that the sink posts on completion comes
                // after it and is not overwritten.
                OperationType = type;
                HookEvents(type);
                job();
            }
            catch (Exception e)
            {
                // If hooking or launching throws, the form goes back to idle so the buttons work
                // again; the handlers stay attached until the next Start replaces them.
                OperationType = OperationType.None;
                AppendProgressDescription(e.Message);
            }
        }

        private void CancelOperation()
        {
            // When idle, no case matches and nothing is cancelled.
            switch (OperationType)
            {
                case OperationType.Detect: manager.DetectAsyncCancel(); break;
                case OperationType.UpdateApp: manager.UpdateAppAsyncCancel(); break;
                case OperationType.UpdateObj: manager.UpdateObjAsyncCancel(); break;
                case OperationType.UpdateAndDetect: manager.UpdateAndDetectAsyncCancel(); break;
            }
        }

        /// <summary>Takes an inventory with the SysID settings into a file the user picks.</summary>
        private void Inventory()
        {
            if (manager == null || OperationType != OperationType.None)
                return;
            using (SaveFileDialog dialog = new SaveFileDialog { FileName = "inventory.xml" })
            {
                if (dialog.ShowDialog(this) != DialogResult.OK)
                    return;
                try
                {
                    // Errors from the inventory are shown in the text box instead of escaping the
                    // click handler.
                    manager.HPAssetInventory(PathHelper.Combine(ACLMConstants.AssetHomeConstant, "XMLConfig_SYSID.ini"), dialog.FileName);
                    AppendProgressDescription("Inventory written to " + dialog.FileName);
                }
                catch (Exception e)
                {
                    AppendProgressDescription(e.Message);
                }
            }
        }
    }
}
