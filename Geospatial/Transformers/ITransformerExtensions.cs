using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;

namespace Geospatial.Transformers
{
    public static class ITransformerExtensions
    {
        /// <summary>
        /// Obtain a transformation that is the inverse of the provided transformation.
        /// </summary>
        /// <param name="xf"></param>
        /// <returns></returns>
        public static ISpatialTransformer GetInvertedTransformer(this ISpatialTransformer xf)
        {
            // Swaps the two directions. The result always reports IsReversible, since both
            // delegates are set, even when xf cannot reverse; its forward call then gets whatever
            // xf.ReverseTransform returns or throws.
            return new ActionTransformer(pts => xf.ReverseTransform(pts), pts => xf.Transform(pts));
        }
    }
}
