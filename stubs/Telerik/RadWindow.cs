// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    /// <summary>How an alert, confirm or prompt dialog closed.</summary>
    public class WindowClosedEventArgs : EventArgs
    {
        public bool? DialogResult { get; set; }
        /// <summary>The text typed in a prompt (null for other dialogs).</summary>
        public string PromptResult { get; set; }
    }

    /// <summary>What RadWindow.Alert, Confirm and Prompt show, and who hears that the dialog closed.</summary>
    public class DialogParameters
    {
        public object Content { get; set; }
        public object Header { get; set; }
        public object IconContent { get; set; }
        public object OkButtonContent { get; set; }
        public object CancelButtonContent { get; set; }
        public string DefaultPromptResultValue { get; set; }
        public WindowStartupLocation? DialogStartupLocation { get; set; }
        public Brush ModalBackground { get; set; }
        public ContentControl Owner { get; set; }
        /// <summary>Style of the dialog's body (a RadAlert, RadConfirm or RadPrompt).</summary>
        public Style ContentStyle { get; set; }
        public EventHandler<WindowClosedEventArgs> Closed { get; set; }
    }

    /// <summary>Body of an alert: the message and an OK button.</summary>
    public class RadAlert : ContentControl { }

    /// <summary>Body of a confirm dialog: the message, OK and Cancel.</summary>
    public class RadConfirm : ContentControl { }

    /// <summary>Body of a prompt: the message, a text box, OK and Cancel.</summary>
    public class RadPrompt : ContentControl { }

    /// <summary>A window; its static Alert, Confirm and Prompt show a modal dialog and return when it closes.</summary>
    public class RadWindow : Window
    {
        public static void Alert(DialogParameters dialogParameters) { ShowPredefined(new RadAlert(), dialogParameters, false, false); }
        public static void Confirm(DialogParameters dialogParameters) { ShowPredefined(new RadConfirm(), dialogParameters, true, false); }
        public static void Prompt(DialogParameters dialogParameters) { ShowPredefined(new RadPrompt(), dialogParameters, true, true); }

        public static void Alert(object content) { Alert(new DialogParameters { Content = content }); }
        public static void Confirm(object content, EventHandler<WindowClosedEventArgs> closed) { Confirm(new DialogParameters { Content = content, Closed = closed }); }
        public static void Prompt(object content, EventHandler<WindowClosedEventArgs> closed) { Prompt(new DialogParameters { Content = content, Closed = closed }); }

        private static void ShowPredefined(ContentControl body, DialogParameters p, bool withCancel, bool withText)
        {
            if (p == null) throw new ArgumentNullException("dialogParameters");
            RadWindow window = new RadWindow
            {
                Title = p.Header == null ? string.Empty : p.Header.ToString(),
                SizeToContent = SizeToContent.WidthAndHeight,
                ResizeMode = ResizeMode.NoResize,
                ShowInTaskbar = false,
                WindowStartupLocation = p.DialogStartupLocation ?? WindowStartupLocation.CenterOwner,
            };
            Window owner = p.Owner as Window ?? (p.Owner == null ? null : Window.GetWindow(p.Owner));
            if (owner != null && owner != window && owner.IsLoaded) window.Owner = owner;
            else if (window.WindowStartupLocation == WindowStartupLocation.CenterOwner) window.WindowStartupLocation = WindowStartupLocation.CenterScreen;

            TextBox reply = withText ? new TextBox { Text = p.DefaultPromptResultValue ?? string.Empty, Margin = new Thickness(0, 8, 0, 0) } : null;
            StackPanel buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right, Margin = new Thickness(0, 10, 0, 0) };
            Button ok = new Button { Content = p.OkButtonContent ?? "OK", IsDefault = true, MinWidth = 70, Margin = new Thickness(4, 0, 0, 0) };
            ok.Click += (s, e) => window.DialogResult = true;
            buttons.Children.Add(ok);
            if (withCancel)
            {
                Button cancel = new Button { Content = p.CancelButtonContent ?? "Cancel", IsCancel = true, MinWidth = 70, Margin = new Thickness(4, 0, 0, 0) };
                cancel.Click += (s, e) => window.DialogResult = false;
                buttons.Children.Add(cancel);
            }
            else
            {
                ok.IsCancel = true;
            }

            DockPanel layout = new DockPanel { Margin = new Thickness(10) };
            DockPanel.SetDock(buttons, Dock.Bottom);
            layout.Children.Add(buttons);
            if (reply != null)
            {
                DockPanel.SetDock(reply, Dock.Bottom);
                layout.Children.Add(reply);
            }
            if (p.IconContent != null)
            {
                ContentPresenter icon = new ContentPresenter { Content = p.IconContent, Margin = new Thickness(0, 0, 10, 0), VerticalAlignment = VerticalAlignment.Top };
                DockPanel.SetDock(icon, Dock.Left);
                layout.Children.Add(icon);
            }
            layout.Children.Add(new ContentPresenter { Content = p.Content });
            body.Content = layout;
            if (p.ContentStyle != null) body.Style = p.ContentStyle;
            window.Content = body;
            window.Loaded += (s, e) => { if (reply != null) { reply.Focus(); reply.SelectAll(); } else ok.Focus(); };

            bool? result = window.ShowDialog();
            EventHandler<WindowClosedEventArgs> closed = p.Closed;
            if (closed != null) closed(window, new WindowClosedEventArgs { DialogResult = result, PromptResult = reply == null ? null : reply.Text });
        }
    }
}
