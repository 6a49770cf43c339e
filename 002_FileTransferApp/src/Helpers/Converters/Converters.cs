/*
 * Converters for XAML bindings. A value counts as true only when it is a boxed bool true, so null
 * or a value of any other type takes the false branch.
 */
using System;
using System.Globalization;
using Xamarin.Forms;

namespace FileTransferApp.Helpers.Converters
{
    /// <summary>Picks one of two embedded images by a bool.</summary>
    public class BoolToImageValue : IValueConverter
    {
        public string TrueValue { get; set; }
        public string FalseValue { get; set; }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return "resource://FileTransferApp.GFX." + ((value is bool b && b) ? TrueValue : FalseValue);
        }

        /// <summary>
        /// The image and colour converters are one-way; ConvertBack throws NotSupportedException.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => throw new NotSupportedException();
    }

    /// <summary>Picks one of two colours ("RRGGBB") by a bool, as an SVG replacement map.</summary>
    public class BoolToReplacementMap : IValueConverter
    {
        public string TrueValue { get; set; }
        public string FalseValue { get; set; }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return CVColors.ReplaceMapColorBtnBG((value is bool b && b) ? TrueValue : FalseValue);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => throw new NotSupportedException();
    }

    public class NotConverter : IValueConverter
    {
        /// <summary>
        /// Negates the bool, so null gives true; ConvertBack negates the same way, so a two-way
        /// binding round-trips.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) => !(value is bool b && b);

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => !(value is bool b && b);
    }
}
