/*
 * Represents one classified polygon: a geometry and a classification string, stored as a feature
 * row, with both contributing to its data hash. Its version adds the polygon's tracked version to
 * a local counter that each classification assignment increments, so replacing either part changes
 * VersionXY unless it is frozen.
 */
using Geospatial.Vectors;
using System.Collections.Concurrent;
using Utility.Hashing;
using Utility.ORM;

namespace Geospatial.Rasters;

public class PolygonClassifierMod : IFeatureRow, IExtent, ISpatialVersion, IDataHash
{
    private Polygon _polygon = null!;
    /// <summary>
    /// Starts at 1 and is only increased, through Interlocked, so concurrent setters don't lose
    /// increments.
    /// </summary>
    private long _versionXy = 1;
    private VersionTracker _tracker;
    private Freezer _freezer;


    public long VersionXY
    {
        get
        {
            if (_freezer.IsFrozen)
            {
                return _freezer.FrozenVersionXY;
            }
            return _tracker.GetVersion(_polygon) + _versionXy;
        }
    }

    public void FreezeOne() => _freezer.FreezeOne(this);
    public void ThawOne() => _freezer.ThawOne();

    [DatasetName("Polygon")]
    [HashContributor]
    public Polygon Polygon
    {
        get => _polygon;
        set
        {
            _tracker.Assign(ref _polygon, value);
        }
    }

    [ColumnName("Classification")]
    [HashContributor]
    public string? Classification
    {
        get => _classification;
        set {
                _classification = value;
                Interlocked.Increment(ref _versionXy);
            }
    }

    /// <summary>
    /// Returns NullExtent when no polygon has been set.
    /// </summary>
    public Extent Extent => Polygon?.Extent ?? Extent.NullExtent;
    private string? _classification;

    public PolygonClassifierMod()
    {

    }
    public PolygonClassifierMod(Polygon pg, string? cls)
    {
        Polygon = pg;
        Classification = cls;

    }

    public int GetDataHash()
    {
        return Hash.GetDefaultDataHash(this);
    }


}
