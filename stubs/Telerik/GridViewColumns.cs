// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Markup;
using Telerik.Windows.Controls.GridView;

namespace Telerik.Windows.Controls
{
    /// <summary>A column width: a number of pixels, Auto, or a share ("*") of the room left.</summary>
    [TypeConverter(typeof(GridViewLengthConverter))]
    public struct GridViewLength
    {
        private readonly DataGridLength length;

        public GridViewLength(double pixels) { length = new DataGridLength(pixels); }
        public GridViewLength(double value, GridViewLengthUnitType type) { length = new DataGridLength(value, (DataGridLengthUnitType)type); }
        private GridViewLength(DataGridLength length) { this.length = length; }

        public static GridViewLength Auto { get { return new GridViewLength(DataGridLength.Auto); } }
        public double Value { get { return length.Value; } }
        public GridViewLengthUnitType UnitType { get { return (GridViewLengthUnitType)length.UnitType; } }
        public bool IsAuto { get { return length.IsAuto; } }
        public bool IsStar { get { return length.IsStar; } }
        public bool IsAbsolute { get { return length.IsAbsolute; } }

        public static implicit operator DataGridLength(GridViewLength value) { return value.length; }
        public static implicit operator GridViewLength(DataGridLength value) { return new GridViewLength(value); }
        public static implicit operator GridViewLength(double pixels) { return new GridViewLength(pixels); }

        public override string ToString() { return new DataGridLengthConverter().ConvertToInvariantString(length); }
    }

    public enum GridViewLengthUnitType { Auto = DataGridLengthUnitType.Auto, Pixel = DataGridLengthUnitType.Pixel, SizeToCells = DataGridLengthUnitType.SizeToCells, SizeToHeader = DataGridLengthUnitType.SizeToHeader, Star = DataGridLengthUnitType.Star }

