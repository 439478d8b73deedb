// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System.Collections;
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    /// <summary>What an editable combo box does with typed text when it loses focus.</summary>
    public enum ActionOnLostFocus { CommitInput, CancelEdit, None }

    /// <summary>A combo box; EmptyText is shown (greyed) while nothing is selected or typed.</summary>
    public class RadComboBox : ComboBox
    {
        private HintAdorner hint;

        public RadComboBox()
        {
            Loaded += (s, e) => ShowEmptyText();
            AddHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, new TextChangedEventHandler((s, e) => ShowEmptyText()));
        }

        public static readonly DependencyProperty EmptyTextProperty = DependencyProperty.Register("EmptyText", typeof(string), typeof(RadComboBox),
            new PropertyMetadata(null, (d, e) => ((RadComboBox)d).ShowEmptyText()));
        public static readonly DependencyProperty SelectedItemTemplateProperty = DependencyProperty.Register("SelectedItemTemplate", typeof(DataTemplate), typeof(RadComboBox));
        public static readonly DependencyProperty ActionOnLostFocusProperty = DependencyProperty.Register("ActionOnLostFocus", typeof(ActionOnLostFocus), typeof(RadComboBox),
            new PropertyMetadata(ActionOnLostFocus.CommitInput));

        public string EmptyText { get { return (string)GetValue(EmptyTextProperty); } set { SetValue(EmptyTextProperty, value); } }
        public DataTemplate SelectedItemTemplate { get { return (DataTemplate)GetValue(SelectedItemTemplateProperty); } set { SetValue(SelectedItemTemplateProperty, value); } }
        public ActionOnLostFocus ActionOnLostFocus { get { return (ActionOnLostFocus)GetValue(ActionOnLostFocusProperty); } set { SetValue(ActionOnLostFocusProperty, value); } }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            ShowEmptyText();
        }

        private void ShowEmptyText()
        {
            HintAdorner.Show(this, ref hint, SelectedItem == null && string.IsNullOrEmpty(Text) ? EmptyText : null);
        }
    }

    /// <summary>An item of a RadComboBox.</summary>
    public class RadComboBoxItem : ComboBoxItem { }

    /// <summary>A list box.</summary>
    public class RadListBox : ListBox
    {
        public static readonly DependencyProperty AllowDragDropProperty = DependencyProperty.Register("AllowDragDrop", typeof(bool), typeof(RadListBox), new PropertyMetadata(false));
        public bool AllowDragDrop { get { return (bool)GetValue(AllowDragDropProperty); } set { SetValue(AllowDragDropProperty, value); } }
    }

    /// <summary>A list of tiles (a plain list box here).</summary>
    public class RadTileList : ListBox { }

    /// <summary>Items added to and removed from a selection; setting Handled on a Preview... event cancels the change.</summary>
    public class RadSelectionChangedEventArgs : SelectionChangedEventArgs
    {
        public RadSelectionChangedEventArgs(RoutedEvent routedEvent, IList removedItems, IList addedItems) : base(routedEvent, removedItems, addedItems) { }

        protected override void InvokeEventHandler(System.Delegate genericHandler, object genericTarget)
        {
            RadSelectionChangedEventHandler handler = genericHandler as RadSelectionChangedEventHandler;
            if (handler != null) handler(genericTarget, this);
            else base.InvokeEventHandler(genericHandler, genericTarget);
        }
    }

    public delegate void RadSelectionChangedEventHandler(object sender, RadSelectionChangedEventArgs e);
}
