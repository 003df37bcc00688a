/*
 * Provides a context-menu item with three buttons that export a 2D chart: a save dialog, the
 * chart's own clipboard copy, and a bitmap copy that this class puts on the clipboard itself. Each
 * handler acts only when Context is a Chart2DContextProvider, which is also the only context
 * IsValidForContext accepts.
 */
using System.Windows;
using System.Windows.Controls;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default;

/// <summary>
/// Custom example of an action to be added to the chart
/// </summary>
public partial class CopyMenuAction : CustomUIMenuItemPlotAction
{
    #region Constructors

    public CopyMenuAction()
    {
        InitializeComponent();
    }

    #endregion //Constructors

    #region Plotting functions

    /// <summary>
    /// Is this action supported for the given context providr.
    /// </summary>
    /// <param name="context"></param>
    /// <returns></returns>
    public override bool IsValidForContext(IPlotContext context)
    {
        // Any other IPlotContext, or null, fails the pattern match and returns false.
        return context is Chart2DContextProvider;
    }

    private void BtnXps_Click(object sender, RoutedEventArgs e)
    {
        if (Context is Chart2DContextProvider contextProvider)
        {
            // The menu is closed before the dialog opens.
            contextProvider.Chart.ForceContextMenuToClose();
            contextProvider.Chart.ShowSaveChartDialog();
        }
    }

    private void BtnClipboard_Click(object sender, RoutedEventArgs e)
    {
        if (Context is Chart2DContextProvider contextProvider)
        {
            contextProvider.Chart.ForceContextMenuToClose();
            contextProvider.Chart.SaveChartToClipboard();
        }
    }

    private void BtnCustomCopyToClipboard_Click(object sender, RoutedEventArgs e)
    {
        if (Context is Chart2DContextProvider contextProvider)
        {
            // Here the bitmap is rendered before the menu is closed, which is the reverse of the
            // order in the other two handlers.
            var bitmap = contextProvider.SaveToBitmapSource();
            Clipboard.SetImage(bitmap);
            contextProvider.Chart.ForceContextMenuToClose();
        }
    }

    #endregion //Plotting functions
}
