// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.IO;
using System.Security;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Telerik.Windows.Controls.GridView;

namespace Telerik.Windows.Controls
{
    /// <summary>The sort order of a column.</summary>
    public enum SortingState { None, Ascending, Descending }

    /// <summary>What the clipboard gets on copy.</summary>
    [Flags]
    public enum GridViewClipboardCopyMode { None = 0, Cells = 1, Header = 2, Footer = 4, All = Cells | Header | Footer }

    /// <summary>A column's sort order is about to change; Cancel keeps the items as they are.</summary>
    public class GridViewSortingEventArgs : EventArgs
    {
        public GridViewSortingEventArgs(GridViewColumn column, SortingState oldSortingState, SortingState newSortingState)
        {
            Column = column;
            OldSortingState = oldSortingState;
            NewSortingState = newSortingState;
        }
        public GridViewColumn Column { get; private set; }
        public SortingState OldSortingState { get; private set; }
        public SortingState NewSortingState { get; set; }
        public bool Cancel { get; set; }
    }

    /// <summary>A new row is about to be added; NewObject sets the item it gets.</summary>
    public class GridViewAddingNewEventArgs : EventArgs
    {
        public object NewObject { get; set; }
        public bool Cancel { get; set; }
    }

    /// <summary>Items added to and removed from a grid's selection (a routed event: Source is the grid).</summary>
    public class SelectionChangeEventArgs : Telerik.Windows.RadRoutedEventArgs
    {
        public SelectionChangeEventArgs(RoutedEvent routedEvent, object source, IList removedItems, IList addedItems) : base(routedEvent, source)
        {
            RemovedItems = removedItems ?? new object[0];
            AddedItems = addedItems ?? new object[0];
        }
        public IList AddedItems { get; private set; }
        public IList RemovedItems { get; private set; }
    }

    public enum ExportFormat { ExcelML, Csv, Html, Text }
    public enum ExportElement { Table, HeaderRow, HeaderCell, Row, Cell, FooterRow, FooterCell }

    /// <summary>What Export writes.</summary>
    public class GridViewExportOptions
    {
        public ExportFormat Format { get; set; }
        public bool ShowColumnHeaders { get; set; } = true;
        public bool ShowColumnFooters { get; set; }
        public bool ShowGroupFooters { get; set; }
        public Encoding Encoding { get; set; } = Encoding.UTF8;
    }

    /// <summary>One element (table, row, cell ...) is about to be written; Value can be changed, Cancel leaves it out.</summary>
    public class GridViewElementExportingEventArgs : EventArgs
    {
        public GridViewElementExportingEventArgs(ExportElement element, ExportFormat format, object value, object context)
        {
            Element = element;
            Format = format;
            Value = value;
            Context = context;
        }
        public ExportElement Element { get; private set; }
        public ExportFormat Format { get; private set; }
        public object Value { get; set; }
        public object Context { get; private set; }
        public bool Cancel { get; set; }
    }

    /// <summary>A grid of rows and columns (see GridViewDataControl).</summary>
    public class RadGridView : GridViewDataControl { }
}

namespace Telerik.Windows.Controls.GridView
{
    /// <summary>A row was activated (double-clicked or Enter pressed).</summary>
    public class RowEventArgs : RoutedEventArgs
    {
        public RowEventArgs(GridViewRowItem row) { Row = row; }
        public GridViewRowItem Row { get; private set; }
    }

