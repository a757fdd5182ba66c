// Stand-in for the AForge.Imaging assembly (and AForge.IntRange), which no package registry serves
// here. It holds only the members that uMark's FilterModule calls, written from those calls:
// ContrastCorrection, HueModifier, LevelsLinear and BrightnessCorrection, each with Apply(Bitmap),
// which returns a new 32 bpp ARGB bitmap with the pixels changed and alpha kept.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace AForge
{
    /// <summary>An inclusive range of integers.</summary>
    public struct IntRange
    {
        public int Min;
        public int Max;

        public IntRange(int min, int max)
        {
            Min = min;
            Max = max;
        }
    }
}

namespace AForge.Imaging.Filters
{
    /// <summary>Base of the filters: copies the source to 32 bpp ARGB and changes each pixel.</summary>
    public abstract class PixelFilter
    {
        public Bitmap Apply(Bitmap image)
        {
            Bitmap result = new Bitmap(image.Width, image.Height, PixelFormat.Format32bppArgb);
            using (Graphics g = Graphics.FromImage(result))
            {
                g.DrawImage(image, new Rectangle(0, 0, image.Width, image.Height));
            }
            BitmapData data = result.LockBits(new Rectangle(0, 0, result.Width, result.Height),
                ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
            byte[] px = new byte[data.Stride * data.Height];
            Marshal.Copy(data.Scan0, px, 0, px.Length);
            for (int y = 0; y < data.Height; y++)
            {
                for (int x = y * data.Stride, end = x + data.Width * 4; x < end; x += 4)
                {
                    // The bytes are stored blue, green, red, alpha.
                    ProcessPixel(ref px[x + 2], ref px[x + 1], ref px[x]);
                }
            }
            Marshal.Copy(px, 0, data.Scan0, px.Length);
            result.UnlockBits(data);
            return result;
        }

        protected abstract void ProcessPixel(ref byte r, ref byte g, ref byte b);
    }

    /// <summary>Maps each channel's input range linearly onto its output range, clipping outside it.</summary>
    public class LevelsLinear : PixelFilter
    {
        public IntRange InRed = new IntRange(0, 255), InGreen = new IntRange(0, 255), InBlue = new IntRange(0, 255);
        public IntRange OutRed = new IntRange(0, 255), OutGreen = new IntRange(0, 255), OutBlue = new IntRange(0, 255);

        public IntRange Input
        {
            set { InRed = InGreen = InBlue = value; }
        }

        public IntRange Output
        {
            set { OutRed = OutGreen = OutBlue = value; }
        }

        protected override void ProcessPixel(ref byte r, ref byte g, ref byte b)
        {
            r = Map(r, InRed, OutRed);
            g = Map(g, InGreen, OutGreen);
            b = Map(b, InBlue, OutBlue);
        }

        private static byte Map(byte v, IntRange inRange, IntRange outRange)
        {
            if (v <= inRange.Min) return (byte)outRange.Min;
            if (v >= inRange.Max) return (byte)outRange.Max;
            double k = (double)(outRange.Max - outRange.Min) / (inRange.Max - inRange.Min);
            return (byte)Math.Round(outRange.Min + (v - inRange.Min) * k);
        }
    }

    /// <summary>
    /// Factor in -127..127. A positive factor stretches factor..255-factor onto 0..255; a negative one
    /// squeezes 0..255 into -factor..255+factor.
    /// </summary>
    public class ContrastCorrection : LevelsLinear
    {
        public ContrastCorrection(int factor)
        {
            factor = Math.Max(-127, Math.Min(127, factor));
            if (factor > 0)
                Input = new IntRange(factor, 255 - factor);
            else
                Output = new IntRange(-factor, 255 + factor);
        }
    }

    /// <summary>Adds adjustValue (-255..255) to each channel, clipping at 0 and 255.</summary>
    public class BrightnessCorrection : LevelsLinear
    {
        public BrightnessCorrection(int adjustValue)
        {
            adjustValue = Math.Max(-255, Math.Min(255, adjustValue));
            if (adjustValue > 0)
            {
                Input = new IntRange(0, 255 - adjustValue);
                Output = new IntRange(adjustValue, 255);
            }
            else
            {
                Input = new IntRange(-adjustValue, 255);
                Output = new IntRange(0, 255 + adjustValue);
            }
        }
    }

    /// <summary>Gives every pixel the hue Hue (0..359 degrees), keeping its saturation and lightness.</summary>
    public class HueModifier : PixelFilter
    {
        public int Hue;

        public HueModifier(int hue)
        {
            Hue = hue;
        }

        protected override void ProcessPixel(ref byte r, ref byte g, ref byte b)
        {
            double rf = r / 255.0, gf = g / 255.0, bf = b / 255.0;
            double max = Math.Max(rf, Math.Max(gf, bf)), min = Math.Min(rf, Math.Min(gf, bf));
            double l = (max + min) / 2, s = 0;
            if (max != min)
                s = l <= 0.5 ? (max - min) / (max + min) : (max - min) / (2 - max - min);
            double q = l < 0.5 ? l * (1 + s) : l + s - l * s, p = 2 * l - q, h = Hue / 360.0;
            r = ToByte(HueToRgb(p, q, h + 1.0 / 3));
            g = ToByte(HueToRgb(p, q, h));
            b = ToByte(HueToRgb(p, q, h - 1.0 / 3));
        }

        private static double HueToRgb(double p, double q, double t)
        {
            if (t < 0) t += 1;
            if (t > 1) t -= 1;
            if (t < 1.0 / 6) return p + (q - p) * 6 * t;
            if (t < 0.5) return q;
            if (t < 2.0 / 3) return p + (q - p) * (2.0 / 3 - t) * 6;
            return p;
        }

        private static byte ToByte(double v)
        {
            return (byte)Math.Round(v * 255);
        }
    }
}
