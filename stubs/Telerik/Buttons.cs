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
            ToolTip = show ? BusyContent : null;
            Cursor = show ? System.Windows.Input.Cursors.Wait : null;
        }
    }
}
