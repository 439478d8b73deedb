// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System.Collections;
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// A tab control. Before a change of tab it raises PreviewSelectionChanged (a handler that sets Handled keeps the
    /// old tab), then SelectionChanged; both carry RadSelectionChangedEventArgs.
    /// </summary>
    public class RadTabControl : TabControl
    {
        public static readonly RoutedEvent PreviewSelectionChangedEvent = EventManager.RegisterRoutedEvent("PreviewSelectionChanged",
            RoutingStrategy.Bubble, typeof(RadSelectionChangedEventHandler), typeof(RadTabControl));
        public static new readonly RoutedEvent SelectionChangedEvent = EventManager.RegisterRoutedEvent("SelectionChanged",
            RoutingStrategy.Bubble, typeof(RadSelectionChangedEventHandler), typeof(RadTabControl));
        public static readonly DependencyProperty BackgroundVisibilityProperty = DependencyProperty.Register("BackgroundVisibility",
            typeof(Visibility), typeof(RadTabControl), new PropertyMetadata(Visibility.Visible, (d, e) => ((RadTabControl)d).OnBackgroundVisibilityChanged()));
        public static readonly DependencyProperty IsTabStopNavigationEnabledProperty = DependencyProperty.Register("IsTabStopNavigationEnabled",
            typeof(bool), typeof(RadTabControl), new PropertyMetadata(true, (d, e) => KeyboardNavigationSet((RadTabControl)d)));

        private bool reverting;
        private object backgroundBeforeHide;

        public event RadSelectionChangedEventHandler PreviewSelectionChanged
        {
            add { AddHandler(PreviewSelectionChangedEvent, value); }
            remove { RemoveHandler(PreviewSelectionChangedEvent, value); }
        }

        public new event RadSelectionChangedEventHandler SelectionChanged
        {
            add { AddHandler(SelectionChangedEvent, value); }
            remove { RemoveHandler(SelectionChangedEvent, value); }
        }

        public Visibility BackgroundVisibility { get { return (Visibility)GetValue(BackgroundVisibilityProperty); } set { SetValue(BackgroundVisibilityProperty, value); } }
        public bool IsTabStopNavigationEnabled { get { return (bool)GetValue(IsTabStopNavigationEnabledProperty); } set { SetValue(IsTabStopNavigationEnabledProperty, value); } }

        /// <summary>The item at a position of Items.</summary>
        public object this[int index] { get { return Items[index]; } }

        protected override DependencyObject GetContainerForItemOverride() { return new RadTabItem(); }
        protected override bool IsItemItsOwnContainerOverride(object item) { return item is TabItem; }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            if (reverting) { base.OnSelectionChanged(e); return; }
            RadSelectionChangedEventArgs preview = new RadSelectionChangedEventArgs(PreviewSelectionChangedEvent, e.RemovedItems, e.AddedItems);
            RaiseEvent(preview);
            if (preview.Handled && e.RemovedItems.Count > 0)
            {
                reverting = true;
                try { SelectedItem = e.RemovedItems[0]; }
                finally { reverting = false; }
                return;
            }
            base.OnSelectionChanged(e);
            RaiseEvent(new RadSelectionChangedEventArgs(SelectionChangedEvent, e.RemovedItems, e.AddedItems));
        }

        private void OnBackgroundVisibilityChanged()
        {
            if (BackgroundVisibility == Visibility.Visible)
            {
                if (backgroundBeforeHide != null) Background = (System.Windows.Media.Brush)backgroundBeforeHide;
                else ClearValue(BackgroundProperty);
                backgroundBeforeHide = null;
            }
            else
            {
                if (backgroundBeforeHide == null && ReadLocalValue(BackgroundProperty) != DependencyProperty.UnsetValue) backgroundBeforeHide = Background;
                Background = System.Windows.Media.Brushes.Transparent;
            }
        }

        private static void KeyboardNavigationSet(RadTabControl tabs)
        {
            System.Windows.Input.KeyboardNavigation.SetIsTabStop(tabs, tabs.IsTabStopNavigationEnabled);
        }
    }

    /// <summary>A tab of a RadTabControl.</summary>
    public class RadTabItem : TabItem { }
}
