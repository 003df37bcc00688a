using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels
{
    /// <summary>
    /// One row of the series table of the lines and symbols editor: the series it stands for.
    /// </summary>
    internal class LineDataTableRowViewModel : BaseViewModel
    {
        public LineDataTableRowViewModel(LineDataViewModel lineData)
        {
            LineData = lineData;
        }

        public LineDataViewModel LineData { get; }
    }
}
