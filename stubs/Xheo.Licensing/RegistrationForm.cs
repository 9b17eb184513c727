// Stand-in for Xheo.Licensing's RegistrationForm: collects the registration values; no registration service answers here, so no licence file results.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.Windows.Forms;

namespace Xheo.Licensing
{
    public class RegistrationForm : Form
    {
        readonly List<string[]> states = new List<string[]>();
        readonly Dictionary<string, TextBox> boxes = new Dictionary<string, TextBox>();

        public ExtendedLicense License { get; set; }
        public bool ShowLicense { get; set; } = true;
        public string SerialNumber { get; set; }
        public string CustomerId { get; set; }
        public bool EmailOnly { get; set; }
        public Image PublisherLogo { get; set; }
        public LicenseValuesCollection Values { get; set; } = new LicenseValuesCollection();
        public StringCollection Recipients { get; } = new StringCollection();
        public bool IsRegistered { get; }
        public string LicenseFile { get; }

        public void SetControlState(string name, string description, bool enabled) =>
            states.Add(new[] { name, description, enabled.ToString() });

        protected override void OnLoad(EventArgs e)
        {
            var panel = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown, AutoScroll = true };
            if (PublisherLogo != null) panel.Controls.Add(new PictureBox { Image = PublisherLogo, SizeMode = PictureBoxSizeMode.AutoSize });
            if (ShowLicense) panel.Controls.Add(new Label { Text = SerialNumber, AutoSize = true });
            if (!string.IsNullOrEmpty(CustomerId)) panel.Controls.Add(new Label { Text = CustomerId, AutoSize = true });
            if (EmailOnly) foreach (var r in Recipients) panel.Controls.Add(new Label { Text = r, AutoSize = true });
            foreach (var s in states)
            {
                panel.Controls.Add(new Label { Text = s[1], AutoSize = true });
                var box = new TextBox { Text = Values[s[0]], Enabled = bool.Parse(s[2]), Width = 250 };
                boxes[s[0]] = box;
                panel.Controls.Add(box);
            }
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            ok.Click += (o, a) => { foreach (var b in boxes) Values[b.Key] = b.Value.Text; };
            panel.Controls.Add(ok);
            panel.Controls.Add(new Button { Text = "Cancel", DialogResult = DialogResult.Cancel });
            Controls.Add(panel);
            base.OnLoad(e);
        }
    }
}
