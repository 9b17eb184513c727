// Stand-in for Xheo.Licensing's licence object (ExtendedLicense), its base licence and value collections.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Xml.Linq;

namespace Xheo.Licensing
{
    public class LicenseValuesCollection : NameValueCollection
    {
        public bool Contains(string name) => AllKeys.Contains(name, StringComparer.OrdinalIgnoreCase);

        /// <summary>Adds the pairs of a text written by ToString ("name=value&amp;...").</summary>
        public void AddRange(string text)
        {
            foreach (var pair in (text ?? "").Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var p = pair.Split(new[] { '=' }, 2);
                Add(Uri.UnescapeDataString(p[0]), p.Length > 1 ? Uri.UnescapeDataString(p[1]) : "");
            }
        }

        public override string ToString() =>
            string.Join("&", AllKeys.Select(k => Uri.EscapeDataString(k ?? "") + "=" + Uri.EscapeDataString(this[k] ?? "")));

        internal XElement ToXml(string name) =>
            new XElement(name, AllKeys.Select(k => new XElement("Value", new XAttribute("name", k ?? ""), this[k] ?? "")));

        internal void Load(XElement e)
        {
            if (e != null) foreach (var v in e.Elements("Value")) Add((string)v.Attribute("name"), v.Value);
        }
    }

    public class BaseLicense
    {
        public DateTime KeyCreationDate { get; set; }
        public DateTime ExpirationDate { get; set; }
        public int DurationDays => (int)(ExpirationDate - KeyCreationDate).TotalDays;
        /// <summary>The extended licence this base licence was issued with, if any.</summary>
        public ExtendedLicense ExtendedLicense { get; set; }
        public bool HasExtendedLicense => ExtendedLicense != null;
    }

    public class ExtendedLicense : System.ComponentModel.License
    {
        public string SerialNumber { get; set; }
        public string Type { get; set; }
        public bool IsTrial { get; set; }
        public Version Version { get; set; } = new Version(1, 0);
        public LicenseValuesCollection Values { get; } = new LicenseValuesCollection();
        public LicenseValuesCollection LicenseValues => Values;
        public LicenseValuesCollection MetaValues { get; } = new LicenseValuesCollection();
        public LicenseValuesCollection ExtendedProperties { get; } = new LicenseValuesCollection();
        public LicenseValuesCollection Licensee { get; } = new LicenseValuesCollection();
        public List<Limit> Limits { get; } = new List<Limit>();
        public BaseLicense BaseLicense { get; } = new BaseLicense();
        public ExtendedLicensePack LicensePack { get; internal set; }

        public override string LicenseKey => SerialNumber;
        public bool IsActivated => (GetLimit(typeof(ActivationLimit)) as ActivationLimit)?.IsActivated == true;
        public Limit GetLimit(System.Type type) => Limits.FirstOrDefault(type.IsInstanceOfType);
        public string[] GetDetailNames() => Licensee.AllKeys;
        public string GetDetailValue(string name) => Licensee[name] ?? "";
        public string ToXmlString() => ToXml().ToString(SaveOptions.DisableFormatting);
        public string ExportForActivation() => ToXmlString();
        public void Import(string xml) => Load(XElement.Parse(xml));
        public override void Dispose() { }

        internal XElement ToXml()
        {
            var e = new XElement("License", Values.ToXml("Values"), MetaValues.ToXml("MetaValues"),
                ExtendedProperties.ToXml("ExtendedProperties"), Licensee.ToXml("Licensee"),
                new XElement("Limits", Limits.Select(l => l.ToXml())),
                new XElement("Base", new XAttribute("created", BaseLicense.KeyCreationDate),
                    new XAttribute("expires", BaseLicense.ExpirationDate), BaseLicense.ExtendedLicense?.ToXml()));
            e.SetAttributeValue("serial", SerialNumber);
            e.SetAttributeValue("type", Type);
            e.SetAttributeValue("trial", IsTrial);
            e.SetAttributeValue("version", Version);
            return e;
        }

        internal void Load(XElement e)
        {
            SerialNumber = (string)e.Attribute("serial");
            Type = (string)e.Attribute("type");
            IsTrial = (bool?)e.Attribute("trial") ?? false;
            Version = new Version((string)e.Attribute("version") ?? "1.0");
            foreach (var c in new[] { Values, MetaValues, ExtendedProperties, Licensee }) c.Clear();
            Values.Load(e.Element("Values"));
            MetaValues.Load(e.Element("MetaValues"));
            ExtendedProperties.Load(e.Element("ExtendedProperties"));
            Licensee.Load(e.Element("Licensee"));
            Limits.Clear();
            Limits.AddRange((e.Element("Limits")?.Elements() ?? Enumerable.Empty<XElement>()).Select(Limit.FromXml));
            var b = e.Element("Base");
            BaseLicense.KeyCreationDate = (DateTime?)b?.Attribute("created") ?? default(DateTime);
            BaseLicense.ExpirationDate = (DateTime?)b?.Attribute("expires") ?? default(DateTime);
            BaseLicense.ExtendedLicense = FromXml(b?.Element("License"));
        }

        internal static ExtendedLicense FromXml(XElement e)
        {
            if (e == null) return null;
            var l = new ExtendedLicense();
            l.Load(e);
            return l;
        }
    }
}
