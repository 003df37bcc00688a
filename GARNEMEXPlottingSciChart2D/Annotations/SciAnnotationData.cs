/*
 * Base class for chart annotation data. It holds the fields every annotation shares: the two
 * corner coordinates as untyped IComparable values, the X and Y axis ids, the coordinate mode and
 * a foreground brush. The sealed UpdateAnnotationData always writes these shared fields onto the
 * view model first and then calls the subclass hook. Subclasses therefore supply only
 * BuildAnnotation and their own styling, and they can override a shared value if needed.
 */
using System;
using GARNEMEX.Plotting.Core.DataModel;
using SciChart.Charting.Model.ChartSeries;
using System.Windows.Media;

namespace GARNEMEX.Plotting.SciChart2D.Annotations;

/// <summary>
/// Data required for building a SciChart annotation.
/// </summary>
public abstract class SciAnnotationData : AbstractAnnotationData<IAnnotationViewModel>
{
    private PositionType _positionType;
    private string _yAxisId;
    private string _xAxisId;
    private IComparable _y1;
    private IComparable _y2;
    private IComparable _x1;
    private IComparable _x2;
    private Brush _foregroundBrush;

    public Brush ForegroundBrush
    {
        get => _foregroundBrush;
        set
        {
            _foregroundBrush = value;
            NotifyPropertyChanged(nameof(ForegroundBrush));
        }
    }

    /// <summary>
    /// Stored untyped so one base class can serve annotations of any X or Y value type; typed
    /// subclasses cast on read.
    /// </summary>
    public IComparable X1
    {
        get => _x1;
        set
        {
            _x1 = value;
            NotifyPropertyChanged(nameof(X1));
        }
    }

    public IComparable X2
    {
        get => _x2;
        set
        {
            _x2 = value;
            NotifyPropertyChanged(nameof(X2));
        }
    }

    public IComparable Y1
    {
        get => _y1;
        set
        {
            _y1 = value;
            NotifyPropertyChanged(nameof(Y1));
        }
    }

    public IComparable Y2
    {
        get => _y2;
        set
        {
            _y2 = value;
            NotifyPropertyChanged(nameof(Y2));
        }
    }

    public string XAxisId
    {
        get => _xAxisId;
        set
        {
            _xAxisId = value;
            NotifyPropertyChanged(nameof(XAxisId));
        }
    }

    public string YAxisId
    {
        get => _yAxisId;
        set
        {
            _yAxisId = value;
            NotifyPropertyChanged(nameof(YAxisId));
        }
    }

    /// <summary>
    /// For annotations that don't specify an axis and include an x and y coordinates.
    /// </summary>
    public PositionType PositionType
    {
        get => _positionType;
        set
        {
            _positionType = value;
            NotifyPropertyChanged(nameof(PositionType));
        }
    }

    #region Base functions

    /// <summary>
    /// Assigns the axis ids through their properties, so change notifications are raised during
    /// construction as well.
    /// </summary>
    protected SciAnnotationData(string chartName, string xAxisId, string yAxisId) : base(chartName)
    {
        XAxisId = xAxisId;
        YAxisId = yAxisId;
    }

    /// <summary>
    /// Sealed so that the order is fixed: shared fields first, then subclass-specific ones.
    /// </summary>
    protected override sealed void UpdateAnnotationData(IAnnotationViewModel viewModel)
    {
        UpdateBaseAnnotationData(viewModel);

        UpdateSpecificAnnotationData(viewModel);
    }

    #endregion

    #region Private

    private void UpdateBaseAnnotationData(IAnnotationViewModel vm)
    {
        vm.X1 = X1;
        vm.X2 = X2;
        vm.Y1 = Y1;
        vm.Y2 = Y2;
        vm.XAxisId = XAxisId;
        vm.YAxisId = YAxisId;
        // Converts the plotting layer's enum to the SciChart coordinate mode each time the view
        // model is updated.
        vm.CoordinateMode = PositionTypeConverter.Convert(this.PositionType);
    }

    /// <summary>
    /// Called after the shared fields are set. Implementations receive the same view model and cast
    /// it to their own type.
    /// </summary>
    protected abstract void UpdateSpecificAnnotationData(IAnnotationViewModel viewModel);

    #endregion
}
