// Stand-in for the Gma.QrCodeNet.Encoding assembly, which no package registry serves.
// It holds only the QrCodeGeoControl members that uMark's main window uses (Text, LightBrush,
// DarkBrush and the size it is given), written from those uses. The QRCoder package computes the
// modules; this control draws them as one geometry, square, scaled to the control's size.
using System;
using System.Windows;
using System.Windows.Media;
using QRCoder;

namespace Gma.QrCodeNet.Encoding.Windows.WPF
{
    /// <summary>Draws the QR code of Text: dark modules with DarkBrush on LightBrush.</summary>
    public class QrCodeGeoControl : FrameworkElement
    {
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register(
            "Text", typeof(string), typeof(QrCodeGeoControl),
            new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, OnTextChanged));

        public static readonly DependencyProperty LightBrushProperty = DependencyProperty.Register(
            "LightBrush", typeof(Brush), typeof(QrCodeGeoControl),
            new FrameworkPropertyMetadata(Brushes.White, FrameworkPropertyMetadataOptions.AffectsRender));

        public static readonly DependencyProperty DarkBrushProperty = DependencyProperty.Register(
            "DarkBrush", typeof(Brush), typeof(QrCodeGeoControl),
            new FrameworkPropertyMetadata(Brushes.Black, FrameworkPropertyMetadataOptions.AffectsRender));

        private QRCodeData modules;

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        public Brush LightBrush
        {
            get { return (Brush)GetValue(LightBrushProperty); }
            set { SetValue(LightBrushProperty, value); }
        }

        public Brush DarkBrush
        {
            get { return (Brush)GetValue(DarkBrushProperty); }
            set { SetValue(DarkBrushProperty, value); }
        }

        private static void OnTextChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var control = (QrCodeGeoControl)d;
            var text = (string)e.NewValue;
            if (string.IsNullOrEmpty(text)) { control.modules = null; return; }
            using (var generator = new QRCodeGenerator())
                control.modules = generator.CreateQrCode(text, QRCodeGenerator.ECCLevel.M);
        }

        /// <summary>The modules as one geometry, one unit a module, quiet zone included.</summary>
        internal static Geometry ModuleGeometry(QRCodeData data, out int count)
        {
            var matrix = data.ModuleMatrix;
            count = matrix.Count;
            var geometry = new StreamGeometry();
            using (var ctx = geometry.Open())
            {
                for (int y = 0; y < count; y++)
                    for (int x = 0; x < count; x++)
                        if (matrix[y][x])
                        {
                            ctx.BeginFigure(new Point(x, y), true, true);
                            ctx.LineTo(new Point(x + 1, y), false, false);
                            ctx.LineTo(new Point(x + 1, y + 1), false, false);
                            ctx.LineTo(new Point(x, y + 1), false, false);
                        }
            }
            geometry.Freeze();
            return geometry;
        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            double side = Math.Min(ActualWidth, ActualHeight);
            if (modules == null || side <= 0) return;
            int count;
            var geometry = ModuleGeometry(modules, out count);
            double scale = side / count;
            drawingContext.DrawRectangle(LightBrush, null, new Rect(0, 0, side, side));
            drawingContext.PushTransform(new ScaleTransform(scale, scale));
            drawingContext.DrawGeometry(DarkBrush, null, geometry);
            drawingContext.Pop();
        }
    }
}
