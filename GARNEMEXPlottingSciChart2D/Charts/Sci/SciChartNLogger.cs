/*
 * Adapts SciChart's debug logging facade to NLog, forwarding each message and its format arguments
 * at Debug level.
 */
using NLog;
using SciChart.Core.Utility;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci;

public class SciChartNLogger : ISciChartLoggerFacade
{
    private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
    public void Log(string formatString, params object[] args)
    {
        Logger.Debug(formatString, args);
    }
}
