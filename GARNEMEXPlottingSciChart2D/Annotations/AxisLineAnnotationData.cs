/*
 * Defines a straight-line annotation that runs along one axis, with an optional text label and
 * stroke styling. BuildAnnotation picks the SciChart view model from Axis: a horizontal line for
 * Axis.Y and a vertical line for Axis.X. UpdateSpecificAnnotationData copies the label, stroke,
 * dash pattern and thickness onto that view model, after the base class has applied the shared
 * coordinates. Each setter raises a property-change notification. The obsolete typed accessors
 * read and write the untyped X1/X2/Y1/Y2 coordinates held by the base class.
 */
using System;
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using System.Windows.Media;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Visuals.Annotations;
using System.Windows.Media.Effects;

namespace GARNEMEX.Plotting.SciChart2D.Annotations;

public class AxisLineAnnotationData<X, Y> : SciAnnotationData
    where X : IComparable
    where Y : IComparable
{
    private Color? _stroke;
    private Axis _axis;
    private string _text;
    private double[] _strokeDashArray;

    public Axis Axis
    {
        get => _axis;
        set
        {
            _axis = value;
            NotifyPropertyChanged(nameof(Axis));
        }
    }

    public string Text
    {
        get => _text;
        set
        {
            _text = value;
            NotifyPropertyChanged(nameof(Text));
        }
    }

    [Obsolete("Use X1")]
    public X XStart
    {
        // Casts the base coordinate back to X, so the get fails if X1 was set to a value of
        // another type.
        get => (X)X1;
        set => X1 = value;
    }

    [Obsolete("Use X2")]
    public X XEnd
    {
        get => (X)X2;
        set => X2 = value;
    }

    [Obsolete("Use Y1")]
    public Y YStart
    {
        get => (Y)Y1;
        set => Y1 = value;
    }

    [Obsolete("Use Y2")]
    public Y YEnd
    {
        get => (Y)Y2;
        set => Y2 = value;
    }

    public Color? Stroke
    {
        get => _stroke;
        set
        {
            _stroke = value;
            NotifyPropertyChanged(nameof(Stroke));
        }
    }

    public double[] StrokeDashArray
    {
        get => _strokeDashArray;
        set
        {
            _strokeDashArray = value;
            NotifyPropertyChanged(nameof(StrokeDashArray));
        }
    }

    /// <summary>
    /// Has no backing field: the style is derived from StrokeDashArray each time, and setting it
    /// replaces the dash array.
    /// </summary>
    public LineStyle StrokeLineStyle
    {
        get => LineStyleDashArrays.ConvertDashArraysToLineStyle(StrokeDashArray);
        set
        {
            StrokeDashArray = LineStyleDashArrays.ConvertLineStyleToDashArrays(value);
            NotifyPropertyChanged(nameof(StrokeDashArray));
        }
    }

    /// <summary>
    /// Starts at a thickness of 1 so a new line is visible before any style is set.
    /// </summary>
    private int _strokeThickness = 1;

    public int StrokeThickness
    {
        get => _strokeThickness;
        set
        {
            _strokeThickness = value;
            NotifyPropertyChanged(nameof(StrokeThickness));
        }
    }

    #region Base Functions

    public AxisLineAnnotationData(Axis axis, string chartName, string xAxisId, string yAxisId) : base(chartName, xAxisId, yAxisId)
    {
        Axis = axis;
    }

    /// <summary>
    /// Assumes the view model was made by BuildAnnotation. The label is shown only when Text is
    /// non-null. The dash array goes into a new DoubleCollection, and a null array stays null,
    /// meaning a solid line.
    /// </summary>
    protected override void UpdateSpecificAnnotationData(IAnnotationViewModel viewModel)
    {
        (viewModel as LineAnnotationWithLabelsBaseViewModel).ShowLabel = Text != null;
        (viewModel as LineAnnotationWithLabelsBaseViewModel).LabelPlacement = GetConvertedLabelPlacement();
        (viewModel as LineAnnotationWithLabelsBaseViewModel).LabelValue = Text;
        (viewModel as LineAnnotationWithLabelsBaseViewModel).Stroke = Stroke;
        (viewModel as LineAnnotationWithLabelsBaseViewModel).StrokeDashArray = StrokeDashArray == null ? null : new DoubleCollection(StrokeDashArray);
        (viewModel as LineAnnotationWithLabelsBaseViewModel).StrokeThickness = StrokeThickness;
    }

    /// <summary>
    /// Axis.Y gives a horizontal line at a Y value and Axis.X a vertical line at an X value; any
    /// other Axis value throws.
    /// </summary>
    protected override IAnnotationViewModel BuildAnnotation()
    {
        return Axis switch
        {
            Axis.Y => new HorizontalLineAnnotationViewModel(),
            Axis.X => new VerticalLineAnnotationViewModel(),
            _ => throw new NotImplementedException("Unsupported axis: " + Axis + "\r\nPlease implement this or try another axis."),
        };
    }

    #endregion

    #region Private

    /// <summary>
    /// Returns TopRight whatever the axis or text.
    /// </summary>
    private LabelPlacement GetConvertedLabelPlacement()
    {
        return LabelPlacement.TopRight;
    }

    #endregion
}
