// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System;
using System.Collections;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace Telerik.Windows.Controls
{
    /// <summary>Carries the tree item that was just made ready for its data item.</summary>
    public class RadTreeViewItemPreparedEventArgs : RadRoutedEventArgs
    {
        public RadTreeViewItemPreparedEventArgs(RoutedEvent routedEvent, RadTreeViewItem preparedItem) : base(routedEvent, preparedItem)
        {
            PreparedItem = preparedItem;
        }
        public RadTreeViewItem PreparedItem { get; private set; }
    }

    /// <summary>
    /// A tree view. With IsLoadOnDemandEnabled an item that has no children yet raises LoadOnDemand when it is expanded;
    /// with IsOptionElementsEnabled each item shows a check box and raises Checked / Unchecked.
    /// </summary>
    public class RadTreeView : System.Windows.Controls.TreeView
    {
        public static readonly DependencyProperty IsLoadOnDemandEnabledProperty = DependencyProperty.Register("IsLoadOnDemandEnabled", typeof(bool), typeof(RadTreeView), new PropertyMetadata(false));
        public static readonly DependencyProperty IsOptionElementsEnabledProperty = DependencyProperty.Register("IsOptionElementsEnabled", typeof(bool), typeof(RadTreeView), new PropertyMetadata(false));
        public static readonly DependencyProperty PathSeparatorProperty = DependencyProperty.Register("PathSeparator", typeof(string), typeof(RadTreeView), new PropertyMetadata("\\"));

        public static readonly RoutedEvent LoadOnDemandEvent = EventManager.RegisterRoutedEvent("LoadOnDemand", RoutingStrategy.Bubble, typeof(EventHandler<RadRoutedEventArgs>), typeof(RadTreeView));
        public static readonly RoutedEvent CheckedEvent = EventManager.RegisterRoutedEvent("Checked", RoutingStrategy.Bubble, typeof(EventHandler<RadRoutedEventArgs>), typeof(RadTreeView));
        public static readonly RoutedEvent UncheckedEvent = EventManager.RegisterRoutedEvent("Unchecked", RoutingStrategy.Bubble, typeof(EventHandler<RadRoutedEventArgs>), typeof(RadTreeView));
        public static readonly RoutedEvent SelectedEvent = EventManager.RegisterRoutedEvent("Selected", RoutingStrategy.Bubble, typeof(EventHandler<RadRoutedEventArgs>), typeof(RadTreeView));
        public static readonly RoutedEvent ItemPreparedEvent = EventManager.RegisterRoutedEvent("ItemPrepared", RoutingStrategy.Bubble, typeof(EventHandler<RadTreeViewItemPreparedEventArgs>), typeof(RadTreeView));
        public static readonly RoutedEvent PreviewSelectionChangedEvent = EventManager.RegisterRoutedEvent("PreviewSelectionChanged", RoutingStrategy.Bubble, typeof(SelectionChangedEventHandler), typeof(RadTreeView));
        public static readonly RoutedEvent SelectionChangedEvent = EventManager.RegisterRoutedEvent("SelectionChanged", RoutingStrategy.Bubble, typeof(SelectionChangedEventHandler), typeof(RadTreeView));

        private bool reverting;
        private readonly System.Collections.ObjectModel.ObservableCollection<object> selectedItems = new System.Collections.ObjectModel.ObservableCollection<object>();

        public RadTreeView()
        {
            SelectedItemChanged += OnSelectedItemChanged;
        }

        public bool IsLoadOnDemandEnabled { get { return (bool)GetValue(IsLoadOnDemandEnabledProperty); } set { SetValue(IsLoadOnDemandEnabledProperty, value); } }
        public bool IsOptionElementsEnabled { get { return (bool)GetValue(IsOptionElementsEnabledProperty); } set { SetValue(IsOptionElementsEnabledProperty, value); } }
        public string PathSeparator { get { return (string)GetValue(PathSeparatorProperty); } set { SetValue(PathSeparatorProperty, value); } }

        /// <summary>
        /// The selected data item. Setting it selects the item's container where the tree has realized it
        /// (Nothing clears the selection).
        /// </summary>
        public new object SelectedItem
        {
            get { return base.SelectedItem; }
            set
            {
                if (value == null)
                {
                    RadTreeViewItem current = base.SelectedItem == null ? null : ContainerFromItemRecursive(base.SelectedItem);
                    if (current != null) current.IsSelected = false;
                    return;
                }
                RadTreeViewItem container = ContainerFromItemRecursive(value);
                if (container != null) container.IsSelected = true;
            }
        }

        /// <summary>The selected items (the one SelectedItem, or none).</summary>
        public System.Collections.ObjectModel.ObservableCollection<object> SelectedItems { get { return selectedItems; } }

        /// <summary>The scroll viewer of the tree's template.</summary>
        public ScrollViewer ScrollViewer { get { return this.FindChildByType<ScrollViewer>(); } }

        public event EventHandler<RadRoutedEventArgs> LoadOnDemand { add { AddHandler(LoadOnDemandEvent, value); } remove { RemoveHandler(LoadOnDemandEvent, value); } }
        public event EventHandler<RadRoutedEventArgs> Checked { add { AddHandler(CheckedEvent, value); } remove { RemoveHandler(CheckedEvent, value); } }
        public event EventHandler<RadRoutedEventArgs> Unchecked { add { AddHandler(UncheckedEvent, value); } remove { RemoveHandler(UncheckedEvent, value); } }
        public event EventHandler<RadRoutedEventArgs> Selected { add { AddHandler(SelectedEvent, value); } remove { RemoveHandler(SelectedEvent, value); } }
        public event EventHandler<RadTreeViewItemPreparedEventArgs> ItemPrepared { add { AddHandler(ItemPreparedEvent, value); } remove { RemoveHandler(ItemPreparedEvent, value); } }
        public event SelectionChangedEventHandler PreviewSelectionChanged { add { AddHandler(PreviewSelectionChangedEvent, value); } remove { RemoveHandler(PreviewSelectionChangedEvent, value); } }
        public event SelectionChangedEventHandler SelectionChanged { add { AddHandler(SelectionChangedEvent, value); } remove { RemoveHandler(SelectionChangedEvent, value); } }

        protected override DependencyObject GetContainerForItemOverride() { return new RadTreeViewItem(); }
        protected override bool IsItemItsOwnContainerOverride(object item) { return item is RadTreeViewItem; }

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            RadTreeViewItem container = element as RadTreeViewItem;
            if (container != null) container.Prepared(this);
        }

        internal void RaiseItemPrepared(RadTreeViewItem item)
        {
            RaiseEvent(new RadTreeViewItemPreparedEventArgs(ItemPreparedEvent, item));
        }

        private void OnSelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            if (reverting) return;
            IList removed = e.OldValue == null ? new object[0] : new[] { e.OldValue };
            IList added = e.NewValue == null ? new object[0] : new[] { e.NewValue };
            SelectionChangedEventArgs preview = new SelectionChangedEventArgs(PreviewSelectionChangedEvent, removed, added);
            RaiseEvent(preview);
            if (preview.Handled && e.OldValue != null)
            {
                RadTreeViewItem old = ContainerFromItemRecursive(e.OldValue);
                if (old != null)
                {
                    reverting = true;
                    try { old.IsSelected = true; }
                    finally { reverting = false; }
                    return;
                }
            }
            selectedItems.Clear();
            if (e.NewValue != null) selectedItems.Add(e.NewValue);
            RaiseEvent(new SelectionChangedEventArgs(SelectionChangedEvent, removed, added));
        }

        /// <summary>The container of a data item at any depth of the realized tree, or null.</summary>
        public RadTreeViewItem ContainerFromItemRecursive(object item)
        {
            return Find(this, item);
        }

        private static RadTreeViewItem Find(ItemsControl parent, object item)
        {
            RadTreeViewItem direct = parent.ItemContainerGenerator.ContainerFromItem(item) as RadTreeViewItem;
            if (direct != null) return direct;
            foreach (object child in parent.Items)
            {
                ItemsControl container = parent.ItemContainerGenerator.ContainerFromItem(child) as ItemsControl;
                if (container == null) continue;
                RadTreeViewItem found = Find(container, item);
                if (found != null) return found;
            }
            return null;
        }

        /// <summary>
        /// Follows a path of item texts separated by PathSeparator from the root, expanding each item on the way;
        /// returns the last item, or null where a part of the path has no item.
        /// </summary>
        public RadTreeViewItem GetItemByPath(string path)
        {
            if (string.IsNullOrEmpty(path)) return null;
            string[] parts = path.Split(new[] { PathSeparator }, StringSplitOptions.RemoveEmptyEntries);
            ItemsControl level = this;
            RadTreeViewItem current = null;
            foreach (string part in parts)
            {
                RadTreeViewItem next = null;
                level.UpdateLayout();
                foreach (object child in level.Items)
                {
                    if (!string.Equals(TextOf(level, child), part, StringComparison.OrdinalIgnoreCase)) continue;
                    next = level.ItemContainerGenerator.ContainerFromItem(child) as RadTreeViewItem;
                    break;
                }
                if (next == null) return null;
                next.IsExpanded = true;
                current = next;
                level = next;
            }
            return current;
        }

        private static string TextOf(ItemsControl owner, object item)
        {
            DependencyObject element = item as DependencyObject;
            if (element != null)
            {
                string text = TextSearch.GetText(element);
                if (!string.IsNullOrEmpty(text)) return text;
                HeaderedItemsControl headered = element as HeaderedItemsControl;
                if (headered != null && headered.Header != null) return headered.Header.ToString();
            }
            string memberPath = string.IsNullOrEmpty(owner.DisplayMemberPath) ? TextSearch.GetTextPath(owner) : owner.DisplayMemberPath;
            if (!string.IsNullOrEmpty(memberPath) && item != null)
            {
                System.Reflection.PropertyInfo property = item.GetType().GetProperty(memberPath);
                if (property != null)
                {
                    object value = property.GetValue(item, null);
                    return value == null ? null : value.ToString();
                }
            }
            return item == null ? null : item.ToString();
        }
    }

    /// <summary>An item of a RadTreeView.</summary>
    public class RadTreeViewItem : TreeViewItem
    {
        public static readonly DependencyProperty IsLoadOnDemandEnabledProperty = DependencyProperty.Register("IsLoadOnDemandEnabled", typeof(bool?), typeof(RadTreeViewItem), new PropertyMetadata(null));
        public static readonly DependencyProperty IsLoadingOnDemandProperty = DependencyProperty.Register("IsLoadingOnDemand", typeof(bool), typeof(RadTreeViewItem), new PropertyMetadata(false));
        public static readonly DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool?), typeof(RadTreeViewItem),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RadTreeViewItem)d).OnIsCheckedChanged()));

        private bool loadRequested;

        /// <summary>Whether expanding this item asks for its children; null follows the tree's setting.</summary>
        public bool IsLoadOnDemandEnabled
        {
            get
            {
                bool? own = (bool?)GetValue(IsLoadOnDemandEnabledProperty);
                if (own.HasValue) return own.Value;
                RadTreeView tree = ParentTreeView;
                return tree != null && tree.IsLoadOnDemandEnabled;
            }
            set { SetValue(IsLoadOnDemandEnabledProperty, value); if (!value) IsLoadingOnDemand = false; }
        }

        public bool IsLoadingOnDemand { get { return (bool)GetValue(IsLoadingOnDemandProperty); } set { SetValue(IsLoadingOnDemandProperty, value); } }
        public bool? IsChecked { get { return (bool?)GetValue(IsCheckedProperty); } set { SetValue(IsCheckedProperty, value); } }

        /// <summary>The data item this container shows (itself where it was declared directly).</summary>
        public object Item
        {
            get
            {
                ItemsControl owner = ItemsControl.ItemsControlFromItemContainer(this);
                object item = owner == null ? null : owner.ItemContainerGenerator.ItemFromContainer(this);
                return item == null || item == DependencyProperty.UnsetValue ? this : item;
            }
        }

        public RadTreeView ParentTreeView { get { return this.ParentOfType<RadTreeView>(); } }
        public RadTreeViewItem ParentItem { get { return ItemsControl.ItemsControlFromItemContainer(this) as RadTreeViewItem; } }

        public int Level
        {
            get
            {
                int level = 0;
                for (RadTreeViewItem p = ParentItem; p != null; p = p.ParentItem) level++;
                return level;
            }
        }

        protected override DependencyObject GetContainerForItemOverride() { return new RadTreeViewItem(); }
        protected override bool IsItemItsOwnContainerOverride(object item) { return item is RadTreeViewItem; }

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            RadTreeViewItem container = element as RadTreeViewItem;
            RadTreeView tree = ParentTreeView;
            if (container != null && tree != null) container.Prepared(tree);
        }

        internal void Prepared(RadTreeView tree)
        {
            if (tree.IsOptionElementsEnabled && !(Header is CheckBox))
            {
                CheckBox box = new CheckBox { Content = Header ?? Item, ContentTemplate = HeaderTemplate, ContentTemplateSelector = HeaderTemplateSelector, VerticalAlignment = VerticalAlignment.Center };
                box.SetBinding(ToggleButton.IsCheckedProperty, new Binding("IsChecked") { Source = this, Mode = BindingMode.TwoWay });
                Header = box;
            }
            tree.RaiseItemPrepared(this);
        }

        protected override void OnExpanded(RoutedEventArgs e)
        {
            base.OnExpanded(e);
            if (IsLoadOnDemandEnabled && !HasItems && !loadRequested)
            {
                loadRequested = true;
                IsLoadingOnDemand = true;
                RaiseEvent(new RadRoutedEventArgs(RadTreeView.LoadOnDemandEvent, this));
                loadRequested = false;
                if (HasItems) IsLoadingOnDemand = false;
            }
        }

        protected override void OnSelected(RoutedEventArgs e)
        {
            base.OnSelected(e);
            RaiseEvent(new RadRoutedEventArgs(RadTreeView.SelectedEvent, this));
        }

        private void OnIsCheckedChanged()
        {
            if (IsChecked == true) RaiseEvent(new RadRoutedEventArgs(RadTreeView.CheckedEvent, this));
            else if (IsChecked == false) RaiseEvent(new RadRoutedEventArgs(RadTreeView.UncheckedEvent, this));
        }
    }
}
