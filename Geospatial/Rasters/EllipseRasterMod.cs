/*
 * Describes a raster modification shaped by an ellipse: the ellipse, a modification type and a
 * float value. It also carries a change-version number for the geometry and a data hash for
 * comparison.
 */
using Geospatial.Vectors;
using Utility.Hashing;
using Utility.ORM;

namespace Geospatial.Rasters
{
    public class EllipseRasterMod : IFeatureRow
    {
        private Ellipse _ellipse;

        private VersionTracker _tracker;
        private Freezer _freezer;

        /// <summary>
        /// While frozen, this returns the version captured at freeze time; otherwise it returns the
        /// tracker's version for the current ellipse, so edits to ModificationType or Value do not
        /// change it.
        /// </summary>
        public long VersionXY => _freezer.IsFrozen ? _freezer.FrozenVersionXY : _tracker.GetVersion(_ellipse);

        public void FreezeOne()
        {
            _freezer.FreezeOne(this);
        }

        public void ThawOne()
        {
            _freezer.ThawOne();
        }

        [HashContributor, DatasetName("Ellipse")]
        public Ellipse Ellipse
        {
            get => _ellipse;
            set => _tracker.Assign(ref _ellipse, value);
        }

        [ColumnName("Modification Type")]
        public RasterModType ModificationType { get; set; }

        [ColumnName("Value")]
        public float Value { get; set; }

        /// <summary>
        /// The extent is always the null extent, whatever the ellipse.
        /// </summary>
        public Extent Extent => Extent.NullExtent;

        public EllipseRasterMod()
        {
        }

        public EllipseRasterMod(Ellipse e, RasterModType modType, float v)
        {
            Ellipse = e;
            ModificationType = modType;
            Value = v;
        }

        public int GetDataHash() => Hash.GetDefaultDataHash(this);
    }
}
