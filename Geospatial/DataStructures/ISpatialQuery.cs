/*
 * Defines a generic query for the elements near a point or within an extent.
 */
using System.Collections.Generic;
using Geospatial.Vectors;
using Utility;

namespace Geospatial.DataStructures
{
    public interface ISpatialQuery<T>
    {
        /// <summary>
        /// isApproximate is set by the implementer to say whether the returned list is approximate.
        /// </summary>
        List<T> GetElements(Point pt, double distance, out bool isApproximate);
        List<T> GetElements(Extent extent, out bool isApproximate);
    }
}
