/*
 * A heat-map colour scale: a numeric Minimum–Maximum range with change notification, plus a
 * collection of gradient stops. The copy constructor clones the stops, so the new palette can be
 * edited without affecting the source.
 */
using GARNEMEX.CS.ViewModels;
using System.Windows.Media;
using System.Xml.Serialization;
namespace GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap
{
    public class ColorPalette : BaseViewModel
    {
        private double _minimum;
        private double _maximum;
        
        public double Minimum
        {
            get
            {
                return _minimum;
            }
            set
            {
                _minimum = value;
                NotifyPropertyChanged(nameof(Minimum));
            }
        }
        public double Maximum
        {
            get
            {
                return _maximum;
            }
            set
            {
                _maximum = value;
                NotifyPropertyChanged(nameof(Maximum));
            }
        }

        /// <summary>
        /// Getter-only, so it can be replaced only in a constructor. The default palette starts
        /// with an empty collection.
        /// </summary>
        public GradientStopCollection Gradients { get; } = new GradientStopCollection();

        public ColorPalette() { }

        /// <summary>
        /// Stores the caller's collection as it is, without cloning, so later edits to it show up
        /// here.
        /// </summary>
        public ColorPalette(GradientStopCollection gradientCollection)
        {
            Gradients = gradientCollection;
        }

        public ColorPalette(ColorPalette colorPalette)
        {
            // Fields are written directly, so copying raises no notifications.
            _minimum = colorPalette._minimum;
            _maximum = colorPalette._maximum;
            // Freezable.Clone makes a deep copy of the stops, so the two palettes don't share
            // GradientStop objects.
            Gradients = colorPalette.Gradients.Clone();
        }
    }
}
