// Stand-in for Xheo.Licensing's licence limits (Limit, ActivationLimit, VersionLimit, RegistrationLimit).
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Xml.Linq;

namespace Xheo.Licensing
{
    public abstract class Limit
    {
        protected abstract void Write(XElement e);
        protected abstract void Read(XElement e);

        internal XElement ToXml()
        {
            var e = new XElement(GetType().Name);
            Write(e);
            return e;
        }

        internal static Limit FromXml(XElement e)
        {
            var t = typeof(Limit).Assembly.GetType("Xheo.Licensing." + e.Name.LocalName);
            if (t == null || !typeof(Limit).IsAssignableFrom(t)) throw new FormatException("Unknown limit " + e.Name);
            var l = (Limit)Activator.CreateInstance(t);
            l.Read(e);
            return l;
        }
    }

    public class ActivationLimit : Limit
    {
        public int MaximumCount { get; set; }
        public bool IsActivated { get; set; }
        public string Url { get; set; }

        protected override void Write(XElement e)
        {
            e.SetAttributeValue("maximum", MaximumCount);
            e.SetAttributeValue("activated", IsActivated);
            e.SetAttributeValue("url", Url);
        }

        protected override void Read(XElement e)
        {
            MaximumCount = (int?)e.Attribute("maximum") ?? 0;
            IsActivated = (bool?)e.Attribute("activated") ?? false;
            Url = (string)e.Attribute("url");
        }
    }

    public class VersionLimit : Limit
    {
        public Version MinVersion { get; set; } = new Version(0, 0);
        public Version MaxVersion { get; set; } = new Version(0, 0);

        protected override void Write(XElement e)
        {
            e.SetAttributeValue("min", MinVersion);
            e.SetAttributeValue("max", MaxVersion);
        }

        protected override void Read(XElement e)
        {
            MinVersion = new Version((string)e.Attribute("min") ?? "0.0");
            MaxVersion = new Version((string)e.Attribute("max") ?? "0.0");
        }
    }

    public class FormDefault
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public bool Enabled { get; set; } = true;
    }

    public class RegistrationLimit : Limit
    {
        public string CustomerId { get; set; }
        public string LogoResource { get; set; } = "";
        public string Recipient { get; set; }
        public StringCollection Recipients { get; } = new StringCollection();
        public List<FormDefault> FormDefaults { get; } = new List<FormDefault>();

        protected override void Write(XElement e)
        {
            e.SetAttributeValue("customer", CustomerId);
            e.SetAttributeValue("logo", LogoResource);
            e.SetAttributeValue("recipient", Recipient);
            foreach (var r in Recipients) e.Add(new XElement("Recipient", r));
            foreach (var d in FormDefaults)
                e.Add(new XElement("FormDefault", new XAttribute("name", d.Name ?? ""), new XAttribute("description", d.Description ?? ""), new XAttribute("enabled", d.Enabled)));
        }

        protected override void Read(XElement e)
        {
            CustomerId = (string)e.Attribute("customer");
            LogoResource = (string)e.Attribute("logo") ?? "";
            Recipient = (string)e.Attribute("recipient");
            Recipients.Clear();
            foreach (var r in e.Elements("Recipient")) Recipients.Add(r.Value);
            FormDefaults.Clear();
            FormDefaults.AddRange(e.Elements("FormDefault").Select(d => new FormDefault
            { Name = (string)d.Attribute("name"), Description = (string)d.Attribute("description"), Enabled = (bool)d.Attribute("enabled") }));
        }
    }
}
