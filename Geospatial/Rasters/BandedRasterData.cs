/*
 * Groups several equally sized band arrays that share one raster definition and element type,
 * together with the pixel range that holds valid data.
 */
using System;
using System.Collections.Generic;
using System.Numerics;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Data with the same raster definition and data type. 
    ///  Essentially multi-bands 
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class BandedRasterData<T> where T : unmanaged, IEquatable<T>
    {
        public readonly List<T[]> Bands;
        public readonly RasterDefinition Raster;
        public readonly PixelRange ValidRegion;

        /// <summary>
        /// The valid region defaults to the raster's full pixel range. The band list is stored as
        /// given, so later changes to that list are seen here.
        /// </summary>
        public BandedRasterData(RasterDefinition rasterDef, List<T[]> bands)
        {
            Raster = rasterDef;
            Bands = bands;
            ValidRegion = rasterDef.FullRange();
        }

        public BandedRasterData(RasterDefinition rasterDef, List<T[]> bands, PixelRange validRegion)
        {
            Raster = rasterDef;
            Bands = bands;
            ValidRegion = validRegion;
        }
    }
}
