// Stands in for CodeProject.Downloader: downloads a URL into a folder through System.Net.WebClient, reporting progress.
using System;
using System.IO;
using System.Net;

namespace CodeProject.Downloader
{
    public delegate void DownloadProgressHandler(object sender, DownloadEventArgs e);

    public class DownloadEventArgs : EventArgs
    {
        public DownloadEventArgs(long totalFileSize, long currentFileSize) { TotalFileSize = totalFileSize; CurrentFileSize = currentFileSize; }
        public long TotalFileSize { get; }
        public long CurrentFileSize { get; }
    }

    public class FileDownloader
    {
        volatile bool _cancel;
        public IWebProxy Proxy { get; set; }
        public event DownloadProgressHandler ProgressChanged;
        public event EventHandler DownloadComplete;

        public void Cancel() { _cancel = true; }

        // Saves the URL's last path part in destFolder; raises DownloadComplete unless cancelled.
        public void Download(string url, string destFolder)
        {
            _cancel = false;
            string name = url.Substring(url.LastIndexOf('/') + 1);
            string file = destFolder.EndsWith("\\") || destFolder.EndsWith("/") ? destFolder + name : Path.Combine(destFolder, name);
            using (var client = new WebClient())
            {
                if (Proxy != null) client.Proxy = Proxy;
                using (Stream source = client.OpenRead(url))
                using (FileStream target = File.Create(file))
                {
                    long total, done = 0;
                    if (!long.TryParse(client.ResponseHeaders?["Content-Length"], out total)) total = -1;
                    var buffer = new byte[8192];
                    int n;
                    while (!_cancel && (n = source.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        target.Write(buffer, 0, n);
                        done += n;
                        ProgressChanged?.Invoke(this, new DownloadEventArgs(total, done));
                    }
                }
            }
            if (!_cancel) DownloadComplete?.Invoke(this, EventArgs.Empty);
        }
    }
}
