using Geospatial.Vectors;

namespace Geospatial.VelocityFields
{
    /// <summary>
    /// Represents a static (i.e. time independent) velocity field, where the velocity of a swimming agent can be determined at any point.
    /// </summary>
    public interface IStaticVelocityField
    {
        /// <summary>
        /// Gets the velocity using the provided point.
        /// </summary>
        /// <param name="point">The point.</param>
        /// <returns></returns>
        Vector GetVelocity(Point point);
    }
}
