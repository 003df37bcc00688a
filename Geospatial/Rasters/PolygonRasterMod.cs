/*
 * Describes a raster modification shaped by a polygon, with a modification type and a float value.
 * Its VersionXY combines the polygon's tracked version with a local counter that rises whenever
 * the type or value really changes. So any of the three edits yields a new version, except while
 * frozen.
 */
using System.Diagnostics;
using System.Threading;

using Geospatial.Vectors;
using Utility.Hashing;
using Utility.ORM;

namespace Geospatial.Rasters
{
    [DebuggerDisplay("Modification Type: {ModificationType}, Value: {Value}")]
    public class PolygonRasterMod : IFeatureRow, IRasterMod
    {
        private Polygon _polygon;

        private VersionTracker _tracker;
        private Freezer _freezer;

        private long _version = 1; //Because ModificationType & Value can and do change, but don't ping the polygon itself

        /// <summary>
        /// While frozen, this is the version captured at freeze time; otherwise it is the tracker's
        /// polygon version plus the local counter.
        /// </summary>
        public long VersionXY => _freezer.IsFrozen ? _freezer.FrozenVersionXY : _tracker.GetVersion(_polygon) + _version;

        public void FreezeOne()
        {
            _freezer.FreezeOne(this);
        }

        public void ThawOne()
        {
            _freezer.ThawOne();
        }

        [HashContributor, DatasetName("Polygon")]
        public Polygon Polygon
        {
            get => _polygon;
            set => _tracker.Assign(ref _polygon, value);
        }

        private RasterModType _rasterModType;

        [HashContributor, ColumnName("ModificationType")]
        public RasterModType ModificationType
        {
            get => _rasterModType;
            set
            {
                // Setting the same value again leaves the version alone; Interlocked keeps the
                // increment atomic when setters run on several threads.
                if (_rasterModType == value) return;
                _rasterModType = value;
                _ = Interlocked.Increment(ref _version);
            }
        }

        private float _value;

        [HashContributor, ColumnName("Value")]
        public float Value
        {
            get => _value;
            set
            {
                if (Value == value) return;
                _value = value;
                _ = Interlocked.Increment(ref _version);
            }
        }

        /// <summary>
        /// Falls back to the null extent when no polygon is set.
        /// </summary>
        public Extent Extent => Polygon?.Extent ?? Extent.NullExtent;

        public PolygonRasterMod()
        {
        }

        public PolygonRasterMod(Polygon pg, RasterModType modType, float v)
        {
            Polygon = pg;
            ModificationType = modType;
            Value = v;
        }

        /// <summary>
        /// Goes through the setters, so the copy's counter starts at 1 and rises only for a type or
        /// value that differs from the defaults; it does not carry over the source's counter.
        /// </summary>
        private PolygonRasterMod(PolygonRasterMod mod)
        {
            Polygon = mod.Polygon;
            ModificationType = mod.ModificationType;
            Value = mod.Value;
        }

        public PolygonRasterMod Clone()
        {
            return new PolygonRasterMod(this);
        }

        public int GetDataHash() => Hash.GetDefaultDataHash(this);
    }
}
