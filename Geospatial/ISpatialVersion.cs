/*
 * Contracts for an XY version counter with freeze and thaw calls, plus a forced overwrite.
 */
namespace Geospatial {
    public interface ISpatialVersion {
        long VersionXY { get; }
        void FreezeOne();
        void ThawOne();
    }

    public interface IMutableSpatialVersion : ISpatialVersion {
        void ForceSetVersion(long value);
    }
}
