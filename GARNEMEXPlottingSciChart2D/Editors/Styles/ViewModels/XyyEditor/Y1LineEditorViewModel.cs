/*
 * Maps the inherited single-line editor properties onto the Y1 fields of one IXyySciLineData2D:
 * each setter writes the Y1 value and then raises a change notification for the editor property.
 */
#region

using System.Windows;
using System.Windows.Media;
using GARNEMEX.Plotting.SciChart2D.DataModel;

#endregion

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.XyyEditor;

public class Y1LineEditorViewModel : SingleLineEditorViewModel
{
    /// <inheritdoc />
    public override LineStyle SelectedLineStyle
    {
        get { return _lineData.LineStyleY1;}
        // The style is stored as the dash array that LineStyleDashArrays builds, not as a
        // LineStyle value; the getter reads LineStyleY1.
        set { _lineData.StrokeDashArrayY1 = LineStyleDashArrays.ConvertLineStyleToDashArrays(value);
            NotifyPropertyChanged(nameof(SelectedLineStyle)); }
    }

    /// <inheritdoc />
    public override Color FillColor
    {
        // An unset Y1 fill (null) is shown to the editor as Transparent.
        get { return _lineData.FillColorY1 ?? Colors.Transparent; }
        set { _lineData.FillColorY1 = value;
            NotifyPropertyChanged(nameof(FillColor)); }
    }

    /// <inheritdoc />
    public override Color LineColor
    {
        get { return _lineData.StrokeColorY1; }
        set { _lineData.StrokeColorY1 = value;
            NotifyPropertyChanged(nameof(LineColor)); }
    }

    private readonly IXyySciLineData2D _lineData;

    public Y1LineEditorViewModel(IXyySciLineData2D lineData)
    {
        _lineData = lineData;
    }
}
