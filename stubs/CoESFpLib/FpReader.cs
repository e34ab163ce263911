// Stand-in for the fingerprint reader device (CoESFpDriverLib / CoESFpAppLib COM classes, reached by ProgId through
// CreateObject): a finger is a template handed to Press; the reader returns it as the image, and matching compares
// templates byte for byte, so equal templates match.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace CoESFpDriverLib
{
    public interface IESFpDriver
    {
        int BindDevice();
        int ReadFpImage(ref byte[] image);
        void CancelReadFpImage();
    }

    [ProgId("CoESFpDriverLib.ESFpDriver")]
    public class ESFpDriverClass : IESFpDriver
    {
        static readonly Queue<string> fingers = new Queue<string>();
        static bool cancelled;
        static int reading;

        /// <summary>Puts a finger on the reader: the next read returns this template.</summary>
        public static void Press(string template)
        {
            lock (fingers) { fingers.Enqueue(template); Monitor.PulseAll(fingers); }
        }

        /// <summary>Whether a read is waiting for a finger.</summary>
        public static bool Reading { get { lock (fingers) return reading > 0; } }

        /// <summary>The reader is always plugged in.</summary>
        public int BindDevice() { return 1; }

        /// <summary>Waits for a finger; 0 when one was read, 1 when the read was cancelled.</summary>
        public int ReadFpImage(ref byte[] image)
        {
            string finger;
            lock (fingers)
            {
                reading++;
                while (fingers.Count == 0 && !cancelled) Monitor.Wait(fingers);
                reading--;
                if (cancelled) { cancelled = false; return 1; }
                finger = fingers.Dequeue();
            }
            Array.Clear(image, 0, image.Length);
            var bytes = Encoding.Default.GetBytes(finger);
            Array.Copy(bytes, image, Math.Min(bytes.Length, Math.Min(FpSizes.Template, image.Length)));
            return 0;
        }

        public void CancelReadFpImage()
        {
            // Only a read in progress is cancelled.
            lock (fingers) { cancelled = reading > 0; Monitor.PulseAll(fingers); }
        }
    }

    internal static class FpSizes
    {
        internal const int ImageX = 64, ImageY = 64, Template = 64;
    }
}

namespace CoESFpAppLib
{
    using CoESFpDriverLib;

    public interface IESFpApp
    {
        void GetSize(ref int imageX, ref int imageY, ref int templateSize);
        int SaveFpImageToFile(byte[] image, string fileName);
        int GetFpFeatureFromImage(byte[] image, ref byte[] feature);
        int GetFpTemplate(byte[] features, ref byte[] template);
        int MatchFpFeatures(byte[] templates, int count, byte[] feature);
    }

    [ProgId("CoESFpAppLib.ESFpApp")]
    public class ESFpAppClass : IESFpApp
    {
        const int T = FpSizes.Template;

        public void GetSize(ref int imageX, ref int imageY, ref int templateSize)
        {
            imageX = FpSizes.ImageX; imageY = FpSizes.ImageY; templateSize = T;
        }

        /// <summary>Writes the image as a grey bitmap, imageX pixels a row.</summary>
        public int SaveFpImageToFile(byte[] image, string fileName)
        {
            using (var bmp = new Bitmap(FpSizes.ImageX, FpSizes.ImageY))
            {
                for (int i = 0; i < FpSizes.ImageX * FpSizes.ImageY && i < image.Length; i++)
                    bmp.SetPixel(i % FpSizes.ImageX, i / FpSizes.ImageX, Color.FromArgb(255 - image[i], 255 - image[i], 255 - image[i]));
                bmp.Save(fileName, ImageFormat.Bmp);
            }
            return 1;
        }

        /// <summary>The feature is the image's first templateSize bytes; 1 when a finger was on it, 0 for a blank image.</summary>
        public int GetFpFeatureFromImage(byte[] image, ref byte[] feature)
        {
            feature = Slot(image, 0);
            return Array.Exists(feature, b => b != 0) ? 1 : 0;
        }

        /// <summary>Three features laid end to end make a template when all three are equal.</summary>
        public int GetFpTemplate(byte[] features, ref byte[] template)
        {
            var first = Slot(features, 0);
            if (!Array.Exists(first, b => b != 0) || !Same(first, Slot(features, T)) || !Same(first, Slot(features, 2 * T))) return 0;
            template = first;
            return 1;
        }

        /// <summary>The index of the first of count templates equal to the feature, or -1.</summary>
        public int MatchFpFeatures(byte[] templates, int count, byte[] feature)
        {
            var f = Slot(feature, 0);
            for (int i = 0; i < count; i++)
                if (Same(Slot(templates, i * T), f)) return i;
            return -1;
        }

        static byte[] Slot(byte[] data, int start)
        {
            var slot = new byte[T];
            if (start < data.Length) Array.Copy(data, start, slot, 0, Math.Min(T, data.Length - start));
            return slot;
        }

        static bool Same(byte[] a, byte[] b)
        {
            for (int i = 0; i < T; i++) if (a[i] != b[i]) return false;
            return true;
        }
    }
}

namespace CoESFpAppLib_x64
{
    /// <summary>The device library's event interface (the type library's events are not known here).</summary>
    public interface _IESFpAppEvents_Event { }

    internal sealed partial class _IESFpAppEvents_EventProvider
    {
        /// <summary>Lets go of the connection point and the listeners.</summary>
        private void Finalize()
        {
            m_ConnectionPoint = null;
            m_aEventSinkHelpers = null;
        }
    }
}
