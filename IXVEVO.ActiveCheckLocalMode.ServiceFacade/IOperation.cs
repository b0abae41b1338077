/*
 * Declares the ActiveCheck manager's operations. Detection and the two update kinds each report
 * progress and completion through their own pair of events. The combined manager interface adds
 * asynchronous variants, a cancel call for each asynchronous operation, and an update-and-detect
 * run with its own events. It also adds an asset inventory call taking an ini and an xml output
 * argument.
 */
using System;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    public interface IUpdate
    {
        event EventHandler<ACLMProgressChangedEventArgs> UpdateObjProgressChanged;
        event EventHandler<ACLMCompletedEventArgs> UpdateObjCompleted;

        event EventHandler<ACLMProgressChangedEventArgs> UpdateAppProgressChanged;
        event EventHandler<ACLMCompletedEventArgs> UpdateAppCompleted;

        void UpdateObj();

        void UpdateApp();
    }

    public interface IDetect
    {
        event EventHandler<ACLMProgressChangedEventArgs> DetectProgressChanged;
        event EventHandler<ACLMCompletedEventArgs> DetectCompleted;

        void Detect();
    }

    public interface IActiveCheckManager : IDetect, IUpdate
    {
        event EventHandler<ACLMProgressChangedEventArgs> UpdateAndDetectProgressChanged;
        event EventHandler<ACLMCompletedEventArgs> UpdateAndDetectCompleted;

        void UpdateAppAsync();
        void UpdateObjAsync();
        void DetectAsync();
        void UpdateAndDetectAsync();
        void UpdateAndDetect();

        void UpdateAndDetectAsyncCancel();
        void DetectAsyncCancel();
        void UpdateObjAsyncCancel();
        void UpdateAppAsyncCancel();

        void HPAssetInventory(string ini, string xmlout);
    }
}
