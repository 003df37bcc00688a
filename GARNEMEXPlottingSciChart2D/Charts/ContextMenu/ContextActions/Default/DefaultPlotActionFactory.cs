/*
 * Builds the standard list of context-menu actions for a plot, in display order, shaped by the
 * context's menu options and the Experimental setting. All the named actions are constructed on
 * each call, even those left out of the list. Separators divide the zoom, pan/select and remaining
 * sections.
 */
using System.Collections.Generic;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.SciChart2D.Properties;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default
{
    public class DefaultPlotActionFactory : IPlotActionFactory
    {
        public IEnumerable<IPlotAction> GetActions(IPlotContext context)
        {
            bool innerComponentsEnabled = Settings.Default.Experimental;

            List<IPlotAction> list = new List<IPlotAction>();

            // Passed to the pan, selection and rectangle-zoom actions.
            ContextMenuGroup panSelectGroup = new ContextMenuGroup();

            PanAction panAction = new PanAction(context, panSelectGroup);
            SelectionToolAction selectAction = new SelectionToolAction(context, panSelectGroup);

            ZoomExtents zoomExtents = new ZoomExtents(context);
            RectangleZoomAction zoomAction = new RectangleZoomAction(context, panSelectGroup);
            ZoomPreviousAction zoomPrevAction = new ZoomPreviousAction(context);
            ZoomOutAction zoomOutAction = new ZoomOutAction(context);
            ShowTableAction showTableAction = new ShowTableAction(context);
            BobberAction bobberAction = new BobberAction(context);

            ZoomMenu zoomMenu = new ZoomMenu{Context = context};

            LinesAndSymbolsEditorAction linesAndSymbolsEditorAction = new LinesAndSymbolsEditorAction(context);
            GridOptionsAction gridOptionsAction = new GridOptionsAction(context);
            OpenOptionsAction openOptionsAction = new OpenOptionsAction(context);

     
            if (context.ContextMenuOptions.ShowZoomActions)
            {
                // With the Experimental setting on, a single ZoomMenu stands in for the four
                // separate zoom items. Rectangle zoom is then still built and given the group, but
                // it is not listed.
                if (innerComponentsEnabled)
                {
                    list.Add(zoomMenu);
                }
                else
                {
                    list.Add(zoomAction);
                    list.Add(zoomPrevAction);
                    list.Add(zoomOutAction);
                    list.Add(zoomExtents);
                }

                list.Add(new SeparatorLineAction());
            }

            if (context.ContextMenuOptions.ShowPanSelectActions)
            {
                list.Add(panAction);
                list.Add(selectAction);
                list.Add(new SeparatorLineAction());
            }

            if (context.ContextMenuOptions.ShowBobberAction)
            {
                list.Add(bobberAction);
            }

            //Enable these actions any time the base context menu is visible
            list.Add(showTableAction);
            list.Add(new SeparatorLineAction());
            list.Add(linesAndSymbolsEditorAction);
            list.Add(new SeparatorLineAction());
            list.Add(gridOptionsAction);
            list.Add(openOptionsAction);

            // The registry still filters these through each action's IsValidForContext, so a
            // listed action may not appear in the menu.
            return list;
        }

        public bool IsValidForContext(IPlotContext context)
        {
            return context.ContextMenuOptions.ContextMenuEnabled;
        }
    }
}
