using System;
using Geospatial.Vectors;
using Utility.Progress;

namespace Geospatial
{
    /// <summary>
    /// Interface for objects that support "spatial queries"...tell me where you are and I'll tell you about myself
    /// </summary>
    public interface IBlame
    {
        /// <summary>
        /// Implementations report what they know about the given point through the reporter.
        /// </summary>
        void Blame(Point pt, ProgressReporter reporter);
    }

    /// <summary>
    /// Interface for dynamic spatiotemporal data sets that have discrete timesteps.  Can be used when the times need to be known ahead of time 
    /// (for example, to sample a velocity field to a user-specified set of timesteps)
    /// </summary>
    public interface IDiscreteTimesteps
    {
        /// <summary>
        /// The times are known before any sampling, so callers can pick sample times from this
        /// list.
        /// </summary>
        System.Collections.Generic.IReadOnlyList<DateTime> Times { get; }
    }
}
