/*
 * Holds raster data read for a raster definition: one pixel array per band, plus the pixel range
 * marked as valid.
 */
using System.Collections.Generic;
#nullable enable

namespace Geospatial.GDALAssist;

public class RasterData<T>
{
    public readonly List<T[]> Bands;
    public readonly Rasters.RasterDefinition Domain;
    public readonly Rasters.PixelRange ValidRegion;
    internal RasterData(Rasters.RasterDefinition rasterDef, Rasters.PixelRange validRegion, List<T[]> bands)
    {
        Domain = rasterDef;
        ValidRegion = validRegion;
        Bands = bands;
    }
}
