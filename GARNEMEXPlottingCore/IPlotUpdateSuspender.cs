using System;

namespace GARNEMEX.Plotting.Core
{
    /// <summary>
    /// Handed out by <see cref="AbstractPlot{C}.SuspendUpdates"/>; disposing it resumes the plot's updates.
    /// </summary>
    public interface IPlotUpdateSuspender : IDisposable
    {
    }
}
