using Geospatial.Vectors;
using Utility;
using Utility.DataStructures;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Marker interface that says this warehouses a raster definition.
    /// </summary>
    public interface IRasterDefinition
    {
        /// <summary>
        /// Gets the RasterDefinition object.
        /// </summary>
        /// <value>
        /// The raster definition for this object (warehouse)
        /// </value>
        RasterDefinition RasterDefinition { get; }
    }

    /// <summary>
    /// Represents an object that can both resample data and store it continuously in memory as a 2-d array/table.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public interface IRaster<T> : IResample<T>, ISurface<T>, IRasterDefinition where T : struct
    {
        /// <summary>
        /// Copies the cells of a pixel range of RasterDefinition, row-major, into outData
        /// (range.RowCount * range.ColCount cells). By default the sub-grid is resampled with
        /// nearest sampling, which reads each cell's own value.
        /// </summary>
        void GetRange(PixelRange range, System.Memory<T> outData)
        {
            Resample(new ResampleArgs(RasterDefinition.GetSubRaster(range), InterpolationMode.Nearest), outData);
        }
    }
}
