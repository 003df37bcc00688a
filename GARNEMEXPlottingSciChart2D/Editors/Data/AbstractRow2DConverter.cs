using System;
using System.Globalization;
using System.Windows.Data;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Data
{
    /// <summary>
    /// Abstract convert for base row items
    /// </summary>
    public abstract class AbstractRow2DConverter : IValueConverter
    {
        /// <summary>
        /// Convert based on row 2d view model
        /// </summary>
        /// <param name="viewModel"></param>
        /// <returns></returns>
        public abstract object Convert(Row2DViewModel viewModel);

        /// <summary>
        /// Convert back based on the object converted.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public abstract object ConvertBack(object value);

        /// <summary>
        /// Convert the incoming value.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="targetType"></param>
        /// <param name="parameter">Must be the Index of the Line Data.</param>
        /// <param name="culture"></param>
        /// <returns></returns>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Any value that is not a Row2DViewModel converts to null, and the parameter is not
            // used.
            object returnValue = null;
            if (value is Row2DViewModel viewModel)
            {
                returnValue = Convert(viewModel);
            }
            return returnValue;
        }

        /// <summary>
        /// Passes only the value on; the target type, parameter and culture are ignored.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return ConvertBack(value);
        }
    }
}
