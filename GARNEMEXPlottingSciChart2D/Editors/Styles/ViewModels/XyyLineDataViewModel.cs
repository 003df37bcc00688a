/*
 * Wraps Xyy line data for the styles editor. The data goes to the Xy base as SciLineData, and a
 * typed reference is kept for the Y1 members. The private Y1 properties read and write through to
 * that data and raise change notifications.
 */
using System.Windows.Media;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels
{
    public class XyyLineDataViewModel : XyLineDataViewModel
    {
        /// <summary>
        /// Typed reference to the same object given to the base, so writes here and through the
        /// base reach one data object.
        /// </summary>
        public IXyySciLineData2D LineData { get; }

        private Color StrokeColorY1
        {
            get => LineData.StrokeColorY1;
            set
            {
                LineData.StrokeColorY1 = value;
                NotifyPropertyChanged(nameof(StrokeColorY1));
            }
        }

        private double[] StrokeDashArrayY1
        {
            get => LineData.StrokeDashArrayY1;
            set
            {
                LineData.StrokeDashArrayY1 = value;
                NotifyPropertyChanged(nameof(StrokeDashArrayY1));
            }
        }

        /// <summary>
        /// Nullable, so the Y1 fill can be left unset.
        /// </summary>
        private Color? FillColorY1
        {
            get => LineData.FillColorY1;
            set
            {
                LineData.FillColorY1 = value;
                NotifyPropertyChanged(nameof(FillColorY1));
            }
        }

        /// <summary>
        /// The base receives null when lineData is not a SciLineData, while LineData still holds
        /// the object.
        /// </summary>
        public XyyLineDataViewModel(IXyySciLineData2D lineData) : base(lineData as SciLineData)
        {
            LineData = lineData;
        }
    }
}
