/*
 * Static System.Drawing image effects, each taking a Bitmap or a string and returning a Bitmap.
 * All the image filters except Rotate and Saturation draw into a new bitmap and leave the input as
 * it was. Rotate and Saturation change the bitmap they are given and return that same instance.
 * The shape effects (rounded corners, TV frame, the two vignettes, border) paint through a
 * GraphicsPath, a texture brush or a path gradient. Sepia and Contrast walk locked pixel buffers
 * with unsafe pointers, while Grayscale and Saturation use a ColorMatrix. The text methods measure
 * the string before drawing, and three of them first measure on a throwaway 10x10 bitmap and then
 * size the returned bitmap from that measure.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Drawing2D;
using System.Drawing;
using System.Drawing.Text;
using System.Drawing.Imaging;
using TextDesignerCSLibrary;

namespace FilterEffects
{
    /// <summary>
    /// Only static methods and no fields, so calls share no state and can run in any order; the
    /// Bitmap each method returns belongs to the caller.
    /// </summary>
    public class Effects
    {

        /// <summary>
        /// Produces a copy of StartImage with the same size, whose four corners are cut to arcs;
        /// pixels outside the rounded outline show BackgroundColor.
        /// </summary>
        public static Bitmap RoundCorners(Bitmap StartImage, int CornerRadius, Color BackgroundColor)
        {
            // AddArc takes the width and height of the arc's bounding box, so the radius is
            // doubled into a diameter: CornerRadius 10 gives a 20x20 box.
            CornerRadius *= 2;
            Bitmap RoundedImage = new Bitmap(StartImage.Width, StartImage.Height);
            using (Graphics g = Graphics.FromImage(RoundedImage))
            {
                g.Clear(BackgroundColor);
                g.SmoothingMode = SmoothingMode.HighQuality;
                g.CompositingQuality = CompositingQuality.HighQuality;
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;

                // A TextureBrush tiles the image from the origin, so each pixel inside the path is
                // painted at the same coordinates it has in StartImage, with no scaling.
                using (Brush brush = new TextureBrush(StartImage))
                {
                    using (GraphicsPath gp = new GraphicsPath())
                    {
                        // The arcs go clockwise from the top-left, starting at 180, 270, 0 and 90
                        // degrees with a 90 degree sweep each. GDI+ joins consecutive arcs with
                        // straight lines, which become the four edges, and FillPath closes the
                        // figure.
                        gp.AddArc(0, 0, CornerRadius, CornerRadius, 180, 90);
                        // The -1 puts the box's right edge on the last pixel column: for width 100
                        // and diameter 20 the box covers x 79 to 99.
                        gp.AddArc(RoundedImage.Width - CornerRadius - 1, 0, CornerRadius, CornerRadius, 270, 90);
                        gp.AddArc(RoundedImage.Width - CornerRadius - 1, RoundedImage.Height - CornerRadius - 1, CornerRadius, CornerRadius, 0, 90);
                        gp.AddArc(0, RoundedImage.Height - CornerRadius - 1, CornerRadius, CornerRadius, 90, 90);
                        g.FillPath(brush, gp);
                    }
                }
                // Returning inside the using disposes only the Graphics; the bitmap itself passes
                // to the caller.
                return RoundedImage;
            }
        }

        //Tv Effect
        public static Bitmap TV(Bitmap StartImage, int CurveHeight, int Margin, Color BackgroundColor)
        {
            // Builds a new same-size image whose content is clipped to an outline with four
            // outward-bowing sides, like an old TV screen; the rest is BackgroundColor.
            Bitmap TVImage = new Bitmap(StartImage.Width, StartImage.Height);
            using (Graphics g = Graphics.FromImage(TVImage))
            {
                g.Clear(BackgroundColor);
                g.SmoothingMode = SmoothingMode.HighQuality;
                g.CompositingQuality = CompositingQuality.HighQuality;
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;

                //Make the TV
                using (Brush brush = new TextureBrush(StartImage))
                {
                    using (GraphicsPath gp = new GraphicsPath())
                    {
                        //Curves
                        PointF[] Top = { new PointF(CurveHeight + Margin, CurveHeight + Margin), 
                            new PointF(StartImage.Width / 2, Margin), 
                            new PointF(StartImage.Width - CurveHeight - Margin, CurveHeight + Margin) };

                        // Corner points are inset by CurveHeight + Margin and side midpoints only
                        // by Margin, so each side bows outward by CurveHeight; with CurveHeight 0
                        // the three points are collinear and the outline becomes a rectangle inset
                        // by Margin.
                        PointF[] Right = { new PointF(StartImage.Width - CurveHeight - Margin, CurveHeight + Margin), 
                                new PointF(StartImage.Width - Margin, StartImage.Height / 2), 
                                new PointF(StartImage.Width - CurveHeight - Margin, StartImage.Height - CurveHeight - Margin) };

                        PointF[] Bottom = { new PointF(StartImage.Width - CurveHeight - Margin, StartImage.Height - CurveHeight - Margin), 
                                new PointF(StartImage.Width / 2, StartImage.Height - Margin), 
                                new PointF(CurveHeight + Margin, StartImage.Height - CurveHeight - Margin) };

                        PointF[] Left = { new PointF(CurveHeight + Margin, StartImage.Height - CurveHeight - Margin), 
                                new PointF(Margin, StartImage.Height / 2), 
                                new PointF(CurveHeight + Margin, CurveHeight + Margin) };

                        // Each AddCurve is a cardinal spline through three points. Every array
                        // ends where the next one starts, so the four curves form one continuous
                        // outline. For a 200x100 image with CurveHeight 10 and Margin 5, the top
                        // runs (15,15) to (100,5) to (185,15), and the right side runs (185,15) to
                        // (195,50) to (185,85).
                        gp.AddCurve(Top);
                        gp.AddCurve(Right);
                        gp.AddCurve(Bottom);
                        gp.AddCurve(Left);

                        // Only the area inside the outline takes image pixels; everything else
                        // keeps the cleared BackgroundColor.
                        g.FillPath(brush, gp);
                        return TVImage;
                    }
                }
            }
        }

        //Adds Vignette
        public static Bitmap Vignette(Bitmap b)
        {
            // Works on a full copy, so the caller's bitmap is unchanged and the image stays
            // visible under the darkening.
            Bitmap b2 = new Bitmap(b);
            using (Graphics g = Graphics.FromImage(b2))
            {
                Rectangle outerRect = new Rectangle(0, 0,
                    b2.Width, b2.Height);
                Rectangle innerRect = outerRect;
                // outerRect starts at (0,0), so this offset moves it by zero and innerRect stays
                // at the origin.
                innerRect.Offset(-innerRect.X, -innerRect.Y);

                // Set to 70.712 % of total width/height
                int w = innerRect.Width - (int)Math.Round(0.70712 * innerRect.Width);
                int h = innerRect.Height - (int)Math.Round(0.70712 * innerRect.Height);
                // Inflate grows each side by w and h. For width 1000, round(707.12) is 707, so w
                // is 293 and the ellipse box runs from -293 to 1293. For a 1000x1000 image the
                // corners then fall inside the ellipse, since (500/793)² twice is about 0.80,
                // which is below 1.
                innerRect.Inflate(w, h);

                using (GraphicsPath gp = new GraphicsPath())
                {
                    gp.AddEllipse(innerRect);

                    // paint the path so the ellipse is filled with
                    using (PathGradientBrush pgb = new
                        PathGradientBrush(gp))
                    {
                        pgb.WrapMode = WrapMode.Tile;
                        // transparent          
                        pgb.CenterColor = Color.FromArgb(0, 0, 0, 0);
                        // solid black              
                        Color[] surroundingColors = new Color[] { Color.FromArgb(255, 0, 0, 0) };
                        pgb.SurroundColors = surroundingColors;
                        // For a path gradient, blend position 0 is the ellipse boundary and 1 its
                        // center, and each factor is the share of the center color. Here the
                        // boundary is solid black, 0.2 inward is 80% transparent, and from 0.4
                        // inward the image is left untouched.
                        Blend blend = new Blend();
                        blend.Positions = new float[] { 0.0F, 0.2F, 0.4F, 0.6F, 0.8F, 1.0F };
                        blend.Factors = new float[] { 0.0F, 0.8F, 1.0F, 1.0F, 1.0F, 1.0F };
                        pgb.Blend = blend;

                        Region oldClip = g.Clip;
                        // The ellipse box is larger than the bitmap, so the fill is clipped to the
                        // image bounds; the previous clip is put back and its Region released
                        // afterwards.
                        g.SetClip(outerRect);
                        g.FillRectangle(pgb, innerRect);
                        g.Clip = oldClip;
                        oldClip.Dispose();
                    }
                }
            }
            return b2;
        }

        //Adds Vignette by color
        public static Bitmap ColorVignette(Bitmap b, Color vColor)
        {
            // Same geometry and clipping as Vignette; only the gradient colors and blend differ.
            Bitmap b2 = new Bitmap(b);
            using (Graphics g = Graphics.FromImage(b2))
            {
                Rectangle outerRect = new Rectangle(0, 0,
                    b2.Width, b2.Height);
                Rectangle innerRect = outerRect;
                innerRect.Offset(-innerRect.X, -innerRect.Y);

                // Set to 70.712 % of total width/height
                int w = innerRect.Width - (int)Math.Round(0.70712 * innerRect.Width);
                int h = innerRect.Height - (int)Math.Round(0.70712 * innerRect.Height);
                innerRect.Inflate(w, h);

                using (GraphicsPath gp = new GraphicsPath())
                {
                    gp.AddEllipse(innerRect);

                    // paint the path so the ellipse is filled with
                    using (PathGradientBrush pgb = new
                        PathGradientBrush(gp))
                    {
                        pgb.WrapMode = WrapMode.Tile;
                        // transparent          
                        pgb.CenterColor = Color.FromArgb(0, 255, 255, 255);
                        // the given color
                        Color[] surroundingColors = new Color[] { vColor };
                        // The edge color is vColor with its own alpha, so a partly transparent
                        // vColor gives a lighter tint at the border.
                        pgb.SurroundColors = surroundingColors;
                        Blend blend = new Blend();
                        // The center share falls to 0.5 at position 0.1 and to 0 at 0.5, so the
                        // tint reaches halfway to the center, deeper than the black vignette's
                        // 0.4.
                        blend.Positions = new float[] { 0.0F, 0.1F, 0.5F, 1.0F };
                        blend.Factors = new float[] { 0.0F, 0.5F, 1.0F, 1.0F };
                        pgb.Blend = blend;

                        Region oldClip = g.Clip;
                        g.SetClip(outerRect);
                        g.FillRectangle(pgb, innerRect);
                        g.Clip = oldClip;
                        oldClip.Dispose();
                    }
                }
            }
            return b2;
        }

        //make image sepia colored
        public static Bitmap Sepia(Bitmap originalImage)
        {
            // The copy gives NewImage the source's size; every pixel in it is overwritten by the
            // loop below.
            Bitmap NewImage = new Bitmap(originalImage);
            // Both bitmaps are locked as 24bpp, so pixels are three bytes each whatever format the
            // source uses; the source is also locked, so it cannot be locked elsewhere until
            // UnlockBits runs. The source is only read, so unlocking writes nothing back to it.
            BitmapData bmOriginalData = originalImage.LockBits(new Rectangle(0, 0, originalImage.Width, originalImage.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
            BitmapData bmNewData = NewImage.LockBits(new Rectangle(0, 0, originalImage.Width, originalImage.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);

            int originalStride = bmOriginalData.Stride;
            IntPtr ptrOriginalData = bmOriginalData.Scan0;
            int newStride = bmNewData.Stride;
            IntPtr ptrNewData = bmNewData.Scan0;

            unsafe
            {
                byte* ptrOriginal = (byte*)ptrOriginalData;
                byte* ptrNew = (byte*)ptrNewData;

                // Bytes of row padding after the last pixel. With width 5, a row holds 15 bytes; a
                // stride padded to 16 leaves an offset of 1. The same value is added to both
                // pointers at the end of each row.
                int offset = (originalStride - (originalImage.Width * 3));
                byte blue;
                byte green;
                byte red;

                for (int y = 0; y < originalImage.Height; y++)
                {
                    for (int x = 0; x < originalImage.Width; x++)
                    {
                        // In a 24bpp buffer each pixel is stored in blue, green, red order.
                        blue = ptrOriginal[0];
                        green = ptrOriginal[1];
                        red = ptrOriginal[2];

                        // Each term is divided by 1000 separately, so each one rounds down. For
                        // white (255,255,255): tRed = 100+196+48 = 344, tGreen = 88+174+42 = 304
                        // and tBlue = 69+136+33 = 238, so after the clamp below the pixel becomes
                        // (255,255,238).
                        int tRed = ((red * 393) / 1000) + ((green * 769) / 1000) + ((blue * 189) / 1000);
                        int tGreen = ((red * 349) / 1000) + ((green * 686) / 1000) + ((blue * 168) / 1000);
                        int tBlue = ((red * 272) / 1000) + ((green * 534) / 1000) + ((blue * 131) / 1000);

                        // All coefficients are positive, so only the upper bound needs clamping
                        // and Convert.ToByte always gets 0 to 255.
                        tBlue = Math.Min(tBlue, 255);
                        tGreen = Math.Min(tGreen, 255);
                        tRed = Math.Min(tRed, 255);

                        ptrNew[0] = Convert.ToByte(tBlue);
                        ptrNew[1] = Convert.ToByte(tGreen);
                        ptrNew[2] = Convert.ToByte(tRed);

                        ptrOriginal += 3;
                        ptrNew += 3;
                    }

                    ptrOriginal += offset;
                    ptrNew += offset;
                }
            }
            // Unlocking NewImage writes the computed bytes back into it; the source was read-only.
            originalImage.UnlockBits(bmOriginalData);
            NewImage.UnlockBits(bmNewData);

            return NewImage;
        }

        /// <summary>
        /// Value is a percentage change: it becomes ((100 + Value) / 100) squared and scales each
        /// channel's distance from mid-gray. Value 0 gives a factor of 1 and no change; Value 50
        /// gives 2.25; Value -100 gives 0, turning every channel into 127.
        /// </summary>
        public static Bitmap Contrast(Bitmap Image, float Value)
        {
            Value = (100.0f + Value) / 100.0f;
            Value *= Value;
            Bitmap NewBitmap = (Bitmap)Image.Clone();
            BitmapData data = NewBitmap.LockBits(
                new Rectangle(0, 0, NewBitmap.Width, NewBitmap.Height),
                ImageLockMode.ReadWrite,
                PixelFormat.Format32bppArgb);
            int Height = NewBitmap.Height;
            int Width = NewBitmap.Width;

            unsafe
            {
                for (int y = 0; y < Height; ++y)
                {
                    // The row start is taken from Stride on every y, so row padding never needs to
                    // be skipped by hand.
                    byte* row = (byte*)data.Scan0 + (y * data.Stride);
                    int columnOffset = 0;
                    for (int x = 0; x < Width; ++x)
                    {
                        byte B = row[columnOffset];
                        byte G = row[columnOffset + 1];
                        byte R = row[columnOffset + 2];

                        float Red = R / 255.0f;
                        float Green = G / 255.0f;
                        float Blue = B / 255.0f;
                        // Example with a factor of 2.25. For R = 200: 0.784 - 0.5 = 0.284, times
                        // 2.25 is 0.639, plus 0.5 is 1.139, times 255 is about 290, clamped to
                        // 255. For R = 50 the result is about -46, clamped to 0.
                        Red = (((Red - 0.5f) * Value) + 0.5f) * 255.0f;
                        Green = (((Green - 0.5f) * Value) + 0.5f) * 255.0f;
                        Blue = (((Blue - 0.5f) * Value) + 0.5f) * 255.0f;

                        // The cast truncates toward zero, and the two comparisons clamp to 0..255
                        // before the byte store.
                        int iR = (int)Red;
                        iR = iR > 255 ? 255 : iR;
                        iR = iR < 0 ? 0 : iR;
                        int iG = (int)Green;
                        iG = iG > 255 ? 255 : iG;
                        iG = iG < 0 ? 0 : iG;
                        int iB = (int)Blue;
                        iB = iB > 255 ? 255 : iB;
                        iB = iB < 0 ? 0 : iB;

                        row[columnOffset] = (byte)iB;
                        row[columnOffset + 1] = (byte)iG;
                        row[columnOffset + 2] = (byte)iR;

                        // Steps four bytes per pixel, matching the 32bpp ARGB lock whatever format
                        // the bitmap has; B, G and R are read at offsets 0 to 2 and the fourth byte
                        // is left as it is.
                        columnOffset += 4;
                    }
                }
            }

            NewBitmap.UnlockBits(data);
            return NewBitmap;
        }

        /// <summary>
        /// Draws the text as an outline-only mask through BmpOutlineText, fills it with
        /// OutlineColor and returns BmpOutlineText's result image. The OutlineText instance is used
        /// only to measure the string.
        /// </summary>
        public static Bitmap GenerateOutlineText(string Text, Font font, int Height, int Width, int Thickness, Color OutlineColor, StringFormat strFormat)
        {
            // The Width x Height bitmap is the render target that Render draws into below.
            using (Bitmap b = new Bitmap(Width, Height)) // Empty Bitmap
            {
                using (Graphics g = Graphics.FromImage(b))
                {
                    //-----------------------------
                    // Settings
                    //-----------------------------
                    g.TextRenderingHint = TextRenderingHint.AntiAlias;
                    g.SmoothingMode = SmoothingMode.AntiAlias;
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                    g.PixelOffsetMode = PixelOffsetMode.HighQuality;
                    g.CompositingQuality = CompositingQuality.HighQuality;
                    g.CompositingMode = CompositingMode.SourceOver;

                    BmpOutlineText bmpOutlineText = new BmpOutlineText();
                    using (OutlineText ot = new OutlineText())
                    {
                        //Set ot.TextOutline. To deactivate outline set 'Thickness' to 0
                        ot.TextOutline(OutlineColor, Color.Transparent, 0);

                        // MeasureString fills sWidth and sHeight. The mask drawn next is 15% wider
                        // and 10 px taller than that measure, so a 200x40 measure gives a 230x50
                        // mask, and Thickness sets the stroke there.
                        float sWidth = 0f, sHeight = 0f;
                        float renderOffX = 0f, renderOffY = 0f;

                        //------------------------------------------
                        // Measure the final string size based on
                        // 'OutlineText' and the given Font.
                        //------------------------------------------

                        ot.MeasureString(g, font.FontFamily, font.Style, (int)font.Size, Text, new Point(0, 0), strFormat, ref renderOffX, ref renderOffY, ref sWidth, ref sHeight);

                        // Draw string to internal mask image.
                        bmpOutlineText.DrawString(g, font.FontFamily, font.Style, (int)font.Size, Text, new Rectangle(0, 0, (int)(sWidth + (0.15) * sWidth), (int)sHeight + 10), strFormat, Thickness, (int)(sWidth + (0.15) * sWidth), (int)sHeight + 10, true, 100);

                        using (Bitmap bmpMask = bmpOutlineText.GetInternalMaskImage())
                        {
                            uint x2, y2, w2, h2, minx, miny, maxx, maxy;
                            // Only the bounds minx, miny, maxx and maxy are used below: the max
                            // values size the fill bitmap, and the min values offset the render.
                            BmpOutlineText.Measure(bmpMask, out x2, out y2, out w2, out h2, out minx, out miny, out maxx, out maxy);

                            List<Color> ColorList = new List<Color>();
                            ColorList.Add(OutlineColor);
                            // The uint bounds are cast to int for the size of the fill bitmap.
                            using (Bitmap gradient = new Bitmap((int)maxx, (int)maxy, PixelFormat.Format32bppArgb))
                            {
                                // The color list holds only OutlineColor.
                                DrawGradient.Draw(gradient, ColorList, false);

                                // Writes into b at the mask's minimum corner, with gradient as the
                                // fill source.
                                bmpOutlineText.Render(0, 0, b, minx, miny, gradient);

                                // The result comes from bmpOutlineText, not from b; b is disposed
                                // when its using block ends.
                                Bitmap ret = bmpOutlineText.GetResultImage();

                                return ret;
                            }
                        }
                    }
                }
            } // using Bitmap b
        }

        /// <summary>
        /// Strokes only the outline of the text with a Pen of width Thickness onto a transparent
        /// bitmap sized from Graphics.MeasureString.
        /// </summary>
        public static Bitmap GenerateOutlineText(string Text, Font font, int Thickness, Color OutlineColor, StringFormat format)
        {
            using (Bitmap b = new Bitmap(10, 10)) // Empty Bitmap
            {
                Graphics g = Graphics.FromImage(b);
                // The 10x10 bitmap exists only to get a Graphics for measuring. The measured size
                // is truncated to whole pixels for b2.
                SizeF strSize = g.MeasureString(Text, font);
                Bitmap b2 = new Bitmap((int)strSize.Width, (int)strSize.Height);
                g.Dispose();
                g = Graphics.FromImage(b2);
                //-----------------------------
                // Settings
                //-----------------------------
                g.TextRenderingHint = TextRenderingHint.AntiAlias;
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                g.PixelOffsetMode = PixelOffsetMode.HighQuality;
                g.CompositingQuality = CompositingQuality.HighQuality;
                g.CompositingMode = CompositingMode.SourceOver;

                GraphicsPath p = new GraphicsPath();

                p.AddString(Text, font.FontFamily, (int)font.Style, font.Size, new Rectangle(0, 0, (int)strSize.Width, (int)strSize.Height), format);

                // Only DrawPath is called, so glyph interiors stay transparent.
                using (Pen pen = new Pen(OutlineColor, Thickness))
                    g.DrawPath(pen, p);

                p.Dispose();
                g.Dispose();
                // The caller's StringFormat is disposed here, so it cannot be reused after this
                // call.
                format.Dispose();

                return b2;

            } // using Bitmap b
        }

        /// <summary>
        /// Renders TextColor text with an extruded shadow in ShadowColor through OutlineText. The
        /// bitmap size comes from the measured string, not from Width and Height.
        /// </summary>
        public static Bitmap Generate3DText(string Text, Font font, int Height, int Width, int Thickness, Color OutlineColor, Color TextColor, Color ShadowColor, int ShadowThickness, Point ShadowOffset, StringFormat strFormat)
        {
            using (Bitmap b = new Bitmap(10, 10)) // Empty Bitmap
            {
                Graphics g = Graphics.FromImage(b);
                OutlineText ot = new OutlineText();
                ot.TextOutline(TextColor, Color.Transparent, 0);
                ot.EnableShadow(true);
                ot.SetNullShadow();
                // The extrusion uses ShadowThickness and ShadowOffset; shadow is enabled first so
                // that it takes part in both measuring and drawing.
                ot.Extrude(ShadowColor, ShadowThickness, ShadowOffset);

                float sWidth = 0f, sHeight = 0f;
                float renderOffX = 0f, renderOffY = 0f;

                ot.MeasureString(g, font.FontFamily, font.Style, (int)font.Size, Text, new Point(0, 0), strFormat, ref renderOffX, ref renderOffY, ref sWidth, ref sHeight);
                // Widened by 11% and made 10 pixels taller to leave space for the extruded shadow
                // that ShadowOffset adds.
                Bitmap b2 = new Bitmap((int)(sWidth + (0.11) * sWidth), (int)(sHeight + 10));

                g.Dispose();
                g = Graphics.FromImage(b2);
                //-----------------------------
                // Settings
                //-----------------------------
                g.TextRenderingHint = TextRenderingHint.AntiAlias;
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                g.PixelOffsetMode = PixelOffsetMode.HighQuality;
                g.CompositingQuality = CompositingQuality.HighQuality;
                g.CompositingMode = CompositingMode.SourceOver;

                // Draws into the whole of b2, the same widened rectangle it was allocated with.
                ot.DrawString(g, font.FontFamily, font.Style, (int)font.Size, Text, new Rectangle(0, 0, (int)(sWidth + (0.11) * sWidth), (int)(sHeight + 10)), strFormat);
                g.Dispose();
                ot.Dispose();

                return b2;
            }
        }
        /// <summary>
        /// Draws TextColor text with an OutlineColor stroke Thickness wide, on a bitmap sized from
        /// the measure rather than from Width and Height.
        /// </summary>
        public static Bitmap GenerateColoredOutlineText(string Text, Font font, int Height, int Width, int Thickness, Color OutlineColor, Color TextColor, StringFormat strFormat)
        {
            using (Bitmap b = new Bitmap(10, 10)) // Empty Bitmap
            {
                Graphics g = Graphics.FromImage(b);
                //-----------------------------
                // Settings
                //-----------------------------
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;

                OutlineText ot = new OutlineText();
                ot.TextOutline(TextColor, OutlineColor, Thickness);
                ot.EnableShadow(false);

                float sWidth = 0f, sHeight = 0f, renderOffX = 0f, renderOffY = 0f;

                ot.MeasureString(g, font.FontFamily, font.Style, (int)font.Size, Text, new Point(0, 0), strFormat, ref renderOffX, ref renderOffY, ref sWidth, ref sHeight);
                // The bitmap is 15% wider and 15 px taller than measured: a 200x40 measure gives
                // 230x55.
                Bitmap b2 = new Bitmap((int)(sWidth + (0.15) * sWidth), (int)sHeight + 15); // Empty Bitmap

                g.Dispose();
                g = Graphics.FromImage(b2);

                //-----------------------------
                // Settings
                //-----------------------------
                g.TextRenderingHint = TextRenderingHint.AntiAlias;
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                g.PixelOffsetMode = PixelOffsetMode.HighQuality;
                g.CompositingQuality = CompositingQuality.HighQuality;
                g.CompositingMode = CompositingMode.SourceOver;

                ot.DrawString(g, font.FontFamily, font.Style, (int)font.Size, Text, new Rectangle(0, 0, (int)(sWidth + (0.15) * sWidth), (int)sHeight + 15), strFormat);

                // Disposes the caller's StringFormat, so it cannot be reused after this call.
                strFormat.Dispose();
                g.Dispose();
                ot.Dispose();

                return b2;

            }
        }

        //Greyscale
        public static Bitmap Grayscale(Bitmap original)
        {
            //create a blank bitmap the same size as original
            Bitmap newBitmap = new Bitmap(original.Width, original.Height);

            //get a graphics object from the new image
            Graphics g = Graphics.FromImage(newBitmap);

            //create the grayscale ColorMatrix
            ColorMatrix colorMatrix = new ColorMatrix(
               new float[][] 
      {
         new float[] {.3f, .3f, .3f, 0, 0},
         new float[] {.59f, .59f, .59f, 0, 0},
         new float[] {.11f, .11f, .11f, 0, 0},
         new float[] {0, 0, 0, 1, 0},
         new float[] {0, 0, 0, 0, 1}
      });

            //create some image attributes
            ImageAttributes attributes = new ImageAttributes();

            //set the color matrix attribute
            attributes.SetColorMatrix(colorMatrix);

            //draw the original image on the new image
            //using the grayscale color matrix
            g.DrawImage(original, new Rectangle(0, 0, original.Width, original.Height),
               0, 0, original.Width, original.Height, GraphicsUnit.Pixel, attributes);

            // The matrix set on attributes makes each of R, G and B equal 0.3R + 0.59G + 0.11B and
            // keeps alpha, so pure red (255,0,0) draws as a gray of about 76.
            attributes.Dispose();
            g.Dispose();

            //return the image
            return newBitmap;
        }

        /// <summary>
        /// Keeps the input size: the image is scaled down into the inner area rather than cropped,
        /// and BorderColor fills the margin.
        /// </summary>
        public static Bitmap Border(Bitmap StartImage, int BorderSize, Color BorderColor)
        {
            Bitmap B = new Bitmap(StartImage.Width, StartImage.Height);
            using (Graphics G = Graphics.FromImage(B))
            {
                G.Clear(BorderColor);
                // For a 100x80 image with BorderSize 5, the image is drawn 90x70 at (5,5).
                G.DrawImage(StartImage, BorderSize, BorderSize, StartImage.Width - BorderSize * 2, StartImage.Height - BorderSize * 2);
                return B;
            }
        }

        //Rotate Image
        public static Bitmap Rotate(Bitmap SourceBmp, int Degree)
        {

            // Rotates clockwise in place. At 90 and 270 width and height swap; any other value
            // leaves the bitmap unchanged, and the same instance is returned in every case.
            switch (Degree)
            {
                case 90:
                    SourceBmp.RotateFlip(RotateFlipType.Rotate90FlipNone);
                    break;
                case 180:
                    SourceBmp.RotateFlip(RotateFlipType.Rotate180FlipNone);
                    break;
                case 270:
                    SourceBmp.RotateFlip(RotateFlipType.Rotate270FlipNone);
                    break;
            }
            return SourceBmp;
        }

        /// <summary>
        /// Blends each pixel between its gray value and its original color. saturation 1 gives the
        /// identity matrix, 0 gives gray, and values above 1 push colors further from gray.
        /// </summary>
        public static Bitmap Saturation(Bitmap bmp, float saturation)
        {
            using (ImageAttributes attributes = new ImageAttributes())
            {
                ColorMatrix matrix = new ColorMatrix();
                // The diagonal holds s times the weight plus saturation, and the off-diagonal
                // cells hold s times the weight of the input channel in that row. At saturation 0
                // every output channel becomes 0.3086R + 0.6094G + 0.082B.
                float s = 1.0f - saturation;
                matrix[0, 0] = s * 0.3086f + saturation;
                matrix[0, 1] = s * 0.3086f;
                matrix[0, 2] = s * 0.3086f;
                matrix[1, 0] = s * 0.6094f;
                matrix[1, 1] = s * 0.6094f + saturation;
                matrix[1, 2] = s * 0.6094f;
                matrix[2, 0] = s * 0.082f;
                matrix[2, 1] = s * 0.082f;
                matrix[2, 2] = s * 0.082f + saturation;
                attributes.SetColorMatrix(matrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);

                // The bitmap is drawn onto itself through the matrix, so the caller's bitmap is
                // changed and then returned.
                using (Graphics g = Graphics.FromImage(bmp))
                    g.DrawImage(bmp, new Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, attributes);
            }

            return bmp;
        }

    }
}
