using System;
using Geospatial.Rasters;
using Geospatial.Vectors;

namespace Geospatial.Rendering.TiledRenderingSystem
{
    public partial class PyramidLevel : IEquatable<PyramidLevel>
    {
        /// <summary>
        /// A shared sentinel level with index int.MinValue and null rasters, created on first
        /// access. Creation is not locked.
        /// </summary>
        public static PyramidLevel Dynamic
        {
            get
            {
                _dynamic ??= new PyramidLevel(int.MinValue, RasterDefinition.NullRaster, RasterDefinition.NullRaster);
                return _dynamic;
            }
        }

        private static PyramidLevel? _dynamic;

        #region public fields

        /// <summary>
        /// Gets the index of the pyramid level. Negative is more detailed, 0 is the base level and positive is less detailed.
        /// </summary>
        public int Level
        {
            get;
            private set;
        }

        public bool IsInvalidated
        {
            get;
            private set;
        }

        public readonly RasterDefinition WorldRaster;

        public readonly RasterDefinition WorldTileRaster;

        /// <summary>
        /// World units per screen pixel at this level.
        /// </summary>
        public double CellSize => WorldRaster.CellSize;

        /// <summary>
        /// World units per tile at this level.
        /// </summary>
        public double TileCellSize => WorldTileRaster.CellSize;

        /// <summary>
        /// A level can place tiles while it has not been shifted out of range and both of its
        /// rasters are valid; the Dynamic sentinel never can.
        /// </summary>
        public bool IsValid() => !IsInvalidated && WorldRaster.IsValid() && WorldTileRaster.IsValid();

        #endregion

        #region Construction Logic

        public PyramidLevel(int level, RasterDefinition worldRaster, RasterDefinition tileRaster)
        {
            Level = level;
            WorldRaster = worldRaster;
            WorldTileRaster = tileRaster;
        }

        /// <summary>
        /// Moves the level index. If the result falls outside 0 to PyramidLevelCount the level is
        /// permanently marked invalid, and moving back in range does not clear the mark.
        /// </summary>
        public void Shift(int shift)
        {
            Level += shift;
            if (Level < 0 || Level > PyramidedTileCanvas.PyramidLevelCount)
            {
                Invalidate();
            }
        }

        private void Invalidate()
        {
            IsInvalidated = true;
        }

        /// <summary>
        /// Equality uses Level and CellSize only. GetHashCode also mixes in both rasters, so equal
        /// levels with different rasters can hash differently.
        /// </summary>
        public bool Equals(PyramidLevel? other) => other is not null && Level == other.Level && CellSize == other.CellSize;

        public override int GetHashCode() => HashCode.Combine(Level, CellSize, WorldRaster, WorldTileRaster);

        #endregion

        /// <summary>
        /// Lets a level be used directly as its integer index.
        /// </summary>
        public static implicit operator int(PyramidLevel level) => level.Level;

        public override string ToString() => $"{Level}: {CellSize:#.####} ({TileCellSize:#.####})";
    }
}
