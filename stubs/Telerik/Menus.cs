// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// A context menu. Attached to an element by RadContextMenu.ContextMenu; raises Opening as it opens and remembers
    /// the element under the mouse then (GetClickedElement).
    /// </summary>
    public class RadContextMenu : ContextMenu
    {
        public static readonly DependencyProperty ContextMenuProperty = DependencyProperty.RegisterAttached("ContextMenu", typeof(RadContextMenu), typeof(RadContextMenu),
            new PropertyMetadata(null, OnContextMenuChanged));
        public static readonly RoutedEvent OpeningEvent = EventManager.RegisterRoutedEvent("Opening", RoutingStrategy.Bubble, typeof(EventHandler<RadRoutedEventArgs>), typeof(RadContextMenu));

        private DependencyObject clickedElement;

        public static RadContextMenu GetContextMenu(DependencyObject element) { return (RadContextMenu)element.GetValue(ContextMenuProperty); }
        public static void SetContextMenu(DependencyObject element, RadContextMenu value) { element.SetValue(ContextMenuProperty, value); }

        public event EventHandler<RadRoutedEventArgs> Opening { add { AddHandler(OpeningEvent, value); } remove { RemoveHandler(OpeningEvent, value); } }

        private static void OnContextMenuChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            FrameworkElement element = d as FrameworkElement;
            if (element != null) element.ContextMenu = (ContextMenu)e.NewValue;
        }

        protected override void OnOpened(RoutedEventArgs e)
        {
            UIElement target = PlacementTarget;
            clickedElement = null;
            if (target != null)
            {
                IInputElement hit = target.InputHitTest(Mouse.GetPosition(target));
                clickedElement = hit as DependencyObject ?? target;
            }
            RadRoutedEventArgs opening = new RadRoutedEventArgs(OpeningEvent, this);
            RaiseEvent(opening);
            if (opening.Handled) { IsOpen = false; return; }
            base.OnOpened(e);
        }

        /// <summary>The element of type T that was right-clicked (or holds what was), or null.</summary>
        public T GetClickedElement<T>() where T : DependencyObject
        {
            T self = clickedElement as T;
            return self ?? (clickedElement == null ? null : clickedElement.ParentOfType<T>());
        }
    }

    /// <summary>A menu item; ClickCommand is a command a caller can bind to handle a click in one place.</summary>
    public class RadMenuItem : MenuItem
    {
        public static readonly RoutedUICommand ClickCommand = new RoutedUICommand("Click", "ClickCommand", typeof(RadMenuItem));
    }
}