    /// <summary>
    /// The grid behind RadGridView: a DataGrid whose rows are GridViewRows, with Telerik-style columns, sorting and
    /// selection events, row activation, hierarchy rows (HierarchyChildTemplate shown as row details) and export.
    /// </summary>
    public class GridViewDataControl : DataGrid
    {
        public static readonly DependencyProperty ShowGroupPanelProperty = DependencyProperty.Register("ShowGroupPanel", typeof(bool), typeof(GridViewDataControl), new PropertyMetadata(true));
        public static readonly DependencyProperty ShowColumnHeadersProperty = DependencyProperty.Register("ShowColumnHeaders", typeof(bool), typeof(GridViewDataControl),
            new PropertyMetadata(true, (d, e) => ((GridViewDataControl)d).UpdateHeaders()));
        public static readonly DependencyProperty ShowColumnFootersProperty = DependencyProperty.Register("ShowColumnFooters", typeof(bool), typeof(GridViewDataControl), new PropertyMetadata(false));
        public static readonly DependencyProperty RowIndicatorVisibilityProperty = DependencyProperty.Register("RowIndicatorVisibility", typeof(Visibility), typeof(GridViewDataControl),
            new PropertyMetadata(Visibility.Visible, (d, e) => ((GridViewDataControl)d).UpdateHeaders()));
        public static readonly DependencyProperty IsFilteringAllowedProperty = DependencyProperty.Register("IsFilteringAllowed", typeof(bool), typeof(GridViewDataControl), new PropertyMetadata(true));
        public static readonly DependencyProperty CanUserFreezeColumnsProperty = DependencyProperty.Register("CanUserFreezeColumns", typeof(bool), typeof(GridViewDataControl), new PropertyMetadata(true));
        public static readonly DependencyProperty CanUserGroupColumnsProperty = DependencyProperty.Register("CanUserGroupColumns", typeof(bool), typeof(GridViewDataControl), new PropertyMetadata(true));
        public static readonly DependencyProperty HierarchyChildTemplateProperty = DependencyProperty.Register("HierarchyChildTemplate", typeof(DataTemplate), typeof(GridViewDataControl),
            new PropertyMetadata(null, (d, e) => ((GridViewDataControl)d).RowDetailsTemplate = (DataTemplate)e.NewValue));
        public static new readonly RoutedEvent SelectionChangedEvent = EventManager.RegisterRoutedEvent("SelectionChanged", RoutingStrategy.Bubble,
            typeof(EventHandler<SelectionChangeEventArgs>), typeof(GridViewDataControl));

        private readonly GridViewColumnCollection columns = new GridViewColumnCollection();
        private readonly ObservableCollection<GridViewTableDefinition> childTableDefinitions = new ObservableCollection<GridViewTableDefinition>();

        public GridViewDataControl()
        {
            columns.CollectionChanged += OnColumnsChanged;
            base.SelectionChanged += OnBaseSelectionChanged;
            RowDetailsVisibilityMode = DataGridRowDetailsVisibilityMode.Collapsed;
        }

        /// <summary>The grid's columns; an index by name finds a column by UniqueName.</summary>
        public new GridViewColumnCollection Columns { get { return columns; } }
        public ObservableCollection<GridViewTableDefinition> ChildTableDefinitions { get { return childTableDefinitions; } }

        public bool ShowGroupPanel { get { return (bool)GetValue(ShowGroupPanelProperty); } set { SetValue(ShowGroupPanelProperty, value); } }
        public bool ShowColumnHeaders { get { return (bool)GetValue(ShowColumnHeadersProperty); } set { SetValue(ShowColumnHeadersProperty, value); } }
        public bool ShowColumnFooters { get { return (bool)GetValue(ShowColumnFootersProperty); } set { SetValue(ShowColumnFootersProperty, value); } }
        public Visibility RowIndicatorVisibility { get { return (Visibility)GetValue(RowIndicatorVisibilityProperty); } set { SetValue(RowIndicatorVisibilityProperty, value); } }
        public bool IsFilteringAllowed { get { return (bool)GetValue(IsFilteringAllowedProperty); } set { SetValue(IsFilteringAllowedProperty, value); } }
        public bool CanUserFreezeColumns { get { return (bool)GetValue(CanUserFreezeColumnsProperty); } set { SetValue(CanUserFreezeColumnsProperty, value); } }
        public bool CanUserGroupColumns { get { return (bool)GetValue(CanUserGroupColumnsProperty); } set { SetValue(CanUserGroupColumnsProperty, value); } }
        public bool CanUserInsertRows { get { return CanUserAddRows; } set { CanUserAddRows = value; } }
        public DataTemplate HierarchyChildTemplate { get { return (DataTemplate)GetValue(HierarchyChildTemplateProperty); } set { SetValue(HierarchyChildTemplateProperty, value); } }

