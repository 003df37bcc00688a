/*
 * Menu entry that serializes the context's chart lines to XML and places that text on the
 * clipboard.
 */
using System;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.Core.DataModel;
using System.Windows;
using GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default
{
    internal class CopyXmlAction : MenuItemPlotAction
    {
        public CopyXmlAction(IPlotContext context) : base(context)
        {
        }

        public override string Name => "Copy XML";

        public override string Tooltip => "Copies the XML from the Line Data within the entire or the chart provided.";

        public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context) 
        {
            // Serialization sits outside the try, so any exception it throws propagates out of the
            // click handler.
            string dataXml = LineDataSerializer<LineData>.Serialize(context.ChartLines);

            try
            {
                // Clipboard access can throw. Such failures are written to standard error instead
                // of escaping the handler.
                Clipboard.SetDataObject(dataXml);
            }
            catch (Exception exception)
            {
                Console.Error.WriteLine(@"Unable to copy clipboard data.");
                Console.Error.WriteLine(exception.Message);
                Console.Error.WriteLine(exception.StackTrace);

            }
        }
    }
}
