using Geospatial.Vectors;
using System.Collections.Generic;
using Utility.Arithmetic;

namespace Geospatial.Rasters;

/// <summary>
/// Collection of surfaces that can be sampled in aggregate from the same location. 
/// Surfaces use a filling strate where once a value is determined it is not over-written.
/// This is usually in contract to the order in which surfaces were added to the collection.
/// 
/// A hybrid surface is used to fill in gaps between low-resolution and high-resolution surfaces
/// for example levees and LiDAR.
/// </summary>
public class HybridSurface<T> : IResample<T> where T : unmanaged, IEquatable<T>
{
    private readonly List<IResample<T>> _surfaces;
    public List<IResample<T>> Surfaces => _surfaces;

    /// <summary>
    /// Computed from every surface on each access.
    /// </summary>
    public Extent ValidExtent => Extent.Union(Surfaces.Select(s => s.ValidExtent));
    public T? NoDataValue { get; }

    public HybridSurface(T? noDataValue)
    {
        NoDataValue = noDataValue;
        _surfaces = [];
    }

    public HybridSurface(IList<IResample<T>> surfaces)
    {
        // Takes its no-data value from the first surface. First() throws on an empty list.
        NoDataValue = surfaces.First().NoDataValue;
        _surfaces = surfaces.ToList();
    }

    /// <summary>
    /// Add a surface that will be stored in decending priority.  Once a value is determined at a location it will not be written to.
    /// Thus, it is better to add high resolution surfaces first.
    /// </summary>
    /// <param name="surface"></param>
    public void Add(IResample<T> surface)
    {
        _surfaces.Add(surface);
    }

    public void Resample(ResampleArgs args, Memory<T> outData)
    {
        // Fills the output with no-data once, before any surface writes.
        args.EnsureBuffer(outData, NoDataValue);
        // After the first fill, we don't want to clear again.
        args = args.CloneWithoutBufferClear();

        // Resample all surfaces
        var surfaceCount = _surfaces.Count;
        // All surfaces write into the same buffer in list order, so the first surface added is
        // sampled first.
        for (var i = 0; i < surfaceCount; i++)
        {
            var surface = _surfaces[i];
            surface.Resample(args, outData);
        }
    }
}
