// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Markup;

namespace Telerik.Windows.Controls
{
    /// <summary>A window that hosts a ribbon.</summary>
    public class RadRibbonWindow : Window { }

    /// <summary>Size of a ribbon button.</summary>
    public enum ButtonSize { Small, Medium, Large }

    /// <summary>
    /// A ribbon: its tabs (RadRibbonTab) hold groups of buttons. The application button (IsBackstageOpen) shows the
    /// Backstage under the ribbon; the help button (HelpButtonVisibility) and F1 raise HelpRequested.
    /// </summary>
    public class RadRibbonView : TabControl
    {
        public static readonly DependencyProperty ApplicationNameProperty = DependencyProperty.Register("ApplicationName", typeof(string), typeof(RadRibbonView),
            new PropertyMetadata(null, (d, e) => ((RadRibbonView)d).ShowTitle()));
        public static readonly DependencyProperty ApplicationButtonContentProperty = DependencyProperty.Register("ApplicationButtonContent", typeof(object), typeof(RadRibbonView));
        public static readonly DependencyProperty HelpButtonVisibilityProperty = DependencyProperty.Register("HelpButtonVisibility", typeof(Visibility), typeof(RadRibbonView), new PropertyMetadata(Visibility.Collapsed));
        public static readonly DependencyProperty BackstageProperty = DependencyProperty.Register("Backstage", typeof(RadRibbonBackstage), typeof(RadRibbonView),
            new PropertyMetadata(null, (d, e) => ((RadRibbonView)d).backstagePopup.Child = (UIElement)e.NewValue));
        public static readonly DependencyProperty QuickAccessToolBarProperty = DependencyProperty.Register("QuickAccessToolBar", typeof(QuickAccessToolBar), typeof(RadRibbonView));
        public static readonly DependencyProperty IsBackstageOpenProperty = DependencyProperty.Register("IsBackstageOpen", typeof(bool), typeof(RadRibbonView),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RadRibbonView)d).backstagePopup.IsOpen = (bool)e.NewValue));
        public static readonly DependencyProperty ApplicationMenuProperty = DependencyProperty.Register("ApplicationMenu", typeof(ApplicationMenu), typeof(RadRibbonView));
        public static readonly RoutedEvent HelpRequestedEvent = EventManager.RegisterRoutedEvent("HelpRequested", RoutingStrategy.Bubble,
            typeof(EventHandler<RadRoutedEventArgs>), typeof(RadRibbonView));

        private readonly Popup backstagePopup;
        private bool selectionPending;

        public RadRibbonView()
        {
            backstagePopup = new Popup { PlacementTarget = this, Placement = PlacementMode.Bottom, StaysOpen = false };
            backstagePopup.Closed += (s, e) => SetCurrentValue(IsBackstageOpenProperty, false);
            AddLogicalChild(backstagePopup);
            Loaded += (s, e) =>
            {
                ShowTitle();
                if (selectionPending && SelectionChanged != null)
                    SelectionChanged(this, new SelectionChangedEventArgs(SelectionChangedEvent, new object[0], new[] { SelectedItem }) { Source = this });
                selectionPending = false;
            };
            Template = RibbonTemplate();
        }

        /// <summary>
        /// Raised when this ribbon's own selected tab changes, not for the lists inside it (the backstage); a tab selected
        /// before the ribbon is loaded is reported once it is.
        /// </summary>
        public new event SelectionChangedEventHandler SelectionChanged;

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            selectionPending = !IsLoaded;
            if (!selectionPending && SelectionChanged != null) SelectionChanged(this, e);
        }

        /// <summary>Top row: application button (toggles the backstage), tab headers, quick access tool bar, help button; below: the selected tab's groups.</summary>
        private static ControlTemplate RibbonTemplate()
        {
            FrameworkElementFactory root = new FrameworkElementFactory(typeof(DockPanel));
            FrameworkElementFactory top = new FrameworkElementFactory(typeof(DockPanel));
            top.SetValue(DockPanel.DockProperty, Dock.Top);

            FrameworkElementFactory appButton = new FrameworkElementFactory(typeof(ToggleButton));
            appButton.SetValue(DockPanel.DockProperty, Dock.Left);
            appButton.SetValue(FrameworkElement.MarginProperty, new Thickness(0, 0, 4, 0));
            appButton.SetValue(Control.PaddingProperty, new Thickness(10, 2, 10, 2));
            appButton.SetBinding(ContentControl.ContentProperty, new System.Windows.Data.Binding("ApplicationButtonContent")
            { RelativeSource = System.Windows.Data.RelativeSource.TemplatedParent, TargetNullValue = "File" });
            appButton.SetBinding(ToggleButton.IsCheckedProperty, new System.Windows.Data.Binding("IsBackstageOpen")
            { RelativeSource = System.Windows.Data.RelativeSource.TemplatedParent, Mode = System.Windows.Data.BindingMode.TwoWay });
            top.AppendChild(appButton);

            FrameworkElementFactory help = new FrameworkElementFactory(typeof(Button));
            help.SetValue(DockPanel.DockProperty, Dock.Right);
            help.SetValue(ContentControl.ContentProperty, "?");
            help.SetValue(FrameworkElement.MinWidthProperty, 22.0);
            help.SetValue(Button.CommandProperty, ApplicationCommands.Help);
            help.SetValue(UIElement.VisibilityProperty, new TemplateBindingExtension(HelpButtonVisibilityProperty));
            top.AppendChild(help);

            FrameworkElementFactory quickAccess = new FrameworkElementFactory(typeof(ContentPresenter));
            quickAccess.SetValue(DockPanel.DockProperty, Dock.Right);
            quickAccess.SetValue(ContentPresenter.ContentProperty, new TemplateBindingExtension(QuickAccessToolBarProperty));
            top.AppendChild(quickAccess);

            FrameworkElementFactory tabs = new FrameworkElementFactory(typeof(TabPanel));
            tabs.SetValue(Panel.IsItemsHostProperty, true);
            top.AppendChild(tabs);
            root.AppendChild(top);

            FrameworkElementFactory body = new FrameworkElementFactory(typeof(Border));
            body.SetValue(Border.BorderBrushProperty, SystemColors.ActiveBorderBrush);
            body.SetValue(Border.BorderThicknessProperty, new Thickness(1));
            body.SetValue(Border.BackgroundProperty, new TemplateBindingExtension(BackgroundProperty));
            FrameworkElementFactory content = new FrameworkElementFactory(typeof(ContentPresenter));
            content.SetValue(ContentPresenter.ContentSourceProperty, "SelectedContent");
            content.SetValue(FrameworkElement.MarginProperty, new Thickness(2));
            body.AppendChild(content);
            root.AppendChild(body);
            return new ControlTemplate(typeof(RadRibbonView)) { VisualTree = root };
        }

        protected override void OnInitialized(EventArgs e)
        {
            base.OnInitialized(e);
            CommandBindings.Add(new CommandBinding(ApplicationCommands.Help, (s, a) => RaiseEvent(new RadRoutedEventArgs(HelpRequestedEvent, this))));
        }

        public string ApplicationName { get { return (string)GetValue(ApplicationNameProperty); } set { SetValue(ApplicationNameProperty, value); } }
        public object ApplicationButtonContent { get { return GetValue(ApplicationButtonContentProperty); } set { SetValue(ApplicationButtonContentProperty, value); } }
        public Visibility HelpButtonVisibility { get { return (Visibility)GetValue(HelpButtonVisibilityProperty); } set { SetValue(HelpButtonVisibilityProperty, value); } }
        public RadRibbonBackstage Backstage { get { return (RadRibbonBackstage)GetValue(BackstageProperty); } set { SetValue(BackstageProperty, value); } }
        public QuickAccessToolBar QuickAccessToolBar { get { return (QuickAccessToolBar)GetValue(QuickAccessToolBarProperty); } set { SetValue(QuickAccessToolBarProperty, value); } }
        public bool IsBackstageOpen { get { return (bool)GetValue(IsBackstageOpenProperty); } set { SetValue(IsBackstageOpenProperty, value); } }
        public ApplicationMenu ApplicationMenu { get { return (ApplicationMenu)GetValue(ApplicationMenuProperty); } set { SetValue(ApplicationMenuProperty, value); } }
        public RadRibbonTab SelectedTab { get { return SelectedItem as RadRibbonTab; } set { SelectedItem = value; } }

        public event EventHandler<RadRoutedEventArgs> HelpRequested
        {
            add { AddHandler(HelpRequestedEvent, value); }
            remove { RemoveHandler(HelpRequestedEvent, value); }
        }

        protected override DependencyObject GetContainerForItemOverride() { return new RadRibbonTab(); }
        protected override bool IsItemItsOwnContainerOverride(object item) { return item is RadRibbonTab; }

        private void ShowTitle()
        {
            Window window = Window.GetWindow(this);
            if (window != null && string.IsNullOrEmpty(window.Title) && !string.IsNullOrEmpty(ApplicationName)) window.Title = ApplicationName;
        }
    }

    /// <summary>The application menu of a ribbon: a list of menu items.</summary>
    public class ApplicationMenu : ItemsControl
    {
        /// <summary>Closes the sub-menus of its items.</summary>
        public void HideInternalPopups()
        {
            foreach (MenuItem item in this.ChildrenOfType<MenuItem>()) item.IsSubmenuOpen = false;
            foreach (object item in Items)
            {
                MenuItem menuItem = item as MenuItem;
                if (menuItem != null) menuItem.IsSubmenuOpen = false;
            }
        }
    }

    /// <summary>A tab of a ribbon; its content is its groups, laid out in a row.</summary>
    [ContentProperty("Items")]
    public class RadRibbonTab : TabItem
    {
        private readonly ItemsControl host = RibbonPanels.Row();
        public RadRibbonTab() { Content = host; }
        public ItemCollection Items { get { return host.Items; } }
    }

    /// <summary>A titled group of ribbon buttons.</summary>
    [ContentProperty("Items")]
    public class RadRibbonGroup : System.Windows.Controls.GroupBox
    {
        private readonly ItemsControl host = RibbonPanels.Row();
        public RadRibbonGroup() { Content = host; }
        public ItemCollection Items { get { return host.Items; } }
    }

    internal static class RibbonPanels
    {
        public static ItemsControl Row()
        {
            ItemsControl items = new ItemsControl { Focusable = false };
            FrameworkElementFactory panel = new FrameworkElementFactory(typeof(WrapPanel));
            panel.SetValue(WrapPanel.OrientationProperty, Orientation.Horizontal);
            items.ItemsPanel = new ItemsPanelTemplate(panel);
            return items;
        }
    }

    /// <summary>A ribbon button: shows Text unless it has Content; Size sets how large.</summary>
    public class RadRibbonButton : RadButton
    {
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register("Text", typeof(string), typeof(RadRibbonButton),
            new PropertyMetadata(null, (d, e) => ((RadRibbonButton)d).ShowText()));
        public static readonly DependencyProperty SizeProperty = DependencyProperty.Register("Size", typeof(ButtonSize), typeof(RadRibbonButton),
            new PropertyMetadata(ButtonSize.Medium, (d, e) => ((RadRibbonButton)d).ApplySize()));

        public string Text { get { return (string)GetValue(TextProperty); } set { SetValue(TextProperty, value); } }
        public ButtonSize Size { get { return (ButtonSize)GetValue(SizeProperty); } set { SetValue(SizeProperty, value); } }

        private void ShowText()
        {
            if (Content == null || Content is string) Content = Text;
        }

        private void ApplySize()
        {
            MinHeight = Size == ButtonSize.Large ? 60 : Size == ButtonSize.Medium ? 24 : 20;
            MinWidth = Size == ButtonSize.Large ? 56 : 0;
        }
    }

    /// <summary>A ribbon button that opens DropDownContent under itself; DropDownClosed is raised when that closes.</summary>
    public class RadRibbonDropDownButton : RadRibbonButton
    {
        public static readonly DependencyProperty DropDownContentProperty = DependencyProperty.Register("DropDownContent", typeof(object), typeof(RadRibbonDropDownButton),
            new PropertyMetadata(null, (d, e) => ((RadRibbonDropDownButton)d).host.Content = e.NewValue));
        public static readonly DependencyProperty IsOpenProperty = DependencyProperty.Register("IsOpen", typeof(bool), typeof(RadRibbonDropDownButton),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RadRibbonDropDownButton)d).popup.IsOpen = (bool)e.NewValue));
        public static readonly DependencyProperty KeepOpenProperty = DependencyProperty.Register("KeepOpen", typeof(bool), typeof(RadRibbonDropDownButton), new PropertyMetadata(false));
        public static readonly RoutedEvent DropDownOpenedEvent = EventManager.RegisterRoutedEvent("DropDownOpened", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(RadRibbonDropDownButton));
        public static readonly RoutedEvent DropDownClosedEvent = EventManager.RegisterRoutedEvent("DropDownClosed", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(RadRibbonDropDownButton));

        private readonly Popup popup;
        private readonly ContentControl host = new ContentControl();

        public RadRibbonDropDownButton()
        {
            popup = new Popup { PlacementTarget = this, Placement = PlacementMode.Bottom, StaysOpen = false, Child = new Border { Child = host, Background = System.Windows.SystemColors.MenuBrush, BorderBrush = System.Windows.SystemColors.ActiveBorderBrush, BorderThickness = new Thickness(1), Padding = new Thickness(2) } };
            AddLogicalChild(popup);
            host.AddHandler(ButtonBase.ClickEvent, new RoutedEventHandler((s, e) => { if (!KeepOpen) IsOpen = false; }));
            popup.Opened += (s, e) => RaiseEvent(new RoutedEventArgs(DropDownOpenedEvent, this));
            popup.Closed += (s, e) => { SetCurrentValue(IsOpenProperty, false); RaiseEvent(new RoutedEventArgs(DropDownClosedEvent, this)); };
        }

        public object DropDownContent { get { return GetValue(DropDownContentProperty); } set { SetValue(DropDownContentProperty, value); } }
        public bool IsOpen { get { return (bool)GetValue(IsOpenProperty); } set { SetValue(IsOpenProperty, value); } }
        /// <summary>Whether the drop-down stays open after a button in it is clicked.</summary>
        public bool KeepOpen { get { return (bool)GetValue(KeepOpenProperty); } set { SetValue(KeepOpenProperty, value); } }

        public event RoutedEventHandler DropDownOpened { add { AddHandler(DropDownOpenedEvent, value); } remove { RemoveHandler(DropDownOpenedEvent, value); } }
        public event RoutedEventHandler DropDownClosed { add { AddHandler(DropDownClosedEvent, value); } remove { RemoveHandler(DropDownClosedEvent, value); } }

        protected override void OnClick()
        {
            base.OnClick();
            if (DropDownContent != null) IsOpen = !IsOpen;
        }
    }

    /// <summary>A combo box on a ribbon.</summary>
    public class RadRibbonComboBox : RadComboBox { }

    /// <summary>The tool bar above a ribbon.</summary>
    public class QuickAccessToolBar : ToolBar { }

    /// <summary>The backstage (file menu) of a ribbon: a list of items down its side.</summary>
    public class RadRibbonBackstage : TabControl
    {
        public RadRibbonBackstage() { TabStripPlacement = Dock.Left; }
        protected override DependencyObject GetContainerForItemOverride() { return new RadRibbonBackstageItem(); }
        protected override bool IsItemItsOwnContainerOverride(object item) { return item is TabItem; }
    }

    /// <summary>An item of a backstage: clicking raises Click; an item that is not IsSelectable does not become selected.</summary>
    public class RadRibbonBackstageItem : TabItem
    {
        public static readonly DependencyProperty IsSelectableProperty = DependencyProperty.Register("IsSelectable", typeof(bool), typeof(RadRibbonBackstageItem), new PropertyMetadata(true));
        public static readonly DependencyProperty IsDefaultProperty = DependencyProperty.Register("IsDefault", typeof(bool), typeof(RadRibbonBackstageItem),
            new PropertyMetadata(false, (d, e) => { if ((bool)e.NewValue) ((RadRibbonBackstageItem)d).IsSelected = true; }));
        public static readonly RoutedEvent ClickEvent = EventManager.RegisterRoutedEvent("Click", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(RadRibbonBackstageItem));

        public bool IsSelectable { get { return (bool)GetValue(IsSelectableProperty); } set { SetValue(IsSelectableProperty, value); } }
        public bool IsDefault { get { return (bool)GetValue(IsDefaultProperty); } set { SetValue(IsDefaultProperty, value); } }
        public event RoutedEventHandler Click { add { AddHandler(ClickEvent, value); } remove { RemoveHandler(ClickEvent, value); } }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            if (IsSelectable) base.OnMouseLeftButtonDown(e);
            else e.Handled = true;
            RaiseEvent(new RoutedEventArgs(ClickEvent, this));
        }
    }
}
