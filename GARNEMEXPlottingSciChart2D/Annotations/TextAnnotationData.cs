/*
 * Holds the settings for one text annotation and copies them onto a SciChart
 * TextAnnotationViewModel. Each property setter stores its value and then calls
 * NotifyPropertyChanged with the property name written as a string, so renaming a property means
 * updating that string as well. Chart name and axis ids go to the SciAnnotationData base class.
 * The two overrides split the work: BuildAnnotation creates a new view model with no values set,
 * and UpdateSpecificAnnotationData writes this object's current values into a view model it is
 * given.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using SciChart.Charting.Visuals.Annotations;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Data.Model;



namespace GARNEMEX.Plotting.SciChart2D.Annotations
{
    public class TextAnnotationData<X, Y> : SciAnnotationData
        where X : IComparable
        where Y : IComparable
    {
        /// <summary>
        /// Starts as null and is set by the constructor.
        /// </summary>
        private string _text;
        public string Text
        {
            get => _text;
            set
            {
                _text = value;
                NotifyPropertyChanged("Text");
            }
        }

        /// <summary>
        /// Defaults to 16 here, but the constructor always overwrites it with its fontSize
        /// argument.
        /// </summary>
        private int _fontSize = 16;
        public int FontSize
        {
            get => _fontSize;
            set
            {
                _fontSize = value;
                NotifyPropertyChanged("FontSize");
            }
        }

        /// <summary>
        /// Null until assigned, and copied to the view model as it is.
        /// </summary>
        private Brush _background;
        public Brush Background
        {
            get => _background;
            set
            {
                _background = value;
                NotifyPropertyChanged("Background");
            }
        }

        private HorizontalAnchorPoint _horizontalAnchorPoint;
        public HorizontalAnchorPoint HorizontalAnchorPoint
        {
            get => _horizontalAnchorPoint;
            set
            {
                _horizontalAnchorPoint = value;
                NotifyPropertyChanged("HorizontalAnchorPoint");
            }
        }

        private VerticalAnchorPoint _verticalAnchorPoint;
        public VerticalAnchorPoint VerticalAnchorPoint
        {
            get => _verticalAnchorPoint;
            set
            {
                _verticalAnchorPoint = value;
                NotifyPropertyChanged("VerticalAnchorPoint");
            }
        }

        private CornerRadius _cornerRadius;

        public CornerRadius CornerRadius
        {
            get => _cornerRadius;
            set
            {
                _cornerRadius = value;
                NotifyPropertyChanged("CornerRadius");
            }
        }

        private FontFamily _fontFamily;
        public FontFamily FontFamily
        {
            get => _fontFamily;
            set
            {
                _fontFamily = value;
                NotifyPropertyChanged("FontFamily");
            }
        }

        private FontWeight _fontWeight;
        public FontWeight FontWeight
        {
            get => _fontWeight;
            set
            {
                _fontWeight = value;
                NotifyPropertyChanged("FontWeight");
            }
        }

        private TextAlignment _textAlignment;
        public TextAlignment TextAlignment
        {
            get => _textAlignment;
            set
            {
                _textAlignment = value;
                NotifyPropertyChanged("TextAlignment");
            }
        }
        private Stretch _textStretch;
        public Stretch TextStretch
        {
            get => _textStretch;
            set
            {
                _textStretch = value;
                NotifyPropertyChanged("TextStretch");
            }
        }

        /// <summary>
        /// The axis ids go to the base constructor and are then assigned again. Text and FontSize
        /// are set through their properties, so change notifications are raised during
        /// construction.
        /// </summary>
        public TextAnnotationData(string text, int fontSize, string chartName, string xAxisId, string yAxisId)
            :base(chartName, xAxisId, yAxisId)
        {
            this.Text = text;
            this.FontSize = fontSize;
            this.XAxisId = xAxisId;
            this.YAxisId = yAxisId;
        }

        protected override void UpdateSpecificAnnotationData(IAnnotationViewModel viewModel)
        {
            // The direct cast throws InvalidCastException for any other view model type, so only a
            // TextAnnotationViewModel, such as the one from BuildAnnotation, can be passed in.
            TextAnnotationViewModel vm = (TextAnnotationViewModel) viewModel;
            vm.X1 = this.X1;
            // X2 and Y2 repeat X1 and Y1, so the annotation sits at a single point. For example,
            // X1 = 5 and Y1 = 2 put both corners at (5, 2).
            vm.X2 = this.X1;
            vm.Y1 = this.Y1;
            vm.Y2 = this.Y1;
            vm.Text = this.Text;
            vm.FontSize = this.FontSize;
            vm.HorizontalAnchorPoint = this.HorizontalAnchorPoint;
            vm.VerticalAnchorPoint = this.VerticalAnchorPoint;
            vm.Background = this.Background;
            vm.CornerRadius = this.CornerRadius;
            vm.FontFamily = this.FontFamily;
            vm.FontWeight = this.FontWeight;
            vm.TextAlignment = this.TextAlignment;
            vm.TextStretch = this.TextStretch;
        }

        /// <summary>
        /// The new view model carries no values; they arrive only when UpdateSpecificAnnotationData
        /// is called with it.
        /// </summary>
        protected override IAnnotationViewModel BuildAnnotation()
        {
            TextAnnotationViewModel vm = new TextAnnotationViewModel();
            return vm;
        }
   
    }
}
