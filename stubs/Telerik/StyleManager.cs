// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
// Themes here carry their name only; the stand-in's controls keep the plain WPF look.
using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    /// <summary>A named look; XAML names one by its short name ("Windows8", "Office_Black", "Fluent").</summary>
    [TypeConverter(typeof(ThemeConverter))]
    public class Theme
    {
        public virtual string Name
        {
            get
            {
                string n = GetType().Name;
                return n.EndsWith("Theme", StringComparison.Ordinal) && n.Length > 5 ? n.Substring(0, n.Length - 5) : n;
            }
        }
        public override string ToString() { return Name; }
    }

    public class Expression_DarkTheme : Theme { }
    public class FluentTheme : Theme { }
    public class Office_BlackTheme : Theme { }
    public class Office_BlueTheme : Theme { }
    public class Office_SilverTheme : Theme { }
    public class SummerTheme : Theme { }
    public class TransparentTheme : Theme { }
    public class VistaTheme : Theme { }
    public class Windows7Theme : Theme { }
    public class Windows8Theme : Theme { }
    public class Windows8TouchTheme : Theme { }

    /// <summary>Turns a theme's short name into the theme of that name.</summary>
    public class ThemeConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            return sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            string name = value as string;
            if (name == null) return base.ConvertFrom(context, culture, value);
            Type t = typeof(Theme).Assembly.GetType("Telerik.Windows.Controls." + name.Trim() + "Theme", false, true);
            if (t == null || !typeof(Theme).IsAssignableFrom(t))
                throw new FormatException("Unknown theme '" + name + "'.");
            return Activator.CreateInstance(t);
        }
    }

    /// <summary>Holds the application's theme and each element's own theme.</summary>
    public static class StyleManager
    {
        public static Theme ApplicationTheme { get; set; }

        public static readonly DependencyProperty ThemeProperty = DependencyProperty.RegisterAttached(
            "Theme", typeof(Theme), typeof(StyleManager), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.Inherits));

        public static Theme GetTheme(DependencyObject element) { return (Theme)element.GetValue(ThemeProperty); }
        public static void SetTheme(DependencyObject element, Theme value) { element.SetValue(ThemeProperty, value); }
    }

    /// <summary>The colours of the Windows8 theme.</summary>
    public class Windows8Palette
    {
        private static readonly Windows8Palette palette = new Windows8Palette();
        public static Windows8Palette Palette { get { return palette; } }

        public Color AccentColor { get; set; } = Color.FromRgb(0x25, 0xA0, 0xDA);
        public Color BasicColor { get; set; } = Color.FromRgb(0xD6, 0xD4, 0xD4);
        public Color MainColor { get; set; } = Colors.White;
        public Color MarkerColor { get; set; } = Colors.Black;
        public Color StrongColor { get; set; } = Color.FromRgb(0x59, 0x59, 0x59);
        public Color ValidationColor { get; set; } = Color.FromRgb(0xE5, 0x14, 0x00);
    }
}
