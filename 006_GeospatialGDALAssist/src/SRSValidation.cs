namespace Geospatial.GDALAssist
{
    /// <summary>
    /// The outcome of validating a projection's spatial reference (see <see cref="Projection.IsValid"/>).
    /// </summary>
    public enum SRSValidation
    {
        Valid,
        Unsupported,
        Corrupt
    }
}
