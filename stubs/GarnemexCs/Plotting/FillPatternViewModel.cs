// Stand-in for GARNEMEX.CS (not in the tree): the fill-pattern preview of the line and symbol editors. These two
// classes use the plotting core's FillPattern and RmaBrushes, so they are compiled into GARNEMEXPlottingSciChart2D, not into GarnemexCs.
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;
using GARNEMEX.Plotting.Core.DataModel;

namespace GARNEMEX.CS.UI
{
    /// <summary>One fill pattern and the colours its preview is drawn in.</summary>
    public abstract class FillPatternViewModel
    {
        public abstract FillPattern FillPattern { get; set; }
        public abstract Color FillColor { get; }
        public abstract Color StrokeColor { get; }
    }

    /// <summary>Turns a fill pattern into a preview brush in the colours of its entry in <see cref="ViewModel"/>.</summary>
    public class FillPatternTypeConverter : IValueConverter
    {
        public List<FillPatternViewModel> ViewModel { get; set; } = new List<FillPatternViewModel>();

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is not FillPattern pattern)
                return value;
            FillPatternViewModel entry = ViewModel?.FirstOrDefault(vm => vm.FillPattern == pattern);
            return RmaBrushes.CreateBrush(entry?.FillColor ?? Colors.Black, pattern);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => value;
    }
}