        /// <summary>What a copy puts on the clipboard.</summary>
        public new GridViewClipboardCopyMode ClipboardCopyMode
        {
            get
            {
                switch (base.ClipboardCopyMode)
                {
                    case DataGridClipboardCopyMode.None: return GridViewClipboardCopyMode.None;
                    case DataGridClipboardCopyMode.IncludeHeader: return GridViewClipboardCopyMode.Cells | GridViewClipboardCopyMode.Header;
                    default: return GridViewClipboardCopyMode.Cells;
                }
            }
            set
            {
                base.ClipboardCopyMode = (value & GridViewClipboardCopyMode.Cells) == 0 ? DataGridClipboardCopyMode.None
                    : (value & GridViewClipboardCopyMode.Header) != 0 ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.ExcludeHeader;
            }
        }

        /// <summary>The row that holds this grid where it is the child grid of a hierarchy row.</summary>
        public GridViewRow ParentRow { get { return this.ParentOfType<GridViewRow>(); } }

        public new event EventHandler<SelectionChangeEventArgs> SelectionChanged
        {
            add { AddHandler(SelectionChangedEvent, value); }
            remove { RemoveHandler(SelectionChangedEvent, value); }
        }

        public new event EventHandler<GridViewSortingEventArgs> Sorting;
        public event EventHandler<RowEventArgs> RowActivated;
        public event EventHandler<GridViewAddingNewEventArgs> AddingNewDataItem;
        public event EventHandler<GridViewElementExportingEventArgs> ElementExporting;

