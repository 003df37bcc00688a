using GARNEMEX.Plotting.Core.DataModel;
using System.Windows.Media;

namespace GARNEMEX.Plotting.SciChart2D.DataModel
{
	/// <summary>
	/// A SciLineData with two Y arrays, one with its own stroke, dash array and fill
	/// </summary>
	public interface IXyySciLineData2D : ILineData2D
	{
        /// <summary>
        /// Stroke settings for the Y1 series, separate from the main series.
        /// </summary>
        Color StrokeColorY1 { get; set; }
        double[] StrokeDashArrayY1 { get; set; }
        /// <summary>
        /// Null means the Y1 series has no fill color.
        /// </summary>
        Color? FillColorY1 { get; set; }

        /// <summary>
        /// Read-only, unlike the stroke properties, so callers cannot set it through this
        /// interface.
        /// </summary>
        LineStyle LineStyleY1 { get; }
        LineStyle LineStyle { get; }
    }
}
