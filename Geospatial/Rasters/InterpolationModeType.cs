/*
 * Exposes the runtime Type of InterpolationMode through a static property.
 */
using System;

using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    public static class InterpolationModeType
    {
        public static Type Type => typeof(InterpolationMode);
    }
}
