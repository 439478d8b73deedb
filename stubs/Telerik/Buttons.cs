// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    /// <summary>A push button.</summary>
    public class RadButton : Button { }

    /// <summary>A group box.</summary>
    public class GroupBox : System.Windows.Controls.GroupBox { }

    /// <summary>An expander.</summary>
    public class RadExpander : Expander { }

    /// <summary>Shows one glyph (a character of a symbol font) in the element's foreground.</summary>
    public class RadGlyph : TextBlock
    {
        public static readonly DependencyProperty GlyphProperty = DependencyProperty.Register(
            "Glyph", typeof(string), typeof(RadGlyph), new PropertyMetadata(null, (d, e) => ((RadGlyph)d).Text = (string)e.NewValue));

        public string Glyph
        {
            get { return (string)GetValue(GlyphProperty); }
            set { SetValue(GlyphProperty, value); }
        }
    }

    /// <summary>Shows its content and, while IsBusy, a busy message over it that blocks input.</summary>
    public class RadBusyIndicator : ContentControl
    {
        private readonly System.Windows.Threading.DispatcherTimer showTimer;

        public static readonly DependencyProperty IsBusyProperty = DependencyProperty.Register(
            "IsBusy", typeof(bool), typeof(RadBusyIndicator), new PropertyMetadata(false, (d, e) => ((RadBusyIndicator)d).OnIsBusyChanged()));
        public static readonly DependencyProperty BusyContentProperty = DependencyProperty.Register(
            "BusyContent", typeof(object), typeof(RadBusyIndicator), new PropertyMetadata("Loading..."));
        public static readonly DependencyProperty DisplayAfterProperty = DependencyProperty.Register(
            "DisplayAfter", typeof(System.TimeSpan), typeof(RadBusyIndicator), new PropertyMetadata(System.TimeSpan.FromMilliseconds(100)));
        private static readonly DependencyPropertyKey IsBusyIndicationVisiblePropertyKey = DependencyProperty.RegisterReadOnly(
            "IsBusyIndicationVisible", typeof(bool), typeof(RadBusyIndicator), new PropertyMetadata(false));
        public static readonly DependencyProperty IsBusyIndicationVisibleProperty = IsBusyIndicationVisiblePropertyKey.DependencyProperty;

        public RadBusyIndicator()
        {
            showTimer = new System.Windows.Threading.DispatcherTimer();
            showTimer.Tick += (s, e) => { showTimer.Stop(); ShowIndication(IsBusy); };
            Template = OverlayTemplate();
        }

        /// <summary>The content, and over it (while IsBusyIndicationVisible) a shaded layer with BusyContent and a running bar.</summary>
        private static ControlTemplate OverlayTemplate()
        {
            FrameworkElementFactory root = new FrameworkElementFactory(typeof(Grid));
            FrameworkElementFactory content = new FrameworkElementFactory(typeof(ContentPresenter));
            root.AppendChild(content);

            FrameworkElementFactory shade = new FrameworkElementFactory(typeof(Border));
            shade.SetValue(Border.BackgroundProperty, new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(0x60, 0xFF, 0xFF, 0xFF)));
            shade.SetBinding(UIElement.VisibilityProperty, new System.Windows.Data.Binding("IsBusyIndicationVisible")
            {
                RelativeSource = System.Windows.Data.RelativeSource.TemplatedParent,
                Converter = new BooleanToVisibilityConverter(),
            });
            FrameworkElementFactory box = new FrameworkElementFactory(typeof(Border));
            box.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center);
            box.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
            box.SetValue(Border.BackgroundProperty, SystemColors.WindowBrush);
            box.SetValue(Border.BorderBrushProperty, SystemColors.ActiveBorderBrush);
            box.SetValue(Border.BorderThicknessProperty, new Thickness(1));
            box.SetValue(Border.PaddingProperty, new Thickness(12, 8, 12, 8));
            FrameworkElementFactory stack = new FrameworkElementFactory(typeof(StackPanel));
            FrameworkElementFactory message = new FrameworkElementFactory(typeof(ContentPresenter));
            message.SetValue(ContentPresenter.ContentProperty, new TemplateBindingExtension(BusyContentProperty));
            message.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center);
            FrameworkElementFactory bar = new FrameworkElementFactory(typeof(ProgressBar));
            bar.SetValue(ProgressBar.IsIndeterminateProperty, true);
            bar.SetValue(FrameworkElement.HeightProperty, 8.0);
            bar.SetValue(FrameworkElement.MarginProperty, new Thickness(0, 6, 0, 0));
            stack.AppendChild(message);
            stack.AppendChild(bar);
            box.AppendChild(stack);
            shade.AppendChild(box);
            root.AppendChild(shade);
            return new ControlTemplate(typeof(RadBusyIndicator)) { VisualTree = root };
        }

        public bool IsBusy { get { return (bool)GetValue(IsBusyProperty); } set { SetValue(IsBusyProperty, value); } }
        public object BusyContent { get { return GetValue(BusyContentProperty); } set { SetValue(BusyContentProperty, value); } }
        public System.TimeSpan DisplayAfter { get { return (System.TimeSpan)GetValue(DisplayAfterProperty); } set { SetValue(DisplayAfterProperty, value); } }
        public bool IsBusyIndicationVisible { get { return (bool)GetValue(IsBusyIndicationVisibleProperty); } }

        private void OnIsBusyChanged()
        {
            showTimer.Stop();
            if (IsBusy && DisplayAfter > System.TimeSpan.Zero)
            {
                showTimer.Interval = DisplayAfter;
                showTimer.Start();
            }
            else
            {
                ShowIndication(IsBusy);
            }
        }

        private void ShowIndication(bool show)
        {
            SetValue(IsBusyIndicationVisiblePropertyKey, show);
            UIElement content = Content as UIElement;
            if (content != null) content.IsEnabled = !show;
            Cursor = show ? System.Windows.Input.Cursors.Wait : null;
        }
    }
}
