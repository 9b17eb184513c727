// Stands in for the DirectShow camera (EspressoLib.DSCapture, DSCaptureForm): the camera's frames are the
// image files of the folder named by ESPRESSO_DEVICE_FOLDER; with none the dialog closes as cancelled.
using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace WeldeVik.Espresso.EspressoLib.DSCapture
{
    public enum PinSelection { Capture, Preview, Still }
}

namespace WeldeVik.Espresso.EspressoLib
{
    public class DSCaptureForm : Form
    {
        public enum Modes { ScanImage, CaptureImage }

        public Modes CaptureMode;
        public string _Brightness;
        public string _Contrast;
        public Size _MaxImageSize;
        public Size _Resolution;
        public Bitmap _Image;
        // The files the device offered (path to path).
        public Hashtable _ImageSourceFiles;
        readonly ListBox frames = new ListBox { Dock = DockStyle.Left, Width = 160 };
        readonly PictureBox view = new PictureBox { Dock = DockStyle.Fill, SizeMode = PictureBoxSizeMode.Zoom };
        readonly Button ok;
        string[] files;

        public DSCaptureForm()
        {
            ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Dock = DockStyle.Bottom };
            Controls.AddRange(new Control[] { view, frames, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
            frames.SelectedIndexChanged += (s, e) => { view.Image?.Dispose(); view.Image = ReadImage(files[frames.SelectedIndex]); };
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            Text = CaptureMode.ToString();
            files = DeviceFolder.Images();
            if (files == null || files.Length == 0) { ok.Enabled = false; DialogResult = DialogResult.Cancel; return; }
            _ImageSourceFiles = new Hashtable();
            foreach (string f in files) _ImageSourceFiles[f] = f;
            frames.Items.AddRange(files.Select(Path.GetFileName).ToArray());
            frames.SelectedIndex = 0;
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            if (DialogResult == DialogResult.OK && frames.SelectedIndex >= 0)
            {
                _Image = Fit(ReadImage(files[frames.SelectedIndex]));
                _Resolution = _Image.Size;
            }
            view.Image?.Dispose();
            view.Image = null;
            base.OnFormClosing(e);
        }

        static Bitmap ReadImage(string file) { using (var image = new Bitmap(file)) return new Bitmap(image); }

        // Scales down, keeping proportions, to fit _MaxImageSize when one is set.
        Bitmap Fit(Bitmap image)
        {
            Size max = _MaxImageSize;
            if (max.Width <= 0 || max.Height <= 0 || (image.Width <= max.Width && image.Height <= max.Height)) return image;
            double r = Math.Min((double)max.Width / image.Width, (double)max.Height / image.Height);
            var fitted = new Bitmap(image, Math.Max(1, (int)(image.Width * r)), Math.Max(1, (int)(image.Height * r)));
            image.Dispose();
            return fitted;
        }
    }
}
