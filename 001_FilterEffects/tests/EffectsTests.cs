/*
 * Checks each effect of Effects on bitmaps cleared to one colour by sampling a few pixels, not by
 * comparing whole images. Filled builds the inputs, 60 by 40 ARGB unless told otherwise, so most
 * tests read (0,0) as a corner and (30,20) as the centre. Near compares red, green and blue within
 * a tolerance. CountNear uses Near to count opaque pixels, which shows that text of a given colour
 * was drawn. The four text tests share TextFont.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using Xunit;

namespace FilterEffects.Tests
{
    public class EffectsTests
    {
        /// <summary>
        /// The Graphics is disposed before the bitmap is returned, so callers get a bitmap they can
        /// lock or draw on again.
        /// </summary>
        private static Bitmap Filled(Color color, int width = 60, int height = 40)
        {
            var bitmap = new Bitmap(width, height, PixelFormat.Format32bppArgb);
            using (var g = Graphics.FromImage(bitmap)) g.Clear(color);
            return bitmap;
        }

        /// <summary>
        /// Alpha is ignored, and the bound is inclusive: at the default 8, channels of 100 and 108
        /// match but 100 and 109 do not.
        /// </summary>
        private static bool Near(Color a, Color b, int tolerance = 8)
        {
            return Math.Abs(a.R - b.R) <= tolerance && Math.Abs(a.G - b.G) <= tolerance && Math.Abs(a.B - b.B) <= tolerance;
        }

        /// <summary>
        /// Only pixels with alpha above 128 count, so transparent background and faint anti-aliased
        /// edges are left out. The default tolerance of 40 is wider than Near's 8, so blended edge
        /// pixels of the glyphs still count.
        /// </summary>
        private static int CountNear(Bitmap bitmap, Color color, int tolerance = 40)
        {
            int count = 0;
            for (int y = 0; y < bitmap.Height; y++)
                for (int x = 0; x < bitmap.Width; x++)
                {
                    Color c = bitmap.GetPixel(x, y);
                    if (c.A > 128 && Near(c, color, tolerance)) count++;
                }
            return count;
        }

        private static readonly Font TextFont = new Font(FontFamily.GenericSansSerif, 24, FontStyle.Bold);

        [Fact]
        public void SepiaTintsGreyRedAboveBlue()
        {
            Color c = Effects.Sepia(Filled(Color.FromArgb(100, 100, 100))).GetPixel(1, 1);
            Assert.True(c.R > c.G && c.G > c.B);
        }

        [Fact]
        public void SepiaLeavesTheSourceAlphaAlone()
        {
            // The return value is ignored; only the source is read back, and its alpha of 128 must
            // survive the call.
            Bitmap source = Filled(Color.FromArgb(128, 100, 100, 100));
            Effects.Sepia(source);
            Assert.Equal(128, source.GetPixel(1, 1).A);
        }

        [Fact]
        public void RoundCornersLeavesCornerInBackgroundAndCentreUnchanged()
        {
            // With a radius of 10, pixel (0,0) lies outside the rounded shape and must show the
            // background.
            Bitmap result = Effects.RoundCorners(Filled(Color.Red), 10, Color.Blue);
            Assert.True(Near(result.GetPixel(0, 0), Color.Blue));
            Assert.True(Near(result.GetPixel(30, 20), Color.Red));
        }

        [Fact]
        public void TVCurvesTheEdgesIntoTheBackground()
        {
            Bitmap result = Effects.TV(Filled(Color.Red), 5, 3, Color.Black);
            Assert.True(Near(result.GetPixel(0, 0), Color.Black));
            Assert.True(Near(result.GetPixel(30, 20), Color.Red));
        }

        [Fact]
        public void VignetteDarkensCornersNotCentre()
        {
            // White is 255, so the corner must lose more than 155 in red while the centre stays
            // within 8 of white.
            Bitmap result = Effects.Vignette(Filled(Color.White));
            Assert.True(result.GetPixel(0, 0).R < 100);
            Assert.True(Near(result.GetPixel(30, 20), Color.White));
        }

        [Fact]
        public void ColorVignetteTintsCornersWithTheColour()
        {
            Bitmap result = Effects.ColorVignette(Filled(Color.White), Color.Blue);
            Color corner = result.GetPixel(0, 0);
            Assert.True(corner.B > corner.R + 100);
            Assert.True(Near(result.GetPixel(30, 20), Color.White));
        }

        [Fact]
        public void ContrastSpreadsValuesAwayFromMidGrey()
        {
            Bitmap source = Filled(Color.FromArgb(80, 80, 80));
            // The 10 by 10 light-grey square in the top-left corner gives a bright sample at (5,5)
            // beside the dark 80 grey.
            using (var g = Graphics.FromImage(source)) g.FillRectangle(Brushes.LightGray, 0, 0, 10, 10);
            Bitmap result = Effects.Contrast(source, 50);
            Assert.True(result.GetPixel(30, 20).R < 80);
            Assert.True(result.GetPixel(5, 5).R > Color.LightGray.R);
            // The source must still hold 80 afterwards, so Contrast has to write into a new
            // bitmap, not into its input.
            Assert.Equal(80, source.GetPixel(30, 20).R);
        }

        [Fact]
        public void ContrastChangesEveryPixelOfA24BitImageAlike()
        {
            // Width 5 gives 15 bytes of pixels in a 16-byte row.
            Bitmap source = new Bitmap(5, 3, PixelFormat.Format24bppRgb);
            using (var g = Graphics.FromImage(source)) g.Clear(Color.FromArgb(80, 80, 80));
            Bitmap result = Effects.Contrast(source, 50);
            // Every pixel, including the last one in each padded row, must come out as exactly 20
            // from 80. A pixel read or written at the wrong row offset would fail here.
            for (int y = 0; y < 3; y++)
                for (int x = 0; x < 5; x++)
                    Assert.Equal(Color.FromArgb(20, 20, 20).ToArgb(), result.GetPixel(x, y).ToArgb());
        }

        [Fact]
        public void GrayscaleGivesEqualChannels()
        {
            // The range 90 to 110 admits both a weighted luminance (0.299·200 + 0.587·40 +
            // 0.114·90 ≈ 94) and the plain mean of 110.
            Color c = Effects.Grayscale(Filled(Color.FromArgb(200, 40, 90))).GetPixel(5, 5);
            Assert.Equal(c.R, c.G);
            Assert.Equal(c.G, c.B);
            Assert.InRange(c.R, 90, 110);
        }

        [Fact]
        public void BorderFramesTheImageAndKeepsItsSize()
        {
            Bitmap result = Effects.Border(Filled(Color.Red), 5, Color.Green);
            // The frame is drawn inside the image, so the size stays 60 by 40 and pixel (2,2) lies
            // within the 5-pixel border.
            Assert.Equal(new Size(60, 40), result.Size);
            Assert.True(Near(result.GetPixel(2, 2), Color.Green));
            Assert.True(Near(result.GetPixel(30, 20), Color.Red));
        }

        [Fact]
        public void RotateTurnsOnlyByQuarterTurns()
        {
            // A 90-degree turn swaps the sides to 40 by 60, while 45 degrees must leave the size
            // at 60 by 40.
            Assert.Equal(new Size(40, 60), Effects.Rotate(Filled(Color.Red), 90).Size);
            Assert.Equal(new Size(60, 40), Effects.Rotate(Filled(Color.Red), 45).Size);
        }

        [Fact]
        public void SaturationZeroGivesGrey()
        {
            Color c = Effects.Saturation(Filled(Color.FromArgb(200, 40, 90)), 0f).GetPixel(5, 5);
            // Each channel may differ from the next by up to 2, which allows for rounding.
            Assert.True(Math.Abs(c.R - c.G) <= 2 && Math.Abs(c.G - c.B) <= 2);
        }

        [Fact]
        public void GenerateOutlineTextDrawsOutlineColouredPixels()
        {
            Bitmap result = Effects.GenerateOutlineText("Mark", TextFont, 80, 200, 2, Color.Red, new StringFormat());
            Assert.True(CountNear(result, Color.Red) > 20);
        }

        [Fact]
        public void GenerateOutlineTextPathDrawsOnlyTheOutline()
        {
            Bitmap result = Effects.GenerateOutlineText("Mark", TextFont, 2, Color.Blue, new StringFormat());
            Assert.True(CountNear(result, Color.Blue) > 20);
            // This overload must leave the background transparent, so the corner's alpha is 0.
            Assert.Equal(0, result.GetPixel(0, 0).A);
        }

        [Fact]
        public void Generate3DTextDrawsTextOverItsExtrusion()
        {
            // With an outline thickness of 0, only the yellow face and the blue extrusion are
            // drawn. Blue needs only 5 pixels, against 20 for yellow, because the face covers most
            // of the extrusion.
            Bitmap result = Effects.Generate3DText("Mark", TextFont, 80, 200, 0, Color.Black, Color.Yellow, Color.Blue, 4, new Point(4, 4), new StringFormat());
            Assert.True(CountNear(result, Color.Yellow) > 20);
            Assert.True(CountNear(result, Color.Blue) > 5);
        }

        [Fact]
        public void GenerateColoredOutlineTextFillsAndOutlines()
        {
            // The fill (yellow) and the outline (blue) must each show on more than 20 opaque
            // pixels.
            Bitmap result = Effects.GenerateColoredOutlineText("Mark", TextFont, 80, 200, 3, Color.Blue, Color.Yellow, new StringFormat());
            Assert.True(CountNear(result, Color.Yellow) > 20);
            Assert.True(CountNear(result, Color.Blue) > 20);
        }
    }
}
