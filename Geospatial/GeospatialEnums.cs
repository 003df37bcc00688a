namespace Geospatial
{
    public enum UnitSystem
    {
        USCustomary,
        SI,
        English = USCustomary
    }

    public enum RotationUnits
    {
        Degrees,
        Radians
    }

    public enum Axis
    {
        XAxis,
        YAxis
    }

    public enum NoDataHint
    {
        MayExist,
        DoesNotExist
    }

    public enum FaceWaterSurfaceMode { Ben, Adjusted }

    public enum Orientation
    {
        Clockwise,
        CounterClockwise
    }

    // makes compiler-time constants so they are guaranteed to be initialized at compile-time
    public static class Constants
    {
        public static bool DEBUG_SERIALIZE_READS = false; // if this is true, we serialize reads within vector grids
        /// <summary>
        /// NoData marks a missing value in double grids; NoDataF is the same sentinel for float
        /// grids, so comparisons stay exact after casting either way.
        /// </summary>
        public const double NoData     = -9999D;
        public const float NoDataF     = -9999F;
        /// <summary>
        /// Epsilon is for double comparisons; EpsilonF is the looser tolerance meant for values
        /// that went through float precision.
        /// </summary>
        public const double Epsilon    = 1E-12;
        public const double EpsilonF   = 1E-5D;
        public const double MinWSPlotTolerance = 1E-3D; // one millimeter...probably not necessary, but prevents overfitting
        public const int DefaultTileSize = 256;

        /// <summary>
        /// Multiply degrees by this to get radians, e.g. 180 degrees times this gives about
        /// 3.14159.
        /// </summary>
        public const double RadiansPerDegree = 0.01745329252;
        public const string DEFAULT_ROOT_DIRECTORY = "/";
    }

    /// <summary>
    /// Common interface for storing different kinds of geometries in one container. like Polyline, Multipolyline, or Chunked Polyline
    /// </summary>
    public interface IAreaGeometry
    {
        bool Contains(Vectors.Polyline line);

        bool Intersects(Vectors.Polyline line);

        bool Overlaps(Vectors.Polyline line);

        bool Overlaps(Vectors.Polygon pgon);

        System.Collections.Generic.List<StartEndStation> GetContainedSubsegments(Vectors.Polyline line);

        /// <summary>
        /// A tolerance of zero asks for an exact containment test.
        /// </summary>
        bool Contains(Vectors.Point pt, double tolerance = 0);
    }

    public struct StartEndStation
    {
        public double StartStation, EndStation;
    }
}
