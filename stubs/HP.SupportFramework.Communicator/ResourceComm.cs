// Stand-in for the support application's framework through which the tune-up tools report to their
// host (the support application, not in this project). The host is a plain stand-in: it records the
// registration and every call in $SANDBOX/host.log, and delivers Stop() to the tool's callback when the
// file $SANDBOX/host.stop exists at Subscribe() or at a progress report (the file is then removed).
using System;
using System.IO;
using System.ServiceModel;

namespace HP.SupportFramework.Communicator.ResourceComm
{
    public interface IResourceCommunicatorCallback
    {
        void Stop();
    }

    public interface IResourceCommunicator
    {
        void Subscribe();
        void SendProgress(int progress);
        void SendResult(ResourceCommunicator.ResourceResult result);
        void StopComplete();
    }

    public class ResourceCommunicator : IResourceCommunicator
    {
        public class ResourceResult
        {
            public enum MessageType { Success = 0, Error = 1, SUCCESS = Success, ERROR = Error }

            public int ReturnCode { get; set; }
            public string WarrantyID { get; set; }
            public MessageType ReturnType { get; set; }
            public string ReturnMessage { get; set; }
        }

        private readonly IResourceCommunicatorCallback callback;

        internal ResourceCommunicator(IResourceCommunicatorCallback callback) { this.callback = callback; }

        public void Subscribe() { Host.Record("Subscribe"); DeliverStop(); }
        public void SendProgress(int progress) { Host.Record("SendProgress " + progress); DeliverStop(); }
        public void SendResult(ResourceResult r) { Host.Record("SendResult " + r.ReturnCode + " " + (r.ReturnType == ResourceResult.MessageType.Success ? "Success" : "Error") + " \"" + r.ReturnMessage + "\""); }
        public void StopComplete() { Host.Record("StopComplete"); }

        private void DeliverStop()
        {
            string request = Host.File("host.stop");
            if (!System.IO.File.Exists(request)) return;
            System.IO.File.Delete(request);
            Host.Record("Stop");
            callback.Stop();
        }
    }

    public class ResourcePublisher
    {
        public IResourceCommunicator RegisterGARRIRAClient(string resourceName, InstanceContext ctx)
        {
            Host.Record("RegisterGARRIRAClient " + resourceName);
            return new ResourceCommunicator((IResourceCommunicatorCallback)ctx.GetServiceInstance());
        }

        public void closeConnection() { Host.Record("closeConnection"); }
    }

    internal static class Host
    {
        internal static string File(string name) { return Path.Combine(Environment.GetEnvironmentVariable("SANDBOX") ?? ".", name); }

        internal static void Record(string line)
        {
            lock (typeof(Host)) System.IO.File.AppendAllText(File("host.log"), line + Environment.NewLine);
        }
    }
}