        private void OnColumnsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.Action == NotifyCollectionChangedAction.Reset)
            {
                for (int i = base.Columns.Count - 1; i >= 0; i--)
                    if (base.Columns[i] is GridViewColumn) base.Columns.RemoveAt(i);
                foreach (GridViewColumn column in columns) base.Columns.Add(column);
                return;
            }
            if (e.OldItems != null)
                foreach (GridViewColumn column in e.OldItems) base.Columns.Remove(column);
            if (e.NewItems != null)
            {
                int index = e.NewStartingIndex;
                foreach (GridViewColumn column in e.NewItems)
                {
                    if (index >= 0 && index <= base.Columns.Count) base.Columns.Insert(index++, column);
                    else base.Columns.Add(column);
                    GridViewToggleRowDetailsColumn toggle = column as GridViewToggleRowDetailsColumn;
                    if (toggle != null) toggle.ApplyDetailTemplate();
                }
            }
        }

        private void UpdateHeaders()
        {
            DataGridHeadersVisibility v = DataGridHeadersVisibility.None;
            if (ShowColumnHeaders) v |= DataGridHeadersVisibility.Column;
            if (RowIndicatorVisibility == Visibility.Visible) v |= DataGridHeadersVisibility.Row;
            HeadersVisibility = v;
        }

        private void OnBaseSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (e.OriginalSource != this) return;
            RaiseEvent(new SelectionChangeEventArgs(SelectionChangedEvent, this, e.RemovedItems, e.AddedItems));
        }

        protected override DependencyObject GetContainerForItemOverride() { return new GridViewRow(); }

        protected override void OnSorting(DataGridSortingEventArgs eventArgs)
        {
            GridViewColumn column = eventArgs.Column as GridViewColumn;
            EventHandler<GridViewSortingEventArgs> handler = Sorting;
            if (column != null && handler != null)
            {
                SortingState old = column.SortDirection == null ? SortingState.None
                    : column.SortDirection == ListSortDirection.Ascending ? SortingState.Ascending : SortingState.Descending;
                SortingState next = old == SortingState.None ? SortingState.Ascending : old == SortingState.Ascending ? SortingState.Descending : SortingState.None;
                GridViewSortingEventArgs args = new GridViewSortingEventArgs(column, old, next);
                handler(this, args);
                if (args.Cancel)
                {
                    eventArgs.Handled = true;
                    return;
                }
                if (args.NewSortingState == SortingState.None)
                {
                    eventArgs.Handled = true;
                    column.SortDirection = null;
                    Items.SortDescriptions.Clear();
                    return;
                }
            }
            base.OnSorting(eventArgs);
        }

        protected override void OnAddingNewItem(AddingNewItemEventArgs e)
        {
            base.OnAddingNewItem(e);
            GridViewAddingNewEventArgs args = new GridViewAddingNewEventArgs();
            EventHandler<GridViewAddingNewEventArgs> handler = AddingNewDataItem;
            if (handler != null) handler(this, args);
            if (args.NewObject != null) e.NewItem = args.NewObject;
        }

        internal void OnRowActivated(GridViewRowItem row)
        {
            EventHandler<RowEventArgs> handler = RowActivated;
            if (handler != null) handler(this, new RowEventArgs(row));
        }

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            if (e.Key == Key.Enter && !IsEditingRow())
            {
                GridViewRow row = ItemContainerGenerator.ContainerFromItem(CurrentItem ?? SelectedItem) as GridViewRow;
                if (row != null) { OnRowActivated(row); e.Handled = true; }
            }
            base.OnPreviewKeyDown(e);
        }

        private bool IsEditingRow()
        {
            System.ComponentModel.IEditableCollectionView view = Items;
            return view.IsAddingNew || view.IsEditingItem;
        }

        /// <summary>Reads the items again from the source.</summary>
        public void Rebind()
        {
            Items.Refresh();
        }

        /// <summary>Adds a new row (AddingNewDataItem may supply its item) and starts editing it.</summary>
        public void BeginInsert()
        {
            GridViewAddingNewEventArgs args = new GridViewAddingNewEventArgs();
            EventHandler<GridViewAddingNewEventArgs> handler = AddingNewDataItem;
            if (handler != null) handler(this, args);
            if (args.Cancel) return;
            object added;
            if (args.NewObject != null) added = ((IEditableCollectionViewAddNewItem)Items).AddNewItem(args.NewObject);
            else if (((IEditableCollectionView)Items).CanAddNew) added = ((IEditableCollectionView)Items).AddNew();
            else return;
            SelectedItem = added;
            ScrollIntoView(added);
            BeginEdit();
        }

        public void ExpandAllHierarchyItems() { RowDetailsVisibilityMode = DataGridRowDetailsVisibilityMode.Visible; }
        public void CollapseAllHierarchyItems() { RowDetailsVisibilityMode = DataGridRowDetailsVisibilityMode.Collapsed; }

        /// <summary>Writes the visible columns and all items to a stream, as an ExcelML workbook, CSV, HTML or text.</summary>
        public void Export(Stream stream, GridViewExportOptions options)
        {
            if (stream == null) throw new ArgumentNullException("stream");
            if (options == null) options = new GridViewExportOptions();
            List<GridViewColumn> visible = new List<GridViewColumn>();
            foreach (GridViewColumn column in columns)
                if (column.Visibility == Visibility.Visible) visible.Add(column);
            visible.Sort((a, b) => a.DisplayIndex.CompareTo(b.DisplayIndex));

            ExportFormat format = options.Format;
            StreamWriter writer = new StreamWriter(stream, options.Encoding ?? Encoding.UTF8);
            if (!Exporting(ExportElement.Table, format, null, this)) return;
            if (format == ExportFormat.ExcelML)
                writer.Write("<?xml version=\"1.0\"?><?mso-application progid=\"Excel.Sheet\"?><Workbook xmlns=\"urn:schemas-microsoft-com:office:spreadsheet\" xmlns:ss=\"urn:schemas-microsoft-com:office:spreadsheet\"><Worksheet ss:Name=\"Sheet1\"><Table>");
            else if (format == ExportFormat.Html)
                writer.Write("<table>");

            if (options.ShowColumnHeaders && Exporting(ExportElement.HeaderRow, format, null, this))
            {
                List<object> headers = new List<object>();
                foreach (GridViewColumn column in visible) headers.Add(column.Header);
                WriteRow(writer, format, ExportElement.HeaderCell, headers, visible);
            }
            foreach (object item in Items)
            {
                if (item == System.Windows.Data.CollectionView.NewItemPlaceholder) continue;
                if (!Exporting(ExportElement.Row, format, item, item)) continue;
                List<object> values = new List<object>();
                foreach (GridViewColumn column in visible) values.Add(column.GetValueForItem(item));
                WriteRow(writer, format, ExportElement.Cell, values, visible);
            }

            if (format == ExportFormat.ExcelML) writer.Write("</Table></Worksheet></Workbook>");
            else if (format == ExportFormat.Html) writer.Write("</table>");
            writer.Flush();
        }

        private bool Exporting(ExportElement element, ExportFormat format, object value, object context)
        {
            GridViewElementExportingEventArgs args = new GridViewElementExportingEventArgs(element, format, value, context);
            EventHandler<GridViewElementExportingEventArgs> handler = ElementExporting;
            if (handler != null) handler(this, args);
            return !args.Cancel;
        }

        private void WriteRow(StreamWriter writer, ExportFormat format, ExportElement cellElement, List<object> values, List<GridViewColumn> columnsOfRow)
        {
            List<string> cells = new List<string>();
            for (int i = 0; i < values.Count; i++)
            {
                GridViewElementExportingEventArgs args = new GridViewElementExportingEventArgs(cellElement, format, values[i], columnsOfRow[i]);
                EventHandler<GridViewElementExportingEventArgs> handler = ElementExporting;
                if (handler != null) handler(this, args);
                cells.Add(args.Cancel ? null : Convert.ToString(args.Value, System.Globalization.CultureInfo.CurrentCulture));
            }
            switch (format)
            {
                case ExportFormat.ExcelML:
                    writer.Write("<Row>");
                    foreach (string cell in cells) writer.Write("<Cell><Data ss:Type=\"String\">" + SecurityElement.Escape(cell ?? string.Empty) + "</Data></Cell>");
                    writer.Write("</Row>");
                    break;
                case ExportFormat.Html:
                    string tag = cellElement == ExportElement.HeaderCell ? "th" : "td";
                    writer.Write("<tr>");
                    foreach (string cell in cells) writer.Write("<" + tag + ">" + SecurityElement.Escape(cell ?? string.Empty) + "</" + tag + ">");
                    writer.Write("</tr>");
                    break;
                case ExportFormat.Csv:
                    List<string> quoted = new List<string>();
                    foreach (string cell in cells) quoted.Add("\"" + (cell ?? string.Empty).Replace("\"", "\"\"") + "\"");
                    writer.WriteLine(string.Join(",", quoted));
                    break;
                default:
                    writer.WriteLine(string.Join("\t", cells));
                    break;
            }
        }
    }

    /// <summary>A row of a grid.</summary>
    public class RadRowItem : DataGridRow { }

    /// <summary>A row of a GridViewDataControl.</summary>
    public class GridViewRowItem : RadRowItem
    {
        /// <summary>The grid the row belongs to.</summary>
        public GridViewDataControl GridViewDataControl { get { return this.ParentOfType<GridViewDataControl>(); } }
    }

    /// <summary>A data row; a double-click activates it; IsExpanded shows its hierarchy (details) part.</summary>
    public class GridViewRow : GridViewRowItem
    {
        /// <summary>Null until set, as in Telerik; null shows the details collapsed.</summary>
        public new Visibility? DetailsVisibility
        {
            get { return ReadLocalValue(DataGridRow.DetailsVisibilityProperty) == DependencyProperty.UnsetValue ? (Visibility?)null : base.DetailsVisibility; }
            set { base.DetailsVisibility = value ?? Visibility.Collapsed; }
        }

        public bool IsExpanded
        {
            get { return DetailsVisibility == Visibility.Visible; }
            set { DetailsVisibility = value ? Visibility.Visible : Visibility.Collapsed; }
        }

        protected override void OnMouseDoubleClick(MouseButtonEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            GridViewDataControl grid = GridViewDataControl;
            if (grid != null && !e.Handled) grid.OnRowActivated(this);
        }
    }

    /// <summary>A cell of a grid: holds what its column shows for the row's item.</summary>
    public class GridViewCell : ContentControl
    {
        public GridViewCell() { Focusable = false; HorizontalContentAlignment = HorizontalAlignment.Stretch; VerticalContentAlignment = VerticalAlignment.Center; }
        internal GridViewCell(GridViewColumn column) : this() { Column = column; }

        public GridViewColumn Column { get; internal set; }
        public GridViewRow ParentRow { get { return this.ParentOfType<GridViewRow>(); } }
        public object Value { get { return Column == null ? null : Column.GetValueForItem(DataContext); } }
    }

    /// <summary>The row of column headers.</summary>
    public class GridViewHeaderRow : System.Windows.Controls.Primitives.DataGridColumnHeadersPresenter { }
}
