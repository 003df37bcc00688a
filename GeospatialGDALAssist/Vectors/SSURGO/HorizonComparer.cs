/*
 * Lets hash-based collections treat horizons with equal name and depths as one, routing equality
 * to FunctionallyEquals and hashing to GetKeylessHashCode.
 */
using System.Collections.Generic;

namespace Geospatial.GDALAssist.Vectors.SSURGO
{
    public class HorizonComparer : IEqualityComparer<Horizon>
    {
        public bool Equals(Horizon x, Horizon y)
        {
            if (x == null && y == null) return true;
            if (x == null || y == null) return false;
            return x.FunctionallyEquals(y);
        }

        public int GetHashCode(Horizon obj)
        {
            return obj.GetKeylessHashCode();
        }
    }
}
