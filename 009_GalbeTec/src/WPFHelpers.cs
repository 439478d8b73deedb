using System;
using System.Windows;
using System.Windows.Controls;

namespace GalbeTec
{
    // Attached properties for XAML (032's ListenGeneralControl.xaml sets WPFHelpers.EnumDataSource on a combo box).
    public static class WPFHelpers
    {
        /// <summary>
        /// An enum type whose values become the ItemsSource of the ItemsControl the property is set on,
        /// so SelectedValue can be bound straight to a property of that enum type.
        /// </summary>
        public static readonly DependencyProperty EnumDataSourceProperty = DependencyProperty.RegisterAttached(
            "EnumDataSource", typeof(Type), typeof(WPFHelpers), new PropertyMetadata(null, OnEnumDataSourceChanged));

        public static Type GetEnumDataSource(DependencyObject Element)
        {
            return (Type)Element.GetValue(EnumDataSourceProperty);
        }

        public static void SetEnumDataSource(DependencyObject Element, Type Value)
        {
            Element.SetValue(EnumDataSourceProperty, Value);
        }

        private static void OnEnumDataSourceChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ItemsControl Items = d as ItemsControl;
            if (Items == null)
            {
                return;
            }
            Type EnumType = e.NewValue as Type;
            if (EnumType != null && EnumType.IsEnum)
            {
                Items.ItemsSource = Enum.GetValues(EnumType);
            }
            else
            {
                Items.ItemsSource = null;
            }
        }
    }
}
