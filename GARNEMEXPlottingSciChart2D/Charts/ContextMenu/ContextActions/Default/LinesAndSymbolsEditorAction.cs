/*
 * Menu entry that opens a new lines-and-symbols editor window loaded with the context's chart
 * lines. The entry is invalid when any line is heat-map data, and the same check runs again when
 * the menu opens, greying the item out.
 */
using System.Windows;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default
{
    internal class LinesAndSymbolsEditorAction : MenuItemPlotAction
    {
        public LinesAndSymbolsEditorAction(IPlotContext context) : base(context)
        {
        }

        public override string Name => "Lines and Symbols ...";
        
        public override string Tooltip => "Displays the Lines and Symbols Editor for all of the charts.";

        public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
        {
            LinesAndSymbolsEditorWindow linesAndSymbolsEditorWindow = new LinesAndSymbolsEditorWindow();
            linesAndSymbolsEditorWindow.SetData(context.ChartLines);
            linesAndSymbolsEditorWindow.Show();
        }

        public override void ContextMenuIsOpening(IPlotContext context)
        {
            base.ContextMenuIsOpening(context);
            // The registry already drops this action if it is invalid when the menu is built. This
            // check covers lines that change between building and opening the menu.
            if (!IsValidForContext(context))
            {
                ControlObj.IsEnabled = false;
            }
        }

        public override bool IsValidForContext(IPlotContext context)
        {
            bool interiorEditorCheck = true;
            // The loop stops at the first heat-map line. With no lines at all the check passes,
            // and only the menu-enabled rule applies.
            foreach (LineData line in context.ChartLines)
            {
                if (line is IHeatMapData) 
                {
                    interiorEditorCheck = false;
                    break;
                }
            }
            return base.IsValidForContext(context) && interiorEditorCheck;
        }
    }
}
