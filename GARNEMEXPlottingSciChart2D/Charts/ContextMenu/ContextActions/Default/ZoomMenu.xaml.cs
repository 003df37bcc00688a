using System.Windows;
using System.Windows.Controls;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default;

/// <summary>
/// Interaction logic for ZoomMenu.xaml
/// </summary>
public partial class ZoomMenu : CustomUIMenuItemPlotAction
{
    public ZoomMenu()
    {
        InitializeComponent();
    }
    /// <summary>
    /// Every button needs a 2D chart provider. With any other context the clicks do nothing.
    /// </summary>
    public override bool IsValidForContext(IPlotContext context)
    {
        return context is Chart2DContextProvider;
    }

    public override void ContextMenuIsOpening(IPlotContext context)
    {
        // Only zoom out and zoom previous depend on chart state. Zoom in and extents stay enabled.
        if (Context is Chart2DContextProvider provider)
        {
            BtnZoomOut.IsEnabled     = provider.Chart.IsZoomOutAvailable();
            BtnZoomPrevious.IsEnabled = provider.Chart.IsZoomPreviousAvailable();
        }
    }

    private void BtnExtents_Click(object sender, RoutedEventArgs e)
    {
        if (Context is Chart2DContextProvider provider)
        {
            provider.Chart.ForceContextMenuToClose();//must close the context menu prior to zooming or else zooming wont work
            provider.Chart.ZoomToExtents();
        }
    }

    /// <summary>
    /// This does not zoom directly. It switches the drag mode to rectangle zoom and turns off
    /// panning and selection, so only one drag tool is active.
    /// </summary>
    private void BtnZoomIn_Click(object sender, RoutedEventArgs e)
    {
        if (Context is Chart2DContextProvider provider)
        {
            provider.Chart.ForceContextMenuToClose();//must close the context menu prior to zooming or else zooming wont work
            provider.ContextMenuOptions.IsRectangleZoomEnabled = true;
            provider.ContextMenuOptions.IsPanningEnabled = false;
            provider.ContextMenuOptions.IsSelectionEnabled = false;
        }
    }

    private void BtnZoomOut_Click(object sender, RoutedEventArgs e)
    {
        if (Context is Chart2DContextProvider provider)
        {
            provider.Chart.ForceContextMenuToClose();//must close the context menu prior to zooming or else zooming wont work
            provider.Chart.ZoomOut();
        }
    }

    private void BtnZoomPrevious_Click(object sender, RoutedEventArgs e)
    {
        if (Context is Chart2DContextProvider provider)
        {
            provider.Chart.ForceContextMenuToClose();//must close the context menu prior to zooming or else zooming wont work
            provider.Chart.ZoomToPrevious();
        }
    }
}
