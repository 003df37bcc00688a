using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using System.ComponentModel;
using System.Windows.Media;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;

/// <summary>
/// A view model for scatter lines. 
/// </summary>
public class XyLineDataViewModel : LineDataViewModel
{
    /// <summary>
    /// Gets the <see cref="SciLineData"/> .
    /// </summary>
    /// <value>The underlying <see cref="SciLineData"/> .</value>
    public new SciLineData LineData { get; }

    /// <summary>
    /// Gets or sets the type of the symbol.
    /// </summary>
    public SymbolType SymbolType
    {
        // Each setter writes straight to the line data and then notifies. This view model keeps no
        // copy of any style value.
        get => LineData.SymbolType;
        set
        {
            LineData.SymbolType = value;
            NotifyPropertyChanged(nameof(SymbolType));
        }
    }

    /// <summary>
    /// Gets or sets the width of the symbol stroke.
    /// </summary>
    /// <value>The width of the symbol stroke.</value>
    public double SymbolStrokeThickness
    {
        get => LineData.SymbolStrokeThickness;
        set
        {
            LineData.SymbolStrokeThickness = value;
            NotifyPropertyChanged(nameof(SymbolStrokeThickness));
        }
    }

    /// <summary>
    /// Gets or sets the size of the symbol.
    /// </summary>
    public double SymbolSize
    {
        get => LineData.SymbolSize;
        set
        {
            LineData.SymbolSize = value;
            NotifyPropertyChanged(nameof(SymbolSize));
        }
    }

    /// <summary>
    /// Gets or sets the color of the symbol fill.
    /// </summary>
    /// <value>The color of the symbol fill.</value>
    public Color SymbolFillColor
    {
        get => LineData.SymbolFillColor;
        set
        {
            LineData.SymbolFillColor = value;
            NotifyPropertyChanged(nameof(SymbolFillColor));
        }
    }

    /// <summary>
    /// Gets or sets the color of the symbol stroke.
    /// </summary>
    public Color SymbolStrokeColor
    {
        get => LineData.SymbolStrokeColor;
        set
        {
            LineData.SymbolStrokeColor = value;
            NotifyPropertyChanged(nameof(SymbolStrokeColor));
        }
    }

    /// <summary>
    /// Gets or sets the <see cref="PlotType"/> for the line.
    /// </summary>
    public PlotType PlotType
    {
        get => LineData.PlotType;
        set
        {
            LineData.PlotType = value;
            NotifyPropertyChanged(nameof(PlotType));
        }
    }

    /// <summary>
    /// Gets or sets the width of the stroke.
    /// </summary>
    public double StrokeThickness
    {
        get => LineData.StrokeThickness;
        set
        {
            LineData.StrokeThickness = value;
            NotifyPropertyChanged(nameof(StrokeThickness));
        }
    }

    /// <summary>
    /// Gets or sets the <see cref="LineStyleDashArrays"/> for the line.
    /// </summary>
    public LineStyle LineStyle
    {
        get => LineData.LineStyle;
        set
        {
            // The style is written only as a dash array converted from the chosen value. The
            // getter reads LineData.LineStyle back, so the two are linked only through the line
            // data.
            LineData.StrokeDashArray = LineStyleDashArrays.ConvertLineStyleToDashArrays(value);
            NotifyPropertyChanged(nameof(LineStyle));
        }
    }

    /// <summary>
    /// Gets or sets the color for the fill.
    /// </summary>
    public Color FillColor
    {
        get => LineData.FillColor;
        set
        {
            LineData.FillColor = value;
            NotifyPropertyChanged(nameof(FillColor));
        }
    }

    /// <summary>
    /// Gets or sets the stroke color.
    /// </summary>
    public Color StrokeColor
    {
        get => LineData.StrokeColor;
        set
        {
            LineData.StrokeColor = value;
            NotifyPropertyChanged(nameof(StrokeColor));
        }
    }

    /// <summary>
    /// Gets or sets the Fill Pattern for the rectangle fill.
    /// </summary>
    public FillPattern FillPattern
    {
        get => LineData.FillPattern;
        set
        {
            LineData.FillPattern = value;
            NotifyPropertyChanged(nameof(FillPattern));
        }
    }

    /// <summary>
    /// Gets or sets a value indicating whether to use a digital line.
    /// </summary>
    public bool UseDigitalLine
    {
        get => LineData.UseDigitalLine;
        set
        {
            // The editor's IsStepped property reads and writes this value.
            LineData.UseDigitalLine = value;
            NotifyPropertyChanged(nameof(UseDigitalLine));
        }
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="XyLineDataViewModel" /> class.
    /// </summary>
    /// <param name="lineData">The line data.</param>
    public XyLineDataViewModel(SciLineData lineData) : base(lineData)
    {
        // This typed field gives the members above direct access to SciLineData without casts. The
        // base LineData property refers to the same object.
        LineData = lineData;
        // The weak event manager lets the line data not keep this view model alive. Only changes
        // to IsLineSelected reach the handler.
        PropertyChangedEventManager.AddHandler(lineData, LinePropertyChanged, nameof(SciLineData.IsLineSelected));
    }

    private void LinePropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        // The change is raised again under the name IsLineSelected. The handler is registered for
        // that property alone, so sender and args need no checking.
        NotifyPropertyChanged("IsLineSelected");
    }
}
