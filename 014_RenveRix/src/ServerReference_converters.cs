/*
 * Holds a plain server record and two one-way WPF converters meant for XAML bindings. One
 * converter returns its parameter when the bound flag is true. The other chooses a Linen row
 * background from five bound values when use or activation counts look out of line. Both
 * ConvertBack methods throw NotSupportedException.
 */
using System;
using System.Windows.Resources;
using LandaRia;
using ElvaVo;
using System.Windows.Data;
using System.Text;
using System.Windows.Media;
using System.Windows;
using System.Resources;

namespace RenveRix
{
    public class ServerReference
    {
        public int ServerId { get; set; }
        public string ServerName { get; set; }
        public bool IsServer { get; set; }
        public bool RequiresActivation { get; set; }
        public MFTEnums.ProductFlags ProductUse { get; set; }
        public string OSVersion { get; set; }
        public MFTEnums.ProductFlags LicensedUse { get; set; }

        /// <summary>
        /// The output leaves out RequiresActivation and OSVersion; enum values print by their
        /// names.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder(4096);

            sb.AppendFormat("ServerReference ServerName={0}", ServerName);
            sb.AppendFormat(", ServerId={0}", ServerId);
            sb.AppendFormat(", IsServer={0}", IsServer);
            sb.AppendFormat(", ProductUse={0}", ProductUse);
            sb.AppendFormat(", LicensedUse={0}", LicensedUse);

            return sb.ToString();
        }
    }

    /// <summary>
    /// If the bound value is true, then return the converter parameter (the warning icon).  Else return null.
    /// </summary>
    public class DisplayWarningIconConverter : IValueConverter
    {
        /// <summary>
        /// Convert.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            object convertedValue = null;

            // Null returns null. A bool or a string such as "True" converts, and a value that
            // cannot convert throws out of Convert, because nothing here catches it.
            if (value != null && System.Convert.ToBoolean(value))
            {
                return parameter;
            }
            return convertedValue;
        }

        /// <summary>
        /// ConvertBack.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }


    /// <summary>
    /// Return a linen background brush for rows whose counts exceed their limits; otherwise null.
    /// </summary>
    public class LicenseGridRowBackgroundConverter : System.Windows.Data.IMultiValueConverter
    {
        /// <summary>
        /// Convert.
        /// </summary>
        public object Convert(object[] values, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Expects at least five values in this order: uses, entitles, installs, activations
            // and a ProductIds value. If there are fewer, indexing throws, the catch reports it
            // and null is returned.
            object convertedValue = null;
            int uses = 0;
            int entitles = 0;
            int installs = 0;
            int activations = 0;
            MELRADEXBase.ProductIds product = MELRADEXBase.ProductIds.OBTain;

            convertedValue = null;
            try
            {
                if (values != null)
                {
                    if (values[0] != DependencyProperty.UnsetValue)
                    {
                        // An unset binding or text that does not parse leaves the count at 0,
                        // because TryParse writes 0 when it fails.
                        Int32.TryParse(values[0].ToString(), out uses);
                    }
                    if (values[1] != DependencyProperty.UnsetValue)
                    {
                        Int32.TryParse(values[1].ToString(), out entitles);
                    }

                    if (values[2] != DependencyProperty.UnsetValue)
                    {
                        Int32.TryParse(values[2].ToString(), out installs);
                    }

                    if (values[3] != DependencyProperty.UnsetValue)
                    {
                        Int32.TryParse(values[3].ToString(), out activations);
                    }

                    if (values[4] != DependencyProperty.UnsetValue)
                    {
                        // This is an unboxing cast, so a value of any other type throws
                        // InvalidCastException, which the catch handles.
                        product = (MELRADEXBase.ProductIds)values[4];
                    }

                    // With entitles 5 and uses 1 the row is highlighted. With uses 0 it is
                    // highlighted only when entitles exceeds 2: entitles 3 is highlighted,
                    // entitles 2 is not.
                    if (entitles > uses)
                    {
                        if (uses > 0)
                        {
                            convertedValue = new SolidColorBrush(Colors.Linen);
                        }
                        else if (entitles > 2)
                        {
                            convertedValue = new SolidColorBrush(Colors.Linen);
                        }
                    }

                    // Products other than OBTain are highlighted whenever activations exceed
                    // installs. For OBTain this rule applies only when uses is 0, so OBTain with 4
                    // activations, 2 installs and 1 use gets nothing from this rule. Both rules
                    // set the same brush, so their order does not matter.
                    if (activations > installs)
                    {
                        if (product != MELRADEXBase.ProductIds.OBTain || uses == 0)
                        {
                            convertedValue = new SolidColorBrush(Colors.Linen);
                        }
                    }

                }
            }
            catch (Exception except)
            {
                // No owner window is passed. The method then returns null, so the row keeps its
                // default background.
                Globals.g_WPFThemes.DebugNotify(except, null);
            }

            return convertedValue;
        }

        /// <summary>
        /// ConvertBack.
        /// </summary>
        public object[] ConvertBack(object value, System.Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

}
