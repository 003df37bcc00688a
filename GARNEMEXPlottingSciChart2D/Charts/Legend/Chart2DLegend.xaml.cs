using GARNEMEX.Plotting.Core.ViewModel;
using System.Windows;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Legend;

/// <summary>
/// Interaction logic for Chart2DLegend.xaml
/// </summary>
public partial class Chart2DLegend : UserControl
{
    /// <summary>
    /// The view model for a chart
    /// </summary>
    public ChartViewModel? ViewModel => DataContext as ChartViewModel;

    /// <summary>
    /// Classic constructor for a user control
    /// </summary>
    public Chart2DLegend()
    {
        InitializeComponent();
    }

    /// <summary>
    /// The list allows extended selection, but this keeps only the last newly added item selected.
    /// </summary>
    private void LegendList_OnSelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (e.AddedItems != null && e.AddedItems.Count > 0)
        {
            var selected = e.AddedItems[e.AddedItems.Count - 1];
            // Every other legend entry is deselected.
            foreach (var item in ViewModel.LegendViewModel)
            {
                if (selected != item)
                {
                    LegendList.SelectedItems.Remove(item);
                }
            }
        }
    }
}
