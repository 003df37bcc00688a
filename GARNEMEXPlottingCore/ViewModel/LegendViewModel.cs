/*
 * Base view model for one legend entry, exposing the appearance values a legend view binds to:
 * series name, fill and stroke brushes, stroke thickness and dash pattern, rectangle and row
 * sizes, an image and the visibility of an XY symbol stack. Every setter is protected, so only a
 * derived legend type can assign these values. Each assignment raises a property change
 * notification even when the value is unchanged. Selection state is left to the derived class
 * through the abstract IsSelected.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core.DataModel;

namespace GARNEMEX.Plotting.Core.ViewModel
{
    public abstract class LegendViewModel : BaseViewModel
    {
        /// <summary>
        /// Brushes start transparent and the stack collapsed, so a fresh entry draws nothing
        /// visible; the dash array and image start null, and the sizes start at zero.
        /// </summary>
        private double _rectThickness;
        private Visibility _stackVisibility = Visibility.Collapsed;
        private Brush _fill = Brushes.Transparent;
        private Brush _stroke = Brushes.Transparent;
        private double _strokeThickness;
        private DoubleCollection _strokeDashArray;
        private double _rectHeight;
        private string _seriesName = "";
        private double _symbolRowHeight;
        private ImageSource _imgSource;

        protected LegendViewModel()
        {
            
        }

        #region Abstract Properties

        /// <summary>
        /// Abstract with a public setter, so each derived legend decides how selection is stored
        /// and shown; nothing in this class reacts to it.
        /// </summary>
        public abstract bool IsSelected { get; set; }

        #endregion

        #region Properties

        public double SelectedRectThickness
        {
            get => _rectThickness;
            protected set
            {
                _rectThickness = value;
                NotifyPropertyChanged();
            }
        }


        public Visibility XyStackVisibility
        {
            get => _stackVisibility;
            protected set
            {
                _stackVisibility = value;
                NotifyPropertyChanged();
            }
        }


        public Brush Fill
        {
            get => _fill;
            protected set
            {
                _fill = value;
                NotifyPropertyChanged();
            }
        }


        public Brush Stroke
        {
            get => _stroke;
            protected set
            {
                _stroke = value;
                NotifyPropertyChanged();
            }
        }


        public double StrokeThickness
        {
            get => _strokeThickness;
            protected set
            {
                _strokeThickness = value;
                NotifyPropertyChanged();
            }
        }


        /// <summary>
        /// The initial value is null, and WPF draws a stroke with no dash array as a solid line.
        /// </summary>
        public DoubleCollection StrokeDashArray
        {
            get => _strokeDashArray;
            protected set
            {
                _strokeDashArray = value;
                NotifyPropertyChanged();
            }
        }


        public double RectHeight
        {
            get => _rectHeight;
            protected set
            {
                _rectHeight = value;
                NotifyPropertyChanged();
            }
        }


        public string SeriesName
        {
            get => _seriesName;
            protected set
            {
                _seriesName = value;
                NotifyPropertyChanged();
            }
        }

        /// <summary>
        /// Starts null, so a view bound to it shows no image until a derived class assigns one.
        /// </summary>
        public ImageSource ImageSource
        {
            get => _imgSource;
            protected set
            {
                _imgSource = value;
                NotifyPropertyChanged();
            }
        }


        public double SymbolRowHeight
        {
            get => _symbolRowHeight;
            protected set
            {
                _symbolRowHeight = value;
                NotifyPropertyChanged();
            }
        }

        #endregion
    }
}
