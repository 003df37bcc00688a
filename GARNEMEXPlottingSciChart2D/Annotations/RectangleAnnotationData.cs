/*
 * Describes a filled box annotation. It holds the brushes, border thickness, corner radius and
 * margin, and each setter raises a change notification. BuildAnnotation creates a SciChart
 * BoxAnnotationViewModel and applies these style values at once. UpdateSpecificAnnotationData
 * reapplies them to an existing box through the same private UpdateAnnotation method, so creation
 * and updates cannot set different style fields. The single-parameter subclass is a shorthand for
 * charts whose two axes use the same value type.
 */
using SciChart.Charting.Model.ChartSeries;
using System;
using System.Windows;
using System.Windows.Media;

namespace GARNEMEX.Plotting.SciChart2D.Annotations;

public class RectangleAnnotationData<X, Y> : SciAnnotationData
    where X : IComparable
    where Y : IComparable
{
    #region properties

    private Thickness _borderThickness;
    private CornerRadius _cornerRadius;
    private Brush _borderBrush;
    private Brush _backgroundBrush;
    private Thickness _margin;

    /// <summary>
    /// <see cref="SciChart.Charting.Model.ChartSeries.BoxAnnotationViewModel.CornerRadius"/>
    /// </summary>
    public CornerRadius CornerRadius
    {
        get => _cornerRadius;
        set
        {
            _cornerRadius = value;
            NotifyPropertyChanged(nameof(CornerRadius));
        }
    }

    /// <summary>
    /// <see cref="SciChart.Charting.Model.ChartSeries.BoxAnnotationViewModel.BorderBrush"/>
    /// </summary>
    public Brush BorderBrush
    {
        get => _borderBrush;
        set
        {
            _borderBrush = value;
            NotifyPropertyChanged(nameof(BorderBrush));
        }
    }

    /// <summary>
    /// <see cref="SciChart.Charting.Model.ChartSeries.BoxAnnotationViewModel.Background"/>
    /// </summary>
    public Brush BackgroundBrush
    {
        get => _backgroundBrush;
        set
        {
            _backgroundBrush = value;
            NotifyPropertyChanged(nameof(BackgroundBrush));
        }
    }

    /// <summary>
    /// <see cref="SciChart.Charting.Model.ChartSeries.BoxAnnotationViewModel.BorderThickness"/>
    /// </summary>
    public Thickness BorderThickness
    {
        get => _borderThickness;
        set
        {
            _borderThickness = value;
            NotifyPropertyChanged(nameof(BorderThickness));
        }
    }

    /// <summary>
    /// <see cref="SciChart.Charting.Model.ChartSeries.BoxAnnotationViewModel.Margin"/>
    /// </summary>
    public Thickness Margin
    {
        get => _margin;
        set
        {
            _margin = value;
            NotifyPropertyChanged(nameof(Margin));
        }
    }

    #endregion

    #region constructors

    public RectangleAnnotationData(string chartName, string xAxisId, string yAxisId) : base(chartName, xAxisId, yAxisId)
    {
    }

    #endregion

    #region Base functions

    /// <summary>
    /// Styles the new view model before returning it. The coordinates and axis ids are set only by
    /// the base class's UpdateAnnotationData.
    /// </summary>
    protected override IAnnotationViewModel BuildAnnotation()
    {
        var vm = new BoxAnnotationViewModel();
        UpdateAnnotation(vm);
        return vm;
    }

    protected override void UpdateSpecificAnnotationData(IAnnotationViewModel viewModel)
    {
        // Assumes the view model is the BoxAnnotationViewModel made by BuildAnnotation.
        UpdateAnnotation(viewModel as BoxAnnotationViewModel);
    }

    #endregion

    #region Private

    /// <summary>
    /// ForegroundBrush comes from SciAnnotationData. The other five values are this class's own.
    /// </summary>
    private void UpdateAnnotation(BoxAnnotationViewModel vm)
    {
        vm.Background = BackgroundBrush;
        vm.Foreground = ForegroundBrush;
        vm.BorderBrush = BorderBrush;
        vm.BorderThickness = BorderThickness;
        vm.CornerRadius = CornerRadius;
        vm.Margin = Margin;
    }

    #endregion
}

/// <summary>
/// Uses X for both the horizontal and vertical coordinate types.
/// </summary>
public class RectangleAnnotationData<X> : RectangleAnnotationData<X, X> where X : IComparable
{
    public RectangleAnnotationData(string chartName, string xAxisId, string yAxisId) : base(chartName, xAxisId, yAxisId)
    {
    }
}
