/*
 * Read-only vector collections add extent, list and spatial-version contracts plus a shared
 * ReaderWriterLock.
 */
using System.Threading;
using Utility.Memory;

namespace Geospatial.Vectors;

public interface IReadOnlyVectorCollection<out V> : IExtent,IReadOnlyList<V>,ISpatialVersion
{    
    ReaderWriterLock Lock { get; }
}
public interface ISpatiallyIndexedPointCollection
{
    Geospatial.DataStructures.SpatialIndex<int> PointSpatialIndex { get;  }
}
