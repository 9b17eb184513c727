// Stand-in for Xheo.Licensing's ExtendedLicensePack: the licences of one pack file (this stand-in's own XML).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Xheo.Licensing
{
    public class ExtendedLicensePack : IDisposable
    {
        readonly List<ExtendedLicense> licenses = new List<ExtendedLicense>();

        public ExtendedLicensePack() { }

        public ExtendedLicensePack(string path)
        {
            foreach (var e in XDocument.Load(path).Root.Elements("License")) Add(ExtendedLicense.FromXml(e));
            Location = path;
        }

        public string Location { get; private set; }
        public int Count => licenses.Count;

        public ExtendedLicense this[int index]
        {
            get => licenses[index];
            set { licenses[index] = value; value.LicensePack = this; }
        }

        public void Add(ExtendedLicense license)
        {
            licenses.Add(license);
            license.LicensePack = this;
        }

        public void Save() => Save(Location ?? throw new InvalidOperationException("The pack has no location."));
        public void Save(string path) => Save(path, false);

        /// <summary>Writes the pack to path, which becomes its Location; with backup the file it replaces is kept as path.bak.</summary>
        public void Save(string path, bool backup)
        {
            if (backup && File.Exists(path)) File.Copy(path, path + ".bak", true);
            new XDocument(new XElement("LicensePack", licenses.Select(l => l.ToXml()))).Save(path);
            Location = path;
        }

        public void Dispose() { }
    }
}
