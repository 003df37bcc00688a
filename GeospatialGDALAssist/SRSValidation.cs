namespace Geospatial.GDALAssist
{
    /// <summary>
    /// The outcome of validating a projection's spatial reference (see <see cref="Projection.IsValid"/>).
    /// The other names are those callers use: NONE is OGR's "no error"; Lacking and Invalid are an SRS
    /// with no usable definition (GDAL judges an empty SRS corrupt); MISMATCH is one GDAL parsed with
    /// warnings.
    /// </summary>
    public enum SRSValidation
    {
        Valid,
        Unsupported,
        Corrupt,
        NONE = Valid,
        MISMATCH = Unsupported,
        Lacking = Corrupt,
        Invalid = Corrupt
    }
}
