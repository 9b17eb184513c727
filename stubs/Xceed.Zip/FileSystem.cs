// Stands in for Xceed.FileSystem: disk and memory files and folders, and folder copies that raise progress and exception events.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace Xceed.FileSystem
{
    public abstract class FileSystemItem
    {
        public abstract string FullName { get; }
        public string Name => FullName.Split('/', '\\').LastOrDefault(s => s.Length > 0) ?? "";
        public abstract bool Exists { get; }
        public virtual void Create() => throw new NotSupportedException();
        public virtual void Delete() => throw new NotSupportedException();
        public override string ToString() => FullName;
    }

    public abstract class AbstractFile : FileSystemItem
    {
        public abstract long Size { get; }
        public abstract Stream OpenRead();
        // A readable, writable, seekable stream on the emptied file.
        public abstract Stream OpenWrite(bool overwrite);
    }

    public abstract class AbstractFolder : FileSystemItem
    {
        // The files below this folder, keyed by their '/'-separated path relative to it.
        internal abstract IEnumerable<KeyValuePair<string, AbstractFile>> List(bool recursive);
        // The file to copy into at a relative path, or null when it exists and may not be replaced.
        internal abstract AbstractFile CreateFile(string relativeName, bool overwrite);
        internal virtual void Batch(bool begin) { }

        public AbstractFile[] GetFiles(bool recursive, params object[] filters) => Select(recursive, filters).Select(p => p.Value).ToArray();

        List<KeyValuePair<string, AbstractFile>> Select(bool recursive, object[] filters) =>
            List(recursive).Where(p => (filters ?? new object[0]).All(f => Matches(p.Value.Name, f))).ToList();

        // A string filter is a file name with the wildcards * and ?; several filters must all match.
        static bool Matches(string name, object filter)
        {
            if (!(filter is string mask)) throw new NotSupportedException(filter?.GetType().Name);
            return Regex.IsMatch(name, "^" + Regex.Escape(mask).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase);
        }

        public void CopyFilesTo(FileSystemEvents events, object userData, AbstractFolder destinationFolder, bool recursive, bool replaceExistingFiles, params object[] filters)
        {
            events?.Raise(new ScanningFolderEventArgs(userData, this));
            var items = Select(recursive, filters);
            if (!destinationFolder.Exists) destinationFolder.Create();
            destinationFolder.Batch(true);
            try
            {
                for (int i = 0; i < items.Count; i++)
                {
                    events?.Raise(new ItemProgressionEventArgs(userData, items[i].Value, i, items.Count));
                    for (bool done = false; !done; )
                    {
                        try
                        {
                            AbstractFile target = destinationFolder.CreateFile(items[i].Key, replaceExistingFiles);
                            if (target != null)
                                using (Stream source = items[i].Value.OpenRead(), copy = target.OpenWrite(true)) source.CopyTo(copy);
                            done = true;
                        }
                        catch (Exception ex)
                        {
                            var e = new ItemExceptionEventArgs(userData, items[i].Value, ex);
                            events?.Raise(e);
                            if (e.Action == ItemExceptionAction.Abort) throw;
                            done = e.Action == ItemExceptionAction.Ignore;
                        }
                    }
                }
                events?.Raise(new ItemProgressionEventArgs(userData, null, items.Count, items.Count));
            }
            finally { destinationFolder.Batch(false); }
        }
    }

    public class DiskFile : AbstractFile
    {
        readonly string path;
        public DiskFile(string fullName) { path = fullName; }
        public override string FullName => path;
        public override bool Exists => File.Exists(path);
        public override long Size => new FileInfo(path).Length;
        public override void Delete() => File.Delete(path);
        public override Stream OpenRead() => new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read);
        public override Stream OpenWrite(bool overwrite)
        {
            string dir = Path.GetDirectoryName(path);
            if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
            return new FileStream(path, overwrite ? FileMode.Create : FileMode.CreateNew, FileAccess.ReadWrite);
        }
    }

    public class DiskFolder : AbstractFolder
    {
        readonly string path;
        public DiskFolder(string fullName) { path = fullName; }
        public override string FullName => path;
        public override bool Exists => Directory.Exists(path);
        public override void Create() => Directory.CreateDirectory(path);

        internal override IEnumerable<KeyValuePair<string, AbstractFile>> List(bool recursive)
        {
            string root = Path.GetFullPath(path).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return Directory.GetFiles(root, "*", recursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly).OrderBy(f => f, StringComparer.Ordinal)
                .Select(f => new KeyValuePair<string, AbstractFile>(f.Substring(root.Length).Replace('\\', '/'), new DiskFile(f)));
        }

        internal override AbstractFile CreateFile(string relativeName, bool overwrite)
        {
            string file = Path.Combine(path, relativeName.Replace('/', Path.DirectorySeparatorChar));
            return File.Exists(file) && !overwrite ? null : new DiskFile(file);
        }
    }

    // A folder whose files live in memory, e.g. as an archive's TempFolder.
    public class MemoryFolder : AbstractFolder
    {
        internal readonly Dictionary<string, byte[]> Files = new Dictionary<string, byte[]>();
        public override string FullName => "/";
        public override bool Exists => true;
        internal override IEnumerable<KeyValuePair<string, AbstractFile>> List(bool recursive) =>
            Files.Keys.Where(k => recursive || !k.Contains('/')).Select(k => new KeyValuePair<string, AbstractFile>(k, new MemoryFile(this, k))).ToList();
        internal override AbstractFile CreateFile(string relativeName, bool overwrite) =>
            Files.ContainsKey(relativeName) && !overwrite ? null : new MemoryFile(this, relativeName);
    }

    public class MemoryFile : AbstractFile
    {
        readonly MemoryFolder folder;
        readonly string name;
        internal MemoryFile(MemoryFolder parent, string relativeName) { folder = parent; name = relativeName; }
        public override string FullName => "/" + name;
        public override bool Exists => folder.Files.ContainsKey(name);
        public override long Size => folder.Files[name].LongLength;
        public override void Delete() => folder.Files.Remove(name);
        public override Stream OpenRead() => new MemoryStream(folder.Files[name], false);
        public override Stream OpenWrite(bool overwrite)
        {
            if (Exists && !overwrite) throw new IOException(FullName);
            folder.Files[name] = new byte[0];
            return new CommitStream(data => folder.Files[name] = data);
        }
    }

    // A memory stream that hands its bytes on when it is closed.
    internal class CommitStream : MemoryStream
    {
        Action<byte[]> commit;
        internal CommitStream(Action<byte[]> onClose) { commit = onClose; }
        protected override void Dispose(bool disposing)
        {
            if (disposing && commit != null) { commit(ToArray()); commit = null; }
            base.Dispose(disposing);
        }
    }

    public enum ItemExceptionAction { Abort, Retry, Ignore }

    public class FileSystemEventArgs : EventArgs
    {
        internal FileSystemEventArgs(object userData, FileSystemItem item) { UserData = userData; CurrentItem = item; }
        public object UserData { get; }
        public FileSystemItem CurrentItem { get; }
    }

    public class FileSystemEventProgression
    {
        internal FileSystemEventProgression(long current, long total) { Current = current; Total = total; }
        // Zero-based index of the item being handled; equals Total once all are done.
        public long Current { get; }
        public long Total { get; }
    }

    public class ItemProgressionEventArgs : FileSystemEventArgs
    {
        internal ItemProgressionEventArgs(object userData, FileSystemItem item, long current, long total) : base(userData, item) { AllItems = new FileSystemEventProgression(current, total); }
        public FileSystemEventProgression AllItems { get; }
    }

    public class ItemExceptionEventArgs : FileSystemEventArgs
    {
        internal ItemExceptionEventArgs(object userData, FileSystemItem item, Exception ex) : base(userData, item) { Exception = ex; }
        public Exception Exception { get; }
        // Abort (the default) rethrows, Retry copies the item again, Ignore skips it.
        public ItemExceptionAction Action { get; set; }
    }

    public class ScanningFolderEventArgs : FileSystemEventArgs
    {
        internal ScanningFolderEventArgs(object userData, FileSystemItem folder) : base(userData, folder) { }
    }

    public class FileSystemEvents
    {
        public event EventHandler<ItemProgressionEventArgs> ItemProgression;
        public event EventHandler<ItemExceptionEventArgs> ItemException;
        public event EventHandler<ScanningFolderEventArgs> ScanningFolder;

        internal void Raise(FileSystemEventArgs e)
        {
            if (e is ItemProgressionEventArgs p) ItemProgression?.Invoke(this, p);
            else if (e is ItemExceptionEventArgs x) ItemException?.Invoke(this, x);
            else if (e is ScanningFolderEventArgs s) ScanningFolder?.Invoke(this, s);
        }
    }
}
