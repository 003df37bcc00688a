/*
 * Supplies charts through a caller-given function that is invoked anew on every read of
 * SortedChartList, so no list is cached.
 */
namespace GARNEMEX.Plotting.SciChart2D.Charts;

using System;
using System.Collections.Generic;
using GARNEMEX.Plotting.Core.Charts;

public class Chart2DProvider : IChartProvider<Chart2D>
{
    private readonly Func<IEnumerable<Chart2D>> _func;
    public IEnumerable<Chart2D> SortedChartList => _func.Invoke();

    public Chart2DProvider(Func<IEnumerable<Chart2D>> sortedChartFunc)
    {
        _func = sortedChartFunc;
    }
}
