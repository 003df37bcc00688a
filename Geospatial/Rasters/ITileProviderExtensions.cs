using Geospatial.Vectors;
using System;

namespace Geospatial.Rasters
{
    public static class ITileProviderExtensions
    {
        /// <summary>This is for backward compatibility. It invokes AsRasterizer, which is more expressive.</summary>
        [Obsolete("This is for backward compatibility. It invokes AsRasterizer, which is more expressive.")]
        public static IRaster<T> AsRasterizerVB<T>(this ITileProvider<T> tp) where T : struct, IEquatable<T>
            => tp.AsRasterizer();

        /// <summary>
        /// Each call wraps tp in a new TiledRaster; nothing is cached here.
        /// </summary>
        public static IRaster<T> AsRasterizer<T>(this ITileProvider<T> tp) where T : struct, IEquatable<T>
                => new TiledRaster<T>(tp);
    }
}
