// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System.Windows;

namespace Telerik.Windows.Controls
{
    /// <summary>The visual state manager (the WPF one); VisualStateGroups can be set from a style.</summary>
    public class VisualStateManager : System.Windows.VisualStateManager
    {
        public static readonly DependencyProperty VisualStateGroupsProperty = DependencyProperty.RegisterAttached("VisualStateGroups", typeof(System.Collections.IList), typeof(VisualStateManager));
        public static System.Collections.IList GetVisualStateGroups(DependencyObject element) { return (System.Collections.IList)element.GetValue(VisualStateGroupsProperty); }
        public static void SetVisualStateGroups(DependencyObject element, System.Collections.IList value) { element.SetValue(VisualStateGroupsProperty, value); }
    }

    /// <summary>Whether an element shows its mouse-over and pressed states.</summary>
    public static class InteractivityVisualStateManager
    {
        public static readonly DependencyProperty IsInteractiveProperty = DependencyProperty.RegisterAttached("IsInteractive", typeof(bool), typeof(InteractivityVisualStateManager),
            new FrameworkPropertyMetadata(true, FrameworkPropertyMetadataOptions.Inherits));
        public static bool GetIsInteractive(DependencyObject element) { return (bool)element.GetValue(IsInteractiveProperty); }
        public static void SetIsInteractive(DependencyObject element, bool value) { element.SetValue(IsInteractiveProperty, value); }
    }
}

namespace Telerik.Windows.Controls.VisualStates
{
    /// <summary>The list a style sets as VisualStateGroups; named in the WPF presentation XAML namespace.</summary>
    public class VisualStateGroupCollection : System.Collections.ObjectModel.Collection<VisualStateGroup> { }
}

namespace Telerik.Windows.Controls.Data.PropertyGrid
{
    /// <summary>How many columns of a property grid's panel an element takes.</summary>
    public static class PropertyGridPanel
    {
        public static readonly DependencyProperty ColumnSpanProperty = DependencyProperty.RegisterAttached("ColumnSpan", typeof(int), typeof(PropertyGridPanel),
            new PropertyMetadata(1, (d, e) => { if (d is UIElement) System.Windows.Controls.Grid.SetColumnSpan((UIElement)d, System.Math.Max(1, (int)e.NewValue)); }));
        public static int GetColumnSpan(DependencyObject element) { return (int)element.GetValue(ColumnSpanProperty); }
        public static void SetColumnSpan(DependencyObject element, int value) { element.SetValue(ColumnSpanProperty, value); }
    }
}
