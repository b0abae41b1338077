using System;
using System.Runtime.Remoting.Lifetime;
using IXVEVO.ActiveCheckLocalMode.ServiceFacade;

namespace SampleACLMWinForm
{
    /// <summary>
    /// Derives from MarshalByRefObject so the service can call these handlers through a proxy
    /// across an application domain or remoting boundary instead of on a copy.
    /// </summary>
    public class EventSink : MarshalByRefObject
    {
        #region Private Members

        /// <summary>
        /// The delegate to update the progress bar value.
        /// </summary>
        internal delegate void Invoker();

        /// <summary>
        /// The main window instance of this application
        /// </summary>
        private FrmMain mainWindow;
        

        #endregion

        #region Public Methods
        public EventSink(FrmMain form)
        {
            this.mainWindow = form;
        }

        /// <summary>
        /// The event handler to update the progress information.
        /// </summary>
        /// <param name="sender">The sender object.</param>
        /// <param name="e">The event argument of the progress changed event.</param>
        public void WatchProgress(object sender,
            ACLMProgressChangedEventArgs e)
        {
            LogUtil.LogMsg(String.Format("Current progress is {0}", e.ProgressPercentage));
            // The service raises progress events off the UI thread; controls may only be touched
            // on the thread that created them, so the update is posted there instead.
            if (this.mainWindow.pgbCurrOpProgress.InvokeRequired)
            {
                this.mainWindow.pgbCurrOpProgress.BeginInvoke(
                    new Invoker(delegate()
                    {
                        LogUtil.LogMsg(String.Format("Current ProgressPercentage is {0}", e.ProgressPercentage));
                        this.mainWindow.SetProgressValue(e.ProgressPercentage);
                        this.mainWindow.AppendProgressDescription(e.ACLMEventDetails);
                        // Reaching exactly 100 percent returns the window to idle; a value that
                        // never reaches 100 leaves OperationType unchanged until the completed
                        // event arrives.
                        if (e.ProgressPercentage == 100)
                        {
                            this.mainWindow.OperationType = OperationType.None;
                        }
                    }));
            }
            else
            {
                this.mainWindow.SetProgressValue(e.ProgressPercentage);
                this.mainWindow.AppendProgressDescription(e.ACLMEventDetails);
                if (e.ProgressPercentage == 100)
                {
                    this.mainWindow.OperationType = OperationType.None;
                }
            }
        }

        /// <summary>
        /// The event handler for ACLM scan process completed.
        /// </summary>
        /// <param name="sender">The sender object.</param>
        /// <param name="e">The event argument of the completed event.</param>
        public void WatchCompleted(object sender,
            ACLMCompletedEventArgs e)
        {
            // Always marshals to the UI thread without checking InvokeRequired, so this handler
            // must only be raised after the progress bar's window handle exists.
            this.mainWindow.pgbCurrOpProgress.BeginInvoke(
                new Invoker(delegate()
                {
                    // No cancellation and no error means success. A cancelled run with a null
                    // Error is treated as a user stop; any non-null Error is reported as a failure
                    // even when Cancelled is set.
                    if (!e.Cancelled && e.Error == null)
                    {
                        this.mainWindow.AppendProgressDescription(
                            "Completed Successfully.");
                        // The success branch returns before the shared reset at the end. A single
                        // job is over here; the combined job completes after each of its stages and
                        // returns to idle when its progress reaches 100 percent.
                        if (this.mainWindow.OperationType != OperationType.UpdateAndDetect)
                        {
                            this.mainWindow.OperationType = OperationType.None;
                        }
                        return;
                    }
                    else if (e.Error == null)
                    {
                        this.mainWindow.AppendProgressDescription(
                            "Cancelled By User.");

                        // set the progress bar value to 0 once stopped
                        this.mainWindow.SetProgressValue(0);
                    }
                    else
                    {
                        this.mainWindow.AppendProgressDescription(
                            string.Format("Application stopped by some exception: {0}",
                            e.Error.StackTrace));
                        this.mainWindow.AppendProgressDescription(
                            string.Format("Application stopped by some exception: {0}",
                            e.Error.Message));
                        
                        if (e.Error.InnerException != null)
                        {
                            this.mainWindow.AppendProgressDescription(
                                string.Format("Application stopped by some exception: {0}",
                                e.Error.InnerException.StackTrace));
                            this.mainWindow.AppendProgressDescription(
                                string.Format("Application stopped by some exception: {0}",
                                e.Error.InnerException.Message));
                        }
                    }
                    this.mainWindow.OperationType = OperationType.None;
                }));
        }
        #endregion
    }
}
