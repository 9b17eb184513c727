// Stands in for Xceed.Zip and Xceed.Compression: zip archives with entries and a comment, written and read through System.IO.Compression.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Xceed.Compression;
using Xceed.FileSystem;
using SysZip = System.IO.Compression.ZipArchive;
using SysLevel = System.IO.Compression.CompressionLevel;
using ZipArchiveMode = System.IO.Compression.ZipArchiveMode;
using ZipArchiveEntry = System.IO.Compression.ZipArchiveEntry;

namespace Xceed.Compression
{
    // System.IO.Compression writes no Deflate64: Deflated64 is written as Deflate.
    public enum CompressionMethod { Stored = 0, Deflated64 = 9 }
    public enum CompressionLevel { None = 0, Normal = 6 }
}

namespace Xceed.Zip
{
    public class ZipException : Exception
    {
        public ZipException(string message) : base(message) { }
    }

    // The zip file seen as a folder. Changes are built in a working copy inside TempFolder and
    // written back to the zip file, when changed, by the outermost EndUpdate (each change outside BeginUpdate is its own update).
    public class ZipArchive : AbstractFolder
    {
        static readonly Encoding CommentEncoding = Encoding.UTF8;
        AbstractFile work;
        Stream workStream;
        SysZip zip;
        int depth;
        bool changed;
        string comment;

        public ZipArchive(AbstractFile zipFile) { ZipFile = zipFile; }
        public AbstractFile ZipFile { get; }
        public AbstractFolder TempFolder { get; set; } = new DiskFolder(Path.GetTempPath());
        public CompressionMethod DefaultCompressionMethod { get; set; } = CompressionMethod.Deflated64;
        public CompressionLevel DefaultCompressionLevel { get; set; } = CompressionLevel.Normal;
        // System.IO.Compression can neither encrypt nor decrypt zip entries: the password is kept,
        // entries are read and written unencrypted.
        public string DefaultDecryptionPassword { get; set; }
        public override string FullName => ZipFile.FullName;
        public override bool Exists => ZipFile.Exists;
        public override void Create() { BeginUpdate(); changed = true; EndUpdate(); }

        public string Comment
        {
            get
            {
                if (comment == null)
                    comment = ZipFile.Exists && ZipFile.Size > 0 ? Read(s => ReadComment(s), z => "") : "";
                return comment;
            }
            set { BeginUpdate(); comment = value ?? ""; changed = true; EndUpdate(); }
        }

        public void BeginUpdate()
        {
            if (depth > 0) { depth++; return; }
            comment = Comment;
            work = TempFolder.CreateFile("~" + Guid.NewGuid().ToString("N") + ".tmp", true);
            workStream = work.OpenWrite(true);
            if (ZipFile.Exists)
                using (Stream s = ZipFile.OpenRead()) s.CopyTo(workStream);
            workStream.Position = 0;
            zip = new SysZip(workStream, ZipArchiveMode.Update, true);
            depth = 1;
        }

        public void EndUpdate()
        {
            if (depth == 0 || --depth > 0) return;
            try
            {
                zip.Dispose();
                if (changed)
                {
                    WriteComment(workStream, comment);
                    workStream.Position = 0;
                    using (Stream s = ZipFile.OpenWrite(true)) workStream.CopyTo(s);
                }
            }
            finally
            {
                workStream.Dispose();
                work.Delete();
                zip = null;
                workStream = null;
                changed = false;
            }
        }

        internal override IEnumerable<KeyValuePair<string, AbstractFile>> List(bool recursive)
        {
            if (zip == null && !ZipFile.Exists) return new KeyValuePair<string, AbstractFile>[0];
            return Read(null, z => z.Entries.Select(e => e.FullName).Where(n => !n.EndsWith("/") && (recursive || !n.Contains('/')))
                .Select(n => new KeyValuePair<string, AbstractFile>(n, new ZippedFile(this, n))).ToList());
        }

        internal override AbstractFile CreateFile(string relativeName, bool overwrite) =>
            !overwrite && Read(null, z => z.GetEntry(relativeName) != null) ? null : new ZippedFile(this, relativeName);

        internal override void Batch(bool begin) { if (begin) BeginUpdate(); else EndUpdate(); }

        // Runs onArchive on the open update, else on the zip file opened for reading (onStream on its raw bytes when given).
        internal T Read<T>(Func<Stream, T> onStream, Func<SysZip, T> onArchive)
        {
            if (zip != null) return onArchive(zip);
            using (Stream s = ZipFile.OpenRead())
            {
                if (onStream != null) return onStream(s);
                using (var z = new SysZip(s, ZipArchiveMode.Read)) return onArchive(z);
            }
        }

        internal void WriteEntry(string name, byte[] data)
        {
            BeginUpdate();
            try
            {
                changed = true;
                zip.GetEntry(name)?.Delete();
                bool stored = DefaultCompressionMethod == CompressionMethod.Stored || DefaultCompressionLevel == CompressionLevel.None;
                using (Stream s = zip.CreateEntry(name, stored ? SysLevel.NoCompression : SysLevel.Optimal).Open()) s.Write(data, 0, data.Length);
            }
            finally { EndUpdate(); }
        }

        // The comment sits at the end of the end-of-central-directory record (signature PK 5 6).
        static long FindDirectoryEnd(Stream s)
        {
            int n = (int)Math.Min(s.Length, 22 + 65535);
            var tail = new byte[n];
            s.Position = s.Length - n;
            for (int read = 0; read < n; ) read += s.Read(tail, read, n - read);
            for (int i = n - 22; i >= 0; i--)
                if (tail[i] == 0x50 && tail[i + 1] == 0x4B && tail[i + 2] == 5 && tail[i + 3] == 6) return s.Length - n + i;
            throw new ZipException("Not a zip archive");
        }

        static string ReadComment(Stream s)
        {
            s.Position = FindDirectoryEnd(s) + 20;
            var text = new byte[s.ReadByte() | s.ReadByte() << 8];
            for (int read = 0; read < text.Length; ) read += s.Read(text, read, text.Length - read);
            return CommentEncoding.GetString(text);
        }

        static void WriteComment(Stream s, string text)
        {
            byte[] data = CommentEncoding.GetBytes(text ?? "");
            if (data.Length > 65535) throw new ZipException("Comment too long");
            s.Position = FindDirectoryEnd(s) + 20;
            s.WriteByte((byte)data.Length);
            s.WriteByte((byte)(data.Length >> 8));
            s.Write(data, 0, data.Length);
            s.SetLength(s.Position);
        }
    }

    public class ZippedFile : AbstractFile
    {
        readonly ZipArchive archive;
        readonly string name;
        internal ZippedFile(ZipArchive owner, string entryName) { archive = owner; name = entryName; }
        public override string FullName => name;
        public override bool Exists => archive.Exists && archive.Read(null, z => z.GetEntry(name) != null);
        public override long Size => archive.Read(null, z => Entry(z).Length);
        ZipArchiveEntry Entry(SysZip z) => z.GetEntry(name) ?? throw new FileNotFoundException(name);

        public override Stream OpenRead() => archive.Read(null, z =>
        {
            var copy = new MemoryStream();
            using (Stream s = Entry(z).Open()) s.CopyTo(copy);
            copy.Position = 0;
            return copy;
        });

        // The entry is written into the archive when the stream is closed.
        public override Stream OpenWrite(bool overwrite)
        {
            if (!overwrite && Exists) throw new IOException(name);
            return new CommitStream(data => archive.WriteEntry(name, data));
        }
    }
}
