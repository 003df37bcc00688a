namespace Geospatial.GDALAssist
{
    /// <summary>
    /// The outcome of validating a projection's spatial reference (see <see cref="Projection.IsValid"/>).
    /// NONE, Invalid and MISMATCH are the names some callers use for Valid (OGR's "no error"),
    /// Corrupt and Unsupported.
    /// </summary>
    public enum SRSValidation
    {
        Valid,
        Unsupported,
        Corrupt,
        /// <summary>The spatial reference holds no definition at all (e.g. a raster without projection).</summary>
        Lacking,
        NONE = Valid,
        Invalid = Corrupt,
        MISMATCH = Unsupported
    }
}
