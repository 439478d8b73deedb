// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    /// <summary>A text box that shows a watermark (a hint) while it is empty and has no focus.</summary>
    public class RadWatermarkTextBox : TextBox
    {
        public static readonly DependencyProperty WatermarkContentProperty = DependencyProperty.Register(
            "WatermarkContent", typeof(object), typeof(RadWatermarkTextBox), new PropertyMetadata(null, (d, e) => ((RadWatermarkTextBox)d).UpdateWatermark()));
        public static readonly DependencyProperty TextTrimmingProperty = DependencyProperty.Register(
            "TextTrimming", typeof(TextTrimming), typeof(RadWatermarkTextBox), new PropertyMetadata(TextTrimming.None));

        private WatermarkAdorner adorner;

        public RadWatermarkTextBox()
        {
            Loaded += (s, e) => UpdateWatermark();
        }

        public object WatermarkContent { get { return GetValue(WatermarkContentProperty); } set { SetValue(WatermarkContentProperty, value); } }

        /// <summary>The watermark given as text (the same value as WatermarkContent).</summary>
        public string Watermark
        {
            get { return WatermarkContent == null ? null : WatermarkContent.ToString(); }
            set { WatermarkContent = value; }
        }

        /// <summary>The text as typed so far (the same as Text).</summary>
        public string CurrentText { get { return Text; } set { Text = value; } }

        public TextTrimming TextTrimming { get { return (TextTrimming)GetValue(TextTrimmingProperty); } set { SetValue(TextTrimmingProperty, value); } }

        public bool IsWatermarkVisible { get { return string.IsNullOrEmpty(Text) && !IsKeyboardFocusWithin && WatermarkContent != null; } }

        protected override void OnTextChanged(TextChangedEventArgs e) { base.OnTextChanged(e); UpdateWatermark(); }
        protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e) { base.OnGotKeyboardFocus(e); UpdateWatermark(); }
        protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e) { base.OnLostKeyboardFocus(e); UpdateWatermark(); }

        private void UpdateWatermark()
        {
            AdornerLayer layer = AdornerLayer.GetAdornerLayer(this);
            if (layer == null) return;
            if (IsWatermarkVisible)
            {
                if (adorner == null) { adorner = new WatermarkAdorner(this); layer.Add(adorner); }
                adorner.InvalidateVisual();
            }
            else if (adorner != null)
            {
                layer.Remove(adorner);
                adorner = null;
            }
        }

        private sealed class WatermarkAdorner : Adorner
        {
            private readonly RadWatermarkTextBox box;
            public WatermarkAdorner(RadWatermarkTextBox box) : base(box) { this.box = box; IsHitTestVisible = false; }

            protected override void OnRender(DrawingContext dc)
            {
                string text = box.Watermark;
                if (string.IsNullOrEmpty(text)) return;
                FormattedText ft = new FormattedText(text, CultureInfo.CurrentUICulture, box.FlowDirection,
                    new Typeface(box.FontFamily, FontStyles.Italic, box.FontWeight, box.FontStretch), box.FontSize, Brushes.Gray);
                ft.MaxTextWidth = Math.Max(1, box.ActualWidth - box.Padding.Left - box.Padding.Right - 6);
                ft.MaxLineCount = 1;
                ft.Trimming = TextTrimming.CharacterEllipsis;
                dc.DrawText(ft, new Point(box.Padding.Left + box.BorderThickness.Left + 3, box.Padding.Top + box.BorderThickness.Top + 1));
            }
        }
    }

    /// <summary>Selects all of a text box's (or password box's) text when it gets focus.</summary>
    public static class TextBoxBehavior
    {
        public static readonly DependencyProperty SelectAllTextOnFocusProperty = DependencyProperty.RegisterAttached(
            "SelectAllTextOnFocus", typeof(bool), typeof(TextBoxBehavior), new PropertyMetadata(false, OnSelectAllTextOnFocusChanged));

        public static bool GetSelectAllTextOnFocus(DependencyObject element) { return (bool)element.GetValue(SelectAllTextOnFocusProperty); }
        public static void SetSelectAllTextOnFocus(DependencyObject element, bool value) { element.SetValue(SelectAllTextOnFocusProperty, value); }

        private static void OnSelectAllTextOnFocusChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            UIElement element = d as UIElement;
            if (element == null) return;
            element.GotKeyboardFocus -= SelectAll;
            if ((bool)e.NewValue) element.GotKeyboardFocus += SelectAll;
        }

        private static void SelectAll(object sender, KeyboardFocusChangedEventArgs e)
        {
            System.Windows.Controls.Primitives.TextBoxBase text = sender as System.Windows.Controls.Primitives.TextBoxBase;
            if (text != null) { text.SelectAll(); return; }
            PasswordBox password = sender as PasswordBox;
            if (password != null) password.SelectAll();
        }
    }
}