    /// <summary>Reads a GridViewLength from text ("Auto", "*", "2*", "120").</summary>
    public class GridViewLengthConverter : TypeConverter
    {
        private static readonly DataGridLengthConverter inner = new DataGridLengthConverter();
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) { return inner.CanConvertFrom(context, sourceType); }
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) { return (GridViewLength)(DataGridLength)inner.ConvertFrom(context, culture, value); }
    }

    /// <summary>
    /// A column of a RadGridView. Each of its cells is a GridViewCell (styled by CellStyle) holding CellTemplate's
    /// content, or the column's own element where there is no template.
    /// </summary>
    [RuntimeNameProperty("Name")]
    public class GridViewColumn : DataGridColumn
    {
        public static readonly DependencyProperty CellTemplateProperty = DependencyProperty.Register("CellTemplate", typeof(DataTemplate), typeof(GridViewColumn));
        public static new readonly DependencyProperty CellStyleProperty = DependencyProperty.Register("CellStyle", typeof(Style), typeof(GridViewColumn));
        public static readonly DependencyProperty UniqueNameProperty = DependencyProperty.Register("UniqueName", typeof(string), typeof(GridViewColumn));
        public static readonly DependencyProperty IsVisibleProperty = DependencyProperty.Register("IsVisible", typeof(bool), typeof(GridViewColumn),
            new PropertyMetadata(true, (d, e) => ((GridViewColumn)d).Visibility = (bool)e.NewValue ? Visibility.Visible : Visibility.Collapsed));
        public static readonly DependencyProperty IsFilterableProperty = DependencyProperty.Register("IsFilterable", typeof(bool), typeof(GridViewColumn), new PropertyMetadata(true));
        public static readonly DependencyProperty IsGroupableProperty = DependencyProperty.Register("IsGroupable", typeof(bool), typeof(GridViewColumn), new PropertyMetadata(true));
        public static readonly DependencyProperty TextAlignmentProperty = DependencyProperty.Register("TextAlignment", typeof(TextAlignment), typeof(GridViewColumn), new PropertyMetadata(TextAlignment.Left));
        public static readonly DependencyProperty TextWrappingProperty = DependencyProperty.Register("TextWrapping", typeof(TextWrapping), typeof(GridViewColumn), new PropertyMetadata(TextWrapping.NoWrap));

        public string Name { get; set; }
        public DataTemplate CellTemplate { get { return (DataTemplate)GetValue(CellTemplateProperty); } set { SetValue(CellTemplateProperty, value); } }
        /// <summary>The style of this column's GridViewCells.</summary>
        public new Style CellStyle { get { return (Style)GetValue(CellStyleProperty); } set { SetValue(CellStyleProperty, value); } }
        public string UniqueName { get { return (string)GetValue(UniqueNameProperty) ?? Name; } set { SetValue(UniqueNameProperty, value); } }
        public bool IsVisible { get { return (bool)GetValue(IsVisibleProperty); } set { SetValue(IsVisibleProperty, value); } }
        public bool IsFilterable { get { return (bool)GetValue(IsFilterableProperty); } set { SetValue(IsFilterableProperty, value); } }
        public bool IsGroupable { get { return (bool)GetValue(IsGroupableProperty); } set { SetValue(IsGroupableProperty, value); } }
        public bool IsSortable { get { return CanUserSort; } set { CanUserSort = value; } }
        public TextAlignment TextAlignment { get { return (TextAlignment)GetValue(TextAlignmentProperty); } set { SetValue(TextAlignmentProperty, value); } }
        public TextWrapping TextWrapping { get { return (TextWrapping)GetValue(TextWrappingProperty); } set { SetValue(TextWrappingProperty, value); } }

        /// <summary>The grid the column belongs to.</summary>
        public GridViewDataControl DataControl { get { return DataGridOwner as GridViewDataControl; } }

        protected sealed override FrameworkElement GenerateElement(DataGridCell cell, object dataItem)
        {
            return Wrap(CellTemplate != null ? CellTemplate.LoadContent() : CreateCellElement(dataItem));
        }

        protected sealed override FrameworkElement GenerateEditingElement(DataGridCell cell, object dataItem)
        {
            return Wrap(CellTemplate != null ? CellTemplate.LoadContent() : CreateCellEditElement(dataItem) ?? CreateCellElement(dataItem));
        }

        private GridViewCell Wrap(object content)
        {
            GridViewCell gridCell = new GridViewCell(this) { Content = content };
            if (CellStyle != null) gridCell.Style = CellStyle;
            return gridCell;
        }

        /// <summary>The element that shows a cell's value where there is no CellTemplate.</summary>
        protected virtual FrameworkElement CreateCellElement(object dataItem) { return new TextBlock(); }

        /// <summary>The element that edits a cell's value, or null where the cell can't be edited.</summary>
        protected virtual FrameworkElement CreateCellEditElement(object dataItem) { return null; }

        /// <summary>The cell value of a data item (what the column's binding reads), for export.</summary>
        public virtual object GetValueForItem(object item) { return null; }

        protected override object PrepareCellForEdit(FrameworkElement editingElement, RoutedEventArgs editingEventArgs)
        {
            GridViewCell gridCell = editingElement as GridViewCell;
            TextBox text = gridCell == null ? null : gridCell.Content as TextBox;
            if (text != null) { text.Focus(); text.SelectAll(); }
            return null;
        }
    }

    /// <summary>A column that shows (and edits) the value DataMemberBinding reads from each row's item.</summary>
    public class GridViewDataColumn : GridViewColumn
    {
        private BindingBase dataMemberBinding;

        public BindingBase DataMemberBinding
        {
            get { return dataMemberBinding; }
            set
            {
                dataMemberBinding = value;
                Binding binding = value as Binding;
                if (binding != null && binding.Path != null)
                {
                    SortMemberPath = binding.Path.Path;
                    ClipboardContentBinding = binding;
                }
            }
        }

        /// <summary>The binding of the shown text (the same as DataMemberBinding).</summary>
        public BindingBase DisplayMemberBinding { get { return DataMemberBinding; } set { DataMemberBinding = value; } }

        protected override FrameworkElement CreateCellElement(object dataItem)
        {
            TextBlock text = new TextBlock { TextAlignment = TextAlignment, TextWrapping = TextWrapping, VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(2, 0, 2, 0) };
            if (DataMemberBinding != null) BindingOperations.SetBinding(text, TextBlock.TextProperty, DataMemberBinding);
            return text;
        }

        protected override FrameworkElement CreateCellEditElement(object dataItem)
        {
            if (IsReadOnly || DataMemberBinding == null) return null;
            TextBox text = new TextBox { TextAlignment = TextAlignment, BorderThickness = new Thickness(0) };
            BindingOperations.SetBinding(text, TextBox.TextProperty, DataMemberBinding);
            return text;
        }

        public override object GetValueForItem(object item)
        {
            Binding binding = DataMemberBinding as Binding;
            if (item == null || binding == null || binding.Path == null) return item;
            return Telerik.Windows.Data.ItemPropertyReader.GetValue(item, binding.Path.Path);
        }
    }

    /// <summary>A column that shows a check box for a true/false value.</summary>
    public class GridViewCheckBoxColumn : GridViewDataColumn
    {
        protected override FrameworkElement CreateCellElement(object dataItem)
        {
            CheckBox box = new CheckBox { IsEnabled = false, HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center };
            if (DataMemberBinding != null) BindingOperations.SetBinding(box, ToggleButton.IsCheckedProperty, DataMemberBinding);
            return box;
        }

        protected override FrameworkElement CreateCellEditElement(object dataItem)
        {
            if (IsReadOnly || DataMemberBinding == null) return null;
            CheckBox box = new CheckBox { HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center };
            BindingOperations.SetBinding(box, ToggleButton.IsCheckedProperty, DataMemberBinding);
            return box;
        }
    }

    /// <summary>A column of toggle buttons that show and hide each row's details (DetailTemplate, else the grid's RowDetailsTemplate).</summary>
    public class GridViewToggleRowDetailsColumn : GridViewColumn
    {
        public static readonly DependencyProperty DetailTemplateProperty = DependencyProperty.Register("DetailTemplate", typeof(DataTemplate), typeof(GridViewToggleRowDetailsColumn),
            new PropertyMetadata(null, (d, e) => ((GridViewToggleRowDetailsColumn)d).ApplyDetailTemplate()));
        public static readonly DependencyProperty ToggleDetailsCellStyleProperty = DependencyProperty.Register("ToggleDetailsCellStyle", typeof(Style), typeof(GridViewToggleRowDetailsColumn));

        public DataTemplate DetailTemplate { get { return (DataTemplate)GetValue(DetailTemplateProperty); } set { SetValue(DetailTemplateProperty, value); } }
        public Style ToggleDetailsCellStyle { get { return (Style)GetValue(ToggleDetailsCellStyleProperty); } set { SetValue(ToggleDetailsCellStyleProperty, value); } }

        public GridViewToggleRowDetailsColumn() { IsReadOnly = true; CanUserSort = false; }

        internal void ApplyDetailTemplate()
        {
            if (DetailTemplate != null && DataGridOwner != null) DataGridOwner.RowDetailsTemplate = DetailTemplate;
        }

        protected override FrameworkElement CreateCellElement(object dataItem)
        {
            ToggleButton toggle = new ToggleButton { Content = "+", Width = 18, Height = 18, HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center };
            if (ToggleDetailsCellStyle != null && ToggleDetailsCellStyle.TargetType.IsAssignableFrom(typeof(ToggleButton))) toggle.Style = ToggleDetailsCellStyle;
            toggle.Checked += (s, e) => SetDetails(toggle, Visibility.Visible);
            toggle.Unchecked += (s, e) => SetDetails(toggle, Visibility.Collapsed);
            return toggle;
        }

        private void SetDetails(ToggleButton toggle, Visibility visibility)
        {
            toggle.Content = visibility == Visibility.Visible ? "-" : "+";
            DataGridRow row = toggle.ParentOfType<DataGridRow>();
            if (row != null) row.DetailsVisibility = visibility;
        }
    }

    /// <summary>The columns of a RadGridView; a column can also be found by its UniqueName.</summary>
    public class GridViewColumnCollection : ObservableCollection<GridViewColumn>
    {
        public GridViewColumn this[string uniqueName]
        {
            get
            {
                foreach (GridViewColumn column in this)
                    if (string.Equals(column.UniqueName, uniqueName, StringComparison.Ordinal)) return column;
                foreach (GridViewColumn column in this)
                {
                    GridViewDataColumn data = column as GridViewDataColumn;
                    Binding binding = data == null ? null : data.DataMemberBinding as Binding;
                    if (binding != null && binding.Path != null && binding.Path.Path == uniqueName) return column;
                }
                return null;
            }
        }
    }

    /// <summary>A child table of a hierarchical grid (its rows show HierarchyChildTemplate).</summary>
    public class GridViewTableDefinition : DependencyObject { }
}
