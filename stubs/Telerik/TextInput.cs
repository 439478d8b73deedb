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

        private HintAdorner adorner;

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
            HintAdorner.Show(this, ref adorner, IsWatermarkVisible ? Watermark : null);
        }
    }

    /// <summary>Draws a grey hint text over an empty input.</summary>
    internal sealed class HintAdorner : Adorner
    {
        private readonly Control owner;
        private string text;

        private HintAdorner(Control owner) : base(owner) { this.owner = owner; IsHitTestVisible = false; }

        /// <summary>Shows the hint over the control (or removes it where text is null or empty).</summary>
        public static void Show(Control owner, ref HintAdorner adorner, string text)
        {
            AdornerLayer layer = AdornerLayer.GetAdornerLayer(owner);
            if (layer == null) return;
            if (!string.IsNullOrEmpty(text))
            {
                if (adorner == null) { adorner = new HintAdorner(owner); layer.Add(adorner); }
                adorner.text = text;
                adorner.InvalidateVisual();
            }
            else if (adorner != null)
            {
                layer.Remove(adorner);
                adorner = null;
            }
        }

        protected override void OnRender(DrawingContext dc)
        {
            if (string.IsNullOrEmpty(text)) return;
            FormattedText ft = new FormattedText(text, CultureInfo.CurrentUICulture, owner.FlowDirection,
                new Typeface(owner.FontFamily, FontStyles.Italic, owner.FontWeight, owner.FontStretch), owner.FontSize, Brushes.Gray);
            ft.MaxTextWidth = Math.Max(1, owner.ActualWidth - owner.Padding.Left - owner.Padding.Right - 6);
            ft.MaxLineCount = 1;
            ft.Trimming = TextTrimming.CharacterEllipsis;
            dc.DrawText(ft, new Point(owner.Padding.Left + owner.BorderThickness.Left + 3, owner.Padding.Top + owner.BorderThickness.Top + 1));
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
