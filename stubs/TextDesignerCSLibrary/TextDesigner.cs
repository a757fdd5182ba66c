// Stand-in for the TextDesignerCSLibrary assembly, which no package registry serves.
// It holds only the members that FilterEffects.Effects calls, written from those calls, and draws
// outlined, shadowed, extruded and gradient-filled text for real with GDI+ paths.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace TextDesignerCSLibrary
{
    /// <summary>Draws text as a path: filled, outlined, with a flat shadow or an extrusion.</summary>
    public class OutlineText : IDisposable
    {
        private Color textColor = Color.Black;
        private Color outlineColor = Color.Transparent;
        private int thickness;
        private bool shadow;
        private Color shadowColor = Color.FromArgb(128, 0, 0, 0);
        private Point shadowOffset = new Point(4, 4);
        private int extrudeDepth;

        public void TextOutline(Color text, Color outline, int outlineThickness)
        {
            textColor = text;
            outlineColor = outline;
            thickness = outlineThickness;
        }

        public void EnableShadow(bool enable)
        {
            shadow = enable;
        }

        /// <summary>Clears the flat shadow, so only an extrusion is drawn behind the text.</summary>
        public void SetNullShadow()
        {
            shadowColor = Color.Transparent;
            extrudeDepth = 0;
        }

        /// <summary>Draws the text's path again and again from the offset back to the text, in the colour given.</summary>
        public void Extrude(Color color, int depth, Point offset)
        {
            shadowColor = color;
            extrudeDepth = Math.Max(1, depth);
            shadowOffset = offset;
        }

        private static GraphicsPath TextPath(FontFamily family, FontStyle style, int size, string text, RectangleF rect, StringFormat format)
        {
            GraphicsPath path = new GraphicsPath();
            path.AddString(text, family, (int)style, size, rect, format);
            return path;
        }

        public void MeasureString(Graphics g, FontFamily family, FontStyle style, int size, string text, Point origin, StringFormat format,
            ref float offsetX, ref float offsetY, ref float width, ref float height)
        {
            using (GraphicsPath path = new GraphicsPath())
            {
                path.AddString(text, family, (int)style, size, origin, format);
                RectangleF bounds = path.GetBounds();
                float pad = thickness;
                float shadowX = shadow ? Math.Abs(shadowOffset.X) : 0;
                float shadowY = shadow ? Math.Abs(shadowOffset.Y) : 0;
                offsetX = bounds.X - pad;
                offsetY = bounds.Y - pad;
                width = bounds.Right + pad + shadowX - origin.X;
                height = bounds.Bottom + pad + shadowY - origin.Y;
            }
        }

        public void DrawString(Graphics g, FontFamily family, FontStyle style, int size, string text, Rectangle rect, StringFormat format)
        {
            using (GraphicsPath path = TextPath(family, style, size, text, rect, format))
            {
                if (shadow && shadowColor.A > 0)
                {
                    using (Brush shadowBrush = new SolidBrush(shadowColor))
                    {
                        int steps = Math.Max(1, extrudeDepth);
                        for (int i = steps; i >= 1; i--)
                        {
                            GraphicsState state = g.Save();
                            g.TranslateTransform(shadowOffset.X * i / (float)steps, shadowOffset.Y * i / (float)steps);
                            g.FillPath(shadowBrush, path);
                            g.Restore(state);
                        }
                    }
                }
                using (Brush textBrush = new SolidBrush(textColor))
                    g.FillPath(textBrush, path);
                if (thickness > 0 && outlineColor.A > 0)
                {
                    using (Pen pen = new Pen(outlineColor, thickness) { LineJoin = LineJoin.Round })
                        g.DrawPath(pen, path);
                }
            }
        }

        public void Dispose()
        {
        }
    }

    /// <summary>Draws text's outline into a mask image, then paints a texture through that mask.</summary>
    public class BmpOutlineText
    {
        private Bitmap mask;
        private Bitmap result;

        /// <summary>Draws the outline of the text, thickness wide, as white on black into a width by height mask.</summary>
        public bool DrawString(Graphics g, FontFamily family, FontStyle style, int size, string text, Rectangle rect, StringFormat format,
            int thickness, int width, int height, bool antiAlias, int opacityPercent)
        {
            if (mask != null) mask.Dispose();
            mask = new Bitmap(Math.Max(1, width), Math.Max(1, height), PixelFormat.Format32bppArgb);
            int level = Math.Max(0, Math.Min(255, opacityPercent * 255 / 100));
            using (Graphics mg = Graphics.FromImage(mask))
            using (GraphicsPath path = new GraphicsPath())
            using (Pen pen = new Pen(Color.FromArgb(level, level, level), Math.Max(1, thickness)) { LineJoin = LineJoin.Round })
            {
                mg.Clear(Color.Black);
                mg.SmoothingMode = antiAlias ? SmoothingMode.AntiAlias : SmoothingMode.None;
                path.AddString(text, family, (int)style, size, rect, format);
                mg.DrawPath(pen, path);
            }
            return true;
        }

        public Bitmap GetInternalMaskImage()
        {
            return mask == null ? null : (Bitmap)mask.Clone();
        }

        /// <summary>The box of the mask's lit pixels: its place and size, its top-left and its bottom-right (exclusive) corner.</summary>
        public static void Measure(Bitmap mask, out uint x, out uint y, out uint width, out uint height,
            out uint minX, out uint minY, out uint maxX, out uint maxY)
        {
            int left = mask.Width, top = mask.Height, right = -1, bottom = -1;
            for (int py = 0; py < mask.Height; py++)
                for (int px = 0; px < mask.Width; px++)
                {
                    if (mask.GetPixel(px, py).R == 0) continue;
                    if (px < left) left = px;
                    if (py < top) top = py;
                    if (px > right) right = px;
                    if (py > bottom) bottom = py;
                }
            if (right < 0) { left = top = 0; right = bottom = -1; }
            minX = x = (uint)left;
            minY = y = (uint)top;
            maxX = (uint)(right + 1);
            maxY = (uint)(bottom + 1);
            width = maxX - minX;
            height = maxY - minY;
        }

        /// <summary>Paints texture through the mask onto dest, the mask's point (minX, minY) at (x, y); the result is kept.</summary>
        public void Render(int x, int y, Bitmap dest, uint minX, uint minY, Bitmap texture)
        {
            for (int my = (int)minY; my < mask.Height && my < texture.Height; my++)
                for (int mx = (int)minX; mx < mask.Width && mx < texture.Width; mx++)
                {
                    int alpha = mask.GetPixel(mx, my).R;
                    if (alpha == 0) continue;
                    int dx = x + mx - (int)minX, dy = y + my - (int)minY;
                    if (dx < 0 || dy < 0 || dx >= dest.Width || dy >= dest.Height) continue;
                    Color src = texture.GetPixel(mx, my);
                    Color back = dest.GetPixel(dx, dy);
                    int a = src.A * alpha / 255;
                    int outA = a + back.A * (255 - a) / 255;
                    Func<int, int, int> mix = (s, b) => outA == 0 ? 0 : (s * a + b * back.A * (255 - a) / 255) / outA;
                    dest.SetPixel(dx, dy, Color.FromArgb(outA, mix(src.R, back.R), mix(src.G, back.G), mix(src.B, back.B)));
                }
            if (result != null) result.Dispose();
            result = (Bitmap)dest.Clone();
        }

        public Bitmap GetResultImage()
        {
            return result;
        }
    }

    public static class DrawGradient
    {
        /// <summary>Fills the bitmap with the colours given, blended evenly across it (downwards, or across when horizontal).</summary>
        public static void Draw(Bitmap bitmap, List<Color> colors, bool horizontal)
        {
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                Rectangle all = new Rectangle(0, 0, bitmap.Width, bitmap.Height);
                if (colors.Count == 1)
                {
                    using (Brush solid = new SolidBrush(colors[0])) g.FillRectangle(solid, all);
                    return;
                }
                using (LinearGradientBrush brush = new LinearGradientBrush(all, colors[0], colors[colors.Count - 1],
                    horizontal ? LinearGradientMode.Horizontal : LinearGradientMode.Vertical))
                {
                    ColorBlend blend = new ColorBlend(colors.Count);
                    for (int i = 0; i < colors.Count; i++)
                    {
                        blend.Colors[i] = colors[i];
                        blend.Positions[i] = i / (float)(colors.Count - 1);
                    }
                    brush.InterpolationColors = blend;
                    g.FillRectangle(brush, all);
                }
            }
        }
    }
}
