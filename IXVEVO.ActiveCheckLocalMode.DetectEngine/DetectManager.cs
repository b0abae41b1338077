/*
 * Runs one detection job on the caller's thread, guarded by a lock from SemHelper.Lock on the ACLM
 * running-job constant so that overlapping runs are refused. DetectThread does the work and raises
 * DetectProgressChanged and DetectCompleted through the internal On methods here. The lock is
 * released by DetectThread.ThreadProc, not by this class.
 */
using System;
using System.Xml.Serialization;
using IXVEVO.ActiveCheckLocalMode.SharedObjects;
using IXVEVO.ActiveCheckLocalMode.ServiceFacade;
using System.Threading;

namespace IXVEVO.ActiveCheckLocalMode.DetectEngine
{
    public class DetectManager : IDetect
    {
        #region DetectProgressChanged Event
        public event System.EventHandler<ACLMProgressChangedEventArgs> DetectProgressChanged; 
        internal void OnDetectProgressChanged(ACLMProgressChangedEventArgs eventArgs)
        {
            // The null check lets DetectThread raise progress when no handler is attached.
            if (DetectProgressChanged != null)
                DetectProgressChanged(this, eventArgs);
        }
        #endregion DetectProgressChanged Event

        #region DetectCompleted Event
        public event System.EventHandler<ACLMCompletedEventArgs> DetectCompleted;
        internal void OnDetectCompleted(ACLMCompletedEventArgs eventArgs)
        {
            if (DetectCompleted != null)
                DetectCompleted(this, eventArgs);
        }
        #endregion DetectCompleted Event

        /// <summary>
        /// The entry for skf/ac based detection
        /// </summary>
        public void Detect()
        {

            // When the lock is refused, neither event fires and the only trace is the error log
            // line.
            if (IXVEVO.ActiveCheckLocalMode.ServiceFacade.SemHelper.Lock(ACLMConstants.ACLMRunningSemFileConstant))
            {
                DetectThread dt = new DetectThread(this);
                // Runs synchronously, so every progress event and the completed event are raised
                // before Detect returns.
                dt.ThreadProc();
            }
            else
            {
                LogUtil.LogErr("[   Aborted] as one IXVEVO Active Check Local Mode job already running.");
            }

        }


    }

}
