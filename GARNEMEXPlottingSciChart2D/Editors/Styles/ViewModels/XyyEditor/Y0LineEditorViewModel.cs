/*
 * Edits the first line of Xyy data by reading and writing the style, fill and stroke members
 * directly on the shared IXyySciLineData2D object. The Y1 members are left alone, so the edits
 * show wherever that object is drawn.
 */
using GARNEMEX.Plotting.SciChart2D.DataModel;
using System.Windows.Media;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.XyyEditor
{
    internal class Y0LineEditorViewModel : SingleLineEditorViewModel
    {
        private readonly IXyySciLineData2D _lineData;

        /// <summary>
        /// The getter reads LineStyle, while the setter writes StrokeDashArray converted from the
        /// chosen style and does not assign LineStyle.
        /// </summary>
        public override LineStyle SelectedLineStyle
        {
            get => _lineData.LineStyle;
            set
            {
                _lineData.StrokeDashArray = LineStyleDashArrays.ConvertLineStyleToDashArrays(value);
                NotifyPropertyChanged(nameof(SelectedLineStyle));
            }
        }

        public override Color FillColor
        {
            get => _lineData.FillColor;
            set
            {
                _lineData.FillColor = value;
                NotifyPropertyChanged(nameof(FillColor));
            }
        }

        public override Color LineColor
        {
            get => _lineData.StrokeColor;
            set
            {
                _lineData.StrokeColor = value;
                NotifyPropertyChanged(nameof(LineColor));
            }
        }

        /// <summary>
        /// The reference is stored as given and is dereferenced on the first property access.
        /// </summary>
        public Y0LineEditorViewModel(IXyySciLineData2D lineData)
        {
            _lineData = lineData;
        }
    }
}
