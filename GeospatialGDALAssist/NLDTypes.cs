namespace Geospatial.GDALAssist
{
    /// <summary>
    /// The National Levee Database feature views that <see cref="NLD"/> downloads.
    /// </summary>
    public enum FeatureName
    {
        CenterLine,
        Floodwall,
        LeveedArea
    }

    /// <summary>
    /// The file formats that <see cref="NLD"/> downloads to.
    /// </summary>
    public enum FormatType
    {
        GML,
        ShapeFile
    }
}
