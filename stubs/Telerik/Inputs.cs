// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Telerik.Windows.Controls
{
    /// <summary>Old and new value of a numeric input.</summary>
    public class RadRangeBaseValueChangedEventArgs : RoutedEventArgs
    {
        public RadRangeBaseValueChangedEventArgs(RoutedEvent routedEvent, double? oldValue, double? newValue) : base(routedEvent)
        {
            OldValue = oldValue;
            NewValue = newValue;
        }
        public double? OldValue { get; private set; }
        public double? NewValue { get; private set; }
    }

    public delegate void RadRangeBaseValueChangedEventHandler(object sender, RadRangeBaseValueChangedEventArgs e);

    /// <summary>A number typed in a text box, kept within Minimum..Maximum; Up/Down keys and the mouse wheel step it.</summary>
    public class RadNumericUpDown : TextBox
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register("Value", typeof(double?), typeof(RadNumericUpDown),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RadNumericUpDown)d).OnValueChanged((double?)e.OldValue, (double?)e.NewValue), (d, v) => ((RadNumericUpDown)d).Coerce((double?)v)));
        public static readonly DependencyProperty MinimumProperty = DependencyProperty.Register("Minimum", typeof(double), typeof(RadNumericUpDown),
            new PropertyMetadata(double.MinValue, (d, e) => d.CoerceValue(ValueProperty)));
        public static readonly DependencyProperty MaximumProperty = DependencyProperty.Register("Maximum", typeof(double), typeof(RadNumericUpDown),
            new PropertyMetadata(double.MaxValue, (d, e) => d.CoerceValue(ValueProperty)));
        public static readonly DependencyProperty SmallChangeProperty = DependencyProperty.Register("SmallChange", typeof(double), typeof(RadNumericUpDown), new PropertyMetadata(1.0));
        public static readonly DependencyProperty IsIntegerProperty = DependencyProperty.Register("IsInteger", typeof(bool), typeof(RadNumericUpDown),
            new PropertyMetadata(false, (d, e) => ((RadNumericUpDown)d).ShowValue()));
        public static readonly DependencyProperty NumberDecimalDigitsProperty = DependencyProperty.Register("NumberDecimalDigits", typeof(int), typeof(RadNumericUpDown),
            new PropertyMetadata(2, (d, e) => ((RadNumericUpDown)d).ShowValue()));
        public static readonly RoutedEvent ValueChangedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble,
            typeof(RadRangeBaseValueChangedEventHandler), typeof(RadNumericUpDown));

        private bool showing;
        private bool parsing;

        public double? Value { get { return (double?)GetValue(ValueProperty); } set { SetValue(ValueProperty, value); } }
        public double Minimum { get { return (double)GetValue(MinimumProperty); } set { SetValue(MinimumProperty, value); } }
        public double Maximum { get { return (double)GetValue(MaximumProperty); } set { SetValue(MaximumProperty, value); } }
        public double SmallChange { get { return (double)GetValue(SmallChangeProperty); } set { SetValue(SmallChangeProperty, value); } }
        public bool IsInteger { get { return (bool)GetValue(IsIntegerProperty); } set { SetValue(IsIntegerProperty, value); } }
        public int NumberDecimalDigits { get { return (int)GetValue(NumberDecimalDigitsProperty); } set { SetValue(NumberDecimalDigitsProperty, value); } }

        public event RadRangeBaseValueChangedEventHandler ValueChanged
        {
            add { AddHandler(ValueChangedEvent, value); }
            remove { RemoveHandler(ValueChangedEvent, value); }
        }

        private object Coerce(double? value)
        {
            if (!value.HasValue) return null;
            double v = Math.Max(Minimum, Math.Min(Maximum, value.Value));
            return IsInteger ? Math.Round(v) : Math.Round(v, Math.Max(0, Math.Min(15, NumberDecimalDigits)));
        }

        private void OnValueChanged(double? oldValue, double? newValue)
        {
            if (!parsing) ShowValue();
            RaiseEvent(new RadRangeBaseValueChangedEventArgs(ValueChangedEvent, oldValue, newValue));
        }

        private void ShowValue()
        {
            showing = true;
            try
            {
                double? v = Value;
                Text = v.HasValue ? v.Value.ToString(IsInteger ? "F0" : "F" + Math.Max(0, NumberDecimalDigits), CultureInfo.CurrentCulture) : string.Empty;
            }
            finally { showing = false; }
        }

        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);
            if (showing) return;
            double parsed;
            parsing = true;
            try
            {
                if (string.IsNullOrWhiteSpace(Text)) SetCurrentValue(ValueProperty, null);
                else if (double.TryParse(Text, NumberStyles.Number, CultureInfo.CurrentCulture, out parsed)) SetCurrentValue(ValueProperty, parsed);
            }
            finally { parsing = false; }
        }

        protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnLostKeyboardFocus(e);
            ShowValue();
        }

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            if (e.Key == Key.Up || e.Key == Key.Down)
            {
                Step(e.Key == Key.Up ? SmallChange : -SmallChange);
                e.Handled = true;
            }
            base.OnPreviewKeyDown(e);
        }

        protected override void OnMouseWheel(MouseWheelEventArgs e)
        {
            if (IsKeyboardFocusWithin)
            {
                Step(e.Delta > 0 ? SmallChange : -SmallChange);
                e.Handled = true;
            }
            base.OnMouseWheel(e);
        }

        private void Step(double by)
        {
            if (IsReadOnly || !IsEnabled) return;
            double start = Value ?? Math.Max(Minimum, Math.Min(Maximum, 0));
            SetCurrentValue(ValueProperty, start + by);
        }
    }

    /// <summary>A date picker.</summary>
    public class RadDatePicker : DatePicker { }

    /// <summary>What a date/time picker shows of its value.</summary>
    public enum DateTimePickerFormat { DateTime, Date, Time }

    /// <summary>A date picker whose value (SelectedValue) also keeps the time of day.</summary>
    public class RadDateTimePicker : DatePicker
    {
        public static readonly DependencyProperty SelectedValueProperty = DependencyProperty.Register("SelectedValue", typeof(DateTime?), typeof(RadDateTimePicker),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RadDateTimePicker)d).OnSelectedValueChanged()));
        public static readonly DependencyProperty DisplayFormatProperty = DependencyProperty.Register("DisplayFormat", typeof(DateTimePickerFormat), typeof(RadDateTimePicker),
            new PropertyMetadata(DateTimePickerFormat.DateTime));
        public static readonly DependencyProperty ShowPopupButtonProperty = DependencyProperty.Register("ShowPopupButton", typeof(bool), typeof(RadDateTimePicker), new PropertyMetadata(true));
        public static readonly DependencyProperty CultureProperty = DependencyProperty.Register("Culture", typeof(CultureInfo), typeof(RadDateTimePicker),
            new PropertyMetadata(null, (d, e) => ((RadDateTimePicker)d).OnCultureChanged()));
        public static readonly DependencyProperty LoopSelectionProperty = DependencyProperty.Register("LoopSelection", typeof(bool), typeof(RadDateTimePicker), new PropertyMetadata(false));

        private bool syncing;

        public DateTime? SelectedValue { get { return (DateTime?)GetValue(SelectedValueProperty); } set { SetValue(SelectedValueProperty, value); } }
        public DateTimePickerFormat DisplayFormat { get { return (DateTimePickerFormat)GetValue(DisplayFormatProperty); } set { SetValue(DisplayFormatProperty, value); } }
        public bool ShowPopupButton { get { return (bool)GetValue(ShowPopupButtonProperty); } set { SetValue(ShowPopupButtonProperty, value); } }
        /// <summary>The culture the value is shown in (the element's language follows it).</summary>
        public CultureInfo Culture { get { return (CultureInfo)GetValue(CultureProperty); } set { SetValue(CultureProperty, value); } }

        private void OnCultureChanged()
        {
            if (Culture != null) Language = System.Windows.Markup.XmlLanguage.GetLanguage(Culture.IetfLanguageTag);
            else ClearValue(LanguageProperty);
        }

        public bool LoopSelection { get { return (bool)GetValue(LoopSelectionProperty); } set { SetValue(LoopSelectionProperty, value); } }

        /// <summary>The time of day of the value.</summary>
        public TimeSpan? SelectedTime
        {
            get { return SelectedValue.HasValue ? SelectedValue.Value.TimeOfDay : (TimeSpan?)null; }
            set { SelectedValue = value.HasValue ? (SelectedValue ?? DateTime.Today).Date + value.Value : (DateTime?)null; }
        }

        public string DateTimeText { get { return SelectedValue.HasValue ? SelectedValue.Value.ToString(Culture ?? CultureInfo.CurrentCulture) : string.Empty; } }

        private void OnSelectedValueChanged()
        {
            if (syncing) return;
            syncing = true;
            try { SetCurrentValue(SelectedDateProperty, SelectedValue.HasValue ? SelectedValue.Value.Date : (DateTime?)null); }
            finally { syncing = false; }
        }

        protected override void OnSelectedDateChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectedDateChanged(e);
            if (syncing) return;
            syncing = true;
            try
            {
                DateTime? date = SelectedDate;
                TimeSpan time = SelectedValue.HasValue ? SelectedValue.Value.TimeOfDay : TimeSpan.Zero;
                SetCurrentValue(SelectedValueProperty, date.HasValue ? date.Value.Date + time : (DateTime?)null);
            }
            finally { syncing = false; }
        }
    }

    /// <summary>A time picker: the value's time of day is what counts.</summary>
    public class RadTimePicker : RadDateTimePicker { }

    /// <summary>A text box for a date and time.</summary>
    public class RadMaskedDateTimeInput : TextBox
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register("Value", typeof(DateTime?), typeof(RadMaskedDateTimeInput),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RadMaskedDateTimeInput)d).Show()));
        private bool showing;

        public DateTime? Value { get { return (DateTime?)GetValue(ValueProperty); } set { SetValue(ValueProperty, value); } }

        private void Show()
        {
            showing = true;
            try { Text = Value.HasValue ? Value.Value.ToString(CultureInfo.CurrentCulture) : string.Empty; }
            finally { showing = false; }
        }

        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);
            if (showing) return;
            DateTime parsed;
            if (string.IsNullOrWhiteSpace(Text)) SetCurrentValue(ValueProperty, null);
            else if (DateTime.TryParse(Text, CultureInfo.CurrentCulture, DateTimeStyles.None, out parsed)) SetCurrentValue(ValueProperty, parsed);
        }
    }

    /// <summary>A text box whose text is also its Value.</summary>
    public class RadMaskedTextInput : TextBox
    {
        public string Value { get { return Text; } set { Text = value; } }
    }
}
