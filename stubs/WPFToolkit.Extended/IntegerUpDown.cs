// Stand-in for the WPFToolkit.Extended assembly, which no package registry serves.
// It holds only the IntegerUpDown members that uMark's windows use (Value, Text, Minimum, Maximum,
// ValueChanged), written from those uses: a text box with up and down buttons that keeps an
// integer within its range.
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;

namespace Microsoft.Windows.Controls
{
    /// <summary>An integer field with up and down buttons; Text and Value follow each other.</summary>
    public class IntegerUpDown : Control
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(
            "Value", typeof(int?), typeof(IntegerUpDown),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                OnValueChanged, CoerceValue));

        public static readonly DependencyProperty TextProperty = DependencyProperty.Register(
            "Text", typeof(string), typeof(IntegerUpDown),
            new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnTextChanged));

        public static readonly DependencyProperty MinimumProperty = DependencyProperty.Register(
            "Minimum", typeof(int), typeof(IntegerUpDown), new PropertyMetadata(int.MinValue, OnRangeChanged));

        public static readonly DependencyProperty MaximumProperty = DependencyProperty.Register(
            "Maximum", typeof(int), typeof(IntegerUpDown), new PropertyMetadata(int.MaxValue, OnRangeChanged));

        public static readonly RoutedEvent ValueChangedEvent = EventManager.RegisterRoutedEvent(
            "ValueChanged", RoutingStrategy.Bubble, typeof(RoutedPropertyChangedEventHandler<object>), typeof(IntegerUpDown));

        private bool syncing;

        private static readonly ControlTemplate DefaultTemplate = BuildTemplate();

        static IntegerUpDown()
        {
            FocusableProperty.OverrideMetadata(typeof(IntegerUpDown), new FrameworkPropertyMetadata(false));
        }

        public IntegerUpDown()
        {
            // Set locally so that no theme style for Control replaces it.
            Template = DefaultTemplate;
        }

        public int? Value
        {
            get { return (int?)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        public int Minimum
        {
            get { return (int)GetValue(MinimumProperty); }
            set { SetValue(MinimumProperty, value); }
        }

        public int Maximum
        {
            get { return (int)GetValue(MaximumProperty); }
            set { SetValue(MaximumProperty, value); }
        }

        public event RoutedPropertyChangedEventHandler<object> ValueChanged
        {
            add { AddHandler(ValueChangedEvent, value); }
            remove { RemoveHandler(ValueChangedEvent, value); }
        }

        private static object CoerceValue(DependencyObject d, object baseValue)
        {
            var box = (IntegerUpDown)d;
            var v = (int?)baseValue;
            if (!v.HasValue) return null;
            return Math.Max(box.Minimum, Math.Min(box.Maximum, v.Value));
        }

        private static void OnValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var box = (IntegerUpDown)d;
            var v = (int?)e.NewValue;
            if (!box.syncing)
            {
                box.syncing = true;
                box.Text = v.HasValue ? v.Value.ToString(CultureInfo.CurrentCulture) : "";
                box.syncing = false;
            }
            box.RaiseEvent(new RoutedPropertyChangedEventArgs<object>(e.OldValue, e.NewValue, ValueChangedEvent));
        }

        private static void OnTextChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var box = (IntegerUpDown)d;
            if (box.syncing) return;
            var text = ((string)e.NewValue ?? "").Trim();
            int parsed;
            box.syncing = true;
            if (text.Length == 0) box.Value = null;
            else if (int.TryParse(text, NumberStyles.Integer, CultureInfo.CurrentCulture, out parsed)) box.Value = parsed;
            box.syncing = false;
        }

        private static void OnRangeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            d.CoerceValue(ValueProperty);
        }

        /// <summary>
        /// Steps by a fixed 1 in this stub, where the toolkit's IntegerUpDown steps by its
        /// Increment property.
        /// </summary>
        private void Step(int delta)
        {
            long next = (long)(Value ?? 0) + delta;
            Value = (int)Math.Max(Minimum, Math.Min(Maximum, next));
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            var up = GetTemplateChild("PART_Up") as ButtonBase;
            var down = GetTemplateChild("PART_Down") as ButtonBase;
            var text = GetTemplateChild("PART_Text") as TextBox;
            if (up != null) up.Click += (s, e) => Step(1);
            if (down != null) down.Click += (s, e) => Step(-1);
            if (text != null)
            {
                text.PreviewKeyDown += (s, e) =>
                {
                    if (e.Key == Key.Up) { Step(1); e.Handled = true; }
                    else if (e.Key == Key.Down) { Step(-1); e.Handled = true; }
                };
                // A value the range clipped or text that was no number shows the value again on leaving.
                text.LostFocus += (s, e) =>
                {
                    syncing = true;
                    Text = Value.HasValue ? Value.Value.ToString(CultureInfo.CurrentCulture) : "";
                    syncing = false;
                };
            }
        }

        private static ControlTemplate BuildTemplate()
        {
            var grid = new FrameworkElementFactory(typeof(Grid));
            var col0 = new FrameworkElementFactory(typeof(ColumnDefinition));
            var col1 = new FrameworkElementFactory(typeof(ColumnDefinition));
            col1.SetValue(ColumnDefinition.WidthProperty, new GridLength(16));
            grid.AppendChild(col0);
            grid.AppendChild(col1);
            var row0 = new FrameworkElementFactory(typeof(RowDefinition));
            var row1 = new FrameworkElementFactory(typeof(RowDefinition));
            grid.AppendChild(row0);
            grid.AppendChild(row1);

            var text = new FrameworkElementFactory(typeof(TextBox), "PART_Text");
            text.SetValue(Grid.RowSpanProperty, 2);
            text.SetValue(Control.VerticalContentAlignmentProperty, VerticalAlignment.Center);
            text.SetBinding(TextBox.TextProperty, new Binding("Text")
            {
                RelativeSource = RelativeSource.TemplatedParent,
                Mode = BindingMode.TwoWay,
                UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            });
            grid.AppendChild(text);

            grid.AppendChild(Arrow("PART_Up", 0, "M 0 4 L 4 0 L 8 4 Z"));
            grid.AppendChild(Arrow("PART_Down", 1, "M 0 0 L 8 0 L 4 4 Z"));
            return new ControlTemplate(typeof(IntegerUpDown)) { VisualTree = grid };
        }

        private static FrameworkElementFactory Arrow(string name, int row, string data)
        {
            var button = new FrameworkElementFactory(typeof(RepeatButton), name);
            button.SetValue(Grid.ColumnProperty, 1);
            button.SetValue(Grid.RowProperty, row);
            button.SetValue(UIElement.FocusableProperty, false);
            button.SetValue(Control.PaddingProperty, new Thickness(0));
            var path = new FrameworkElementFactory(typeof(System.Windows.Shapes.Path));
            path.SetValue(System.Windows.Shapes.Shape.FillProperty, System.Windows.Media.Brushes.Black);
            path.SetValue(System.Windows.Shapes.Path.DataProperty, System.Windows.Media.Geometry.Parse(data));
            button.AppendChild(path);
            return button;
        }
    }
}
