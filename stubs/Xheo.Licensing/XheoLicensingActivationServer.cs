// Stand-in for Xheo.Licensing.ExternalActivationServer.XheoLicensingActivationServer: it always refuses activation.
using System;
using System.Threading.Tasks;

namespace Xheo.Licensing.ExternalActivationServer
{
    public class XheoLicensingActivationServer : IDisposable
    {
        public int MaximumCount { get; set; }

        public IAsyncResult BeginActivateLicense(string licenseXml, string keys, string profileHash, AsyncCallback callback, object asyncState)
        {
            var task = Task.Factory.StartNew(s => { }, asyncState);
            if (callback != null) task.ContinueWith(t => callback(t));
            return task;
        }

        public string EndActivateLicense(IAsyncResult result) =>
            throw new ApplicationException("The activation server refused to activate this licence.");

        public void Abort() { }
        public void Dispose() { }
    }
}
