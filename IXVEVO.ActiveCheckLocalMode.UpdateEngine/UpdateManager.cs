using System;
using IXVEVO.ActiveCheckLocalMode.ServiceFacade;

namespace IXVEVO.ActiveCheckLocalMode.UpdateEngine
{
    /// <summary>
    /// The update worker: brings the application's update packages (UpdateApp) or the object
    /// components (UpdateObj) from the ACLM server named by CPSS ServerName and puts them in place.
    /// </summary>
    public class UpdateManager : IUpdate
    {
        public event EventHandler<ACLMProgressChangedEventArgs> UpdateAppProgressChanged;
        public event EventHandler<ACLMCompletedEventArgs> UpdateAppCompleted;
        public event EventHandler<ACLMProgressChangedEventArgs> UpdateObjProgressChanged;
        public event EventHandler<ACLMCompletedEventArgs> UpdateObjCompleted;

        internal void OnProgressChanged(bool app, ACLMProgressChangedEventArgs eventArgs)
        {
            EventHandler<ACLMProgressChangedEventArgs> handler = app ? UpdateAppProgressChanged : UpdateObjProgressChanged;
            if (handler != null)
                handler(this, eventArgs);
        }

        internal void OnCompleted(bool app, ACLMCompletedEventArgs eventArgs)
        {
            EventHandler<ACLMCompletedEventArgs> handler = app ? UpdateAppCompleted : UpdateObjCompleted;
            if (handler != null)
                handler(this, eventArgs);
        }

        /// <summary>CPSS hotfix or Critical Upgrade: the files the server's App/AppUpdate.xml lists, into the ACLM home.</summary>
        public void UpdateApp()
        {
            Run(true);
        }

        /// <summary>Object components: Master.config, the files it names and the collectors.</summary>
        public void UpdateObj()
        {
            Run(false);
        }

        private void Run(bool app)
        {
            // One job at a time, as for detection; a second caller only logs and returns.
            if (SemHelper.Lock(ACLMConstants.ACLMRunningSemFileConstant))
            {
                try
                {
                    new UpdateThread(this, app).ThreadProc();
                }
                finally
                {
                    SemHelper.UnLock(ACLMConstants.ACLMRunningSemFileConstant);
                }
            }
            else
            {
                LogUtil.LogErr("[   Aborted] as one IXVEVO Active Check Local Mode job already running.");
            }
        }
    }
}
