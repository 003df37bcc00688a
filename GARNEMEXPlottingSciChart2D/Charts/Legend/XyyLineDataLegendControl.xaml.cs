/*
 * Code-behind for a legend user control that only loads its XAML layout, with no logic.
 */
using System.Windows;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Legend;

/// <summary>
/// Interaction logic for XyyLineDataLegendControl.xaml
/// </summary>
public partial class XyyLineDataLegendControl : UserControl
{
    public XyyLineDataLegendControl()
    {
        InitializeComponent();
    }
}
