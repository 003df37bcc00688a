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
