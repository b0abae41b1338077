using System;
using System.Threading;
using IXVEVO.ActiveCheckLocalMode.ServiceFacade;
using IXVEVO.ActiveCheckLocalMode.SessionManager;

// AclmProbe JOB [cancel-at-text|busy]: creates an ActiveCheckManager and runs JOB (Detect, DetectAsync,
// UpdateApp, UpdateAppAsync, UpdateObj, UpdateObjAsync, UpdateAndDetect, UpdateAndDetectAsync,
// HPAssetInventory ini xmlout, or None), printing "progress <p> <details>" and "completed <job> cancelled=<b> error=<message>"; with
// a text, cancels the async job at the first progress whose details hold it; "busy" tries a second job.
class Sink : MarshalByRefObject
{
    public ActiveCheckManager Manager;
    public string Job;
    public string CancelAt;
    public readonly ManualResetEvent Done = new ManualResetEvent(false);
    private int completions;

    public void Progress(object sender, ACLMProgressChangedEventArgs e)
    {
        Console.WriteLine("progress " + e.ProgressPercentage + " " + e.ACLMEventDetails);
        if (CancelAt != null && e.ACLMEventDetails.Contains(CancelAt))
        {
            CancelAt = null;
            typeof(ActiveCheckManager).GetMethod(Job + "Cancel").Invoke(Manager, null);
        }
    }

    public void Completed(object sender, ACLMCompletedEventArgs e)
    {
        Console.WriteLine("completed " + Job + " cancelled=" + e.Cancelled + " error=" + (e.Error == null ? "" : e.Error.Message + (e.Error.InnerException == null ? "" : ": " + e.Error.InnerException.Message)));
        // the combined job completes after each of its three stages, or once when a stage is cancelled or fails
        if (++completions == (Job.StartsWith("UpdateAndDetect") ? 3 : 1) || e.Cancelled || e.Error != null)
            Done.Set();
    }
}

static class Program
{
    static int Main(string[] args)
    {
        var sink = new Sink { Job = args[0], Manager = new ActiveCheckManager() };
        if (args.Length > 1 && args[1] != "busy") sink.CancelAt = args[1];
        ActiveCheckManager m = sink.Manager;
        if (sink.Job == "None") return 0;
        if (sink.Job == "HPAssetInventory")
        {
            m.HPAssetInventory(args[1], args[2]);
            return 0;
        }
        string events = sink.Job.Replace("Async", "");
        typeof(ActiveCheckManager).GetEvent(events + "ProgressChanged").AddEventHandler(m, new EventHandler<ACLMProgressChangedEventArgs>(sink.Progress));
        typeof(ActiveCheckManager).GetEvent(events + "Completed").AddEventHandler(m, new EventHandler<ACLMCompletedEventArgs>(sink.Completed));

        try
        {
            typeof(ActiveCheckManager).GetMethod(sink.Job, Type.EmptyTypes).Invoke(m, null);
            if (args.Length > 1 && args[1] == "busy")
            {
                Thread.Sleep(500);
                try { m.DetectAsync(); } catch (ACLMAlreadyRunningException e) { Console.WriteLine("refused " + e.Message); }
            }
        }
        catch (System.Reflection.TargetInvocationException e)
        {
            Console.WriteLine("failed " + e.InnerException.GetType().Name + " " + e.InnerException.Message);
            return 1;
        }
        if (sink.Job.EndsWith("Async") && !sink.Done.WaitOne(120000)) return 2;
        Thread.Sleep(1000); // the manager unloads the worker after its last event
        return 0;
    }
}
