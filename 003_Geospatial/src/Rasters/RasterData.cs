namespace Geospatial.Rasters
{
    public class RasterData<T> where T : struct
    {
        public T[] Data
        {
            get;
            set;
        }

        public RasterDefinition Raster
        {
            get;
            set;
        }

        /// <summary>
        /// The same grid as Raster.
        /// </summary>
        public RasterDefinition RasterDefinition => Raster;

        /// <summary>
        /// Both values are stored as given. The array is kept by reference, so later changes by the
        /// caller show through.
        /// </summary>
        public RasterData(RasterDefinition def, T[] data)
        {
            this.Raster = def;
            this.Data = data;
        }
    }
}
