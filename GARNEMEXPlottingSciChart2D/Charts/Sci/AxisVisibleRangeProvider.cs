/*
 * Holds an axis range in a dependency property so it can be bound, and also raises PropertyChanged
 * whenever Range is set through the CLR property.
 */
using SciChart.Data.Model;
using System.ComponentModel;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci
{
    public class AxisVisibleRangeProvider : DependencyObject, INotifyPropertyChanged
    {
        public AxisVisibleRangeProvider(IRange range)
        {
            Range = range;
        }

        public IRange Range
        {
            get => GetValue(RangeDependencyProperty) as IRange;
            set
            {
                SetValue(RangeDependencyProperty, value);
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Range)));
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Registered with DependencyObject as owner; a direct SetValue call bypasses the Range
        /// setter and raises no PropertyChanged.
        /// </summary>
        public static readonly DependencyProperty RangeDependencyProperty =
           DependencyProperty.Register(nameof(Range), typeof(IRange), typeof(DependencyObject));
    }
}
