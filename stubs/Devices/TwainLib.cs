// Stands in for the TWAIN scanner library (EspressoLib.TwainLib): the source is the folder named by
// ESPRESSO_DEVICE_FOLDER, whose image files are delivered as DIBs; no folder means no device.
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace WeldeVik.Espresso.EspressoLib.TwainLib
{
    public enum TwRC { Success = 0, Failure = 1, DSXFERDONE = 6 }

    public enum TwainCommand { Not = -1, Null = 0, TransferReady = 1, CloseRequest = 2, CloseOk = 3, DeviceEvent = 4 }

    public class Twain
    {
        IntPtr window;
        string[] source;
        bool pending;

        public bool Trace { get; set; }
        internal string[] Source => source;

        public void Init(IntPtr hwndp) { window = hwndp; Log("Init"); }

        // The device folder is the only source there is to select.
        public bool Select() => DeviceFolder.Images() != null;

        // Opens the source; its transfer (or, with no images, its close request) comes with the window's next message.
        public TwRC Acquire()
        {
            source = DeviceFolder.Images();
            Log("Acquire " + (source == null ? "no device" : source.Length + " image(s)"));
            if (source == null) return TwRC.Failure;
            pending = true;
            Control.FromHandle(window)?.Invalidate();
            return TwRC.Success;
        }

        public TwainCommand PTMMessage(ref Message m)
        {
            if (source == null || !pending) return TwainCommand.Not;
            pending = false;
            return source.Length > 0 ? TwainCommand.TransferReady : TwainCommand.CloseRequest;
        }

        public void CloseSrc() { source = null; pending = false; Log("CloseSrc"); }

        void Log(string text) { if (Trace) System.Diagnostics.Trace.WriteLine("TWAIN " + text); }
    }

    public static class TwainApi
    {
        // One DIB handle (IntPtr) per image of the open source; BitmapFromDib takes and frees each.
        public static ArrayList ImageCollection(Twain twain)
        {
            var dibs = new ArrayList();
            foreach (string file in twain.Source ?? new string[0])
                using (var image = new Bitmap(file)) dibs.Add(Common.DibFromBitmap(image));
            return dibs;
        }
    }

    public static class Common
    {
        // A packed DIB in global memory: BITMAPINFOHEADER, then 32-bit top-down rows.
        internal static IntPtr DibFromBitmap(Bitmap image)
        {
            int w = image.Width, h = image.Height, size = w * h * 4;
            IntPtr dib = Marshal.AllocHGlobal(40 + size);
            Marshal.Copy(new[] { 40, w, -h, 1 | 32 << 16, 0, size, 0, 0, 0, 0 }, 0, dib, 10);
            BitmapData bits = image.LockBits(new Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
            var row = new byte[w * 4];
            for (int y = 0; y < h; y++)
            {
                Marshal.Copy(bits.Scan0 + y * bits.Stride, row, 0, row.Length);
                Marshal.Copy(row, 0, dib + 40 + y * row.Length, row.Length);
            }
            image.UnlockBits(bits);
            return dib;
        }

        // Copies a 24- or 32-bit DIB into a new Bitmap and frees the DIB.
        public static Bitmap BitmapFromDib(IntPtr dib)
        {
            var header = new int[10];
            Marshal.Copy(dib, header, 0, 10);
            int w = header[1], h = header[2], bitCount = header[3] >> 16;
            if (bitCount != 24 && bitCount != 32) throw new NotSupportedException("DIB bit count " + bitCount);
            IntPtr pixels = dib + header[0] + header[8] * 4 + (header[4] == 3 ? 12 : 0);
            Bitmap result;
            using (var view = new Bitmap(w, Math.Abs(h), (w * bitCount / 8 + 3) & ~3, bitCount == 32 ? PixelFormat.Format32bppRgb : PixelFormat.Format24bppRgb, pixels))
                result = new Bitmap(view);
            if (h > 0) result.RotateFlip(RotateFlipType.RotateNoneFlipY);
            Marshal.FreeHGlobal(dib);
            return result;
        }

        public static void UnlockBitmap(Bitmap image) => image?.Dispose();
    }
}

namespace WeldeVik.Espresso.EspressoLib
{
    internal static class DeviceFolder
    {
        static readonly string[] Kinds = { ".bmp", ".jpg", ".jpeg", ".png", ".gif", ".tif", ".tiff" };

        // The image files of the folder named by ESPRESSO_DEVICE_FOLDER, by name; null when none is set (no device).
        internal static string[] Images()
        {
            string folder = Environment.GetEnvironmentVariable("ESPRESSO_DEVICE_FOLDER");
            if (string.IsNullOrEmpty(folder) || !Directory.Exists(folder)) return null;
            return Directory.GetFiles(folder).Where(f => Kinds.Contains(Path.GetExtension(f).ToLowerInvariant()))
                .OrderBy(f => f, StringComparer.OrdinalIgnoreCase).ToArray();
        }
    }
}
