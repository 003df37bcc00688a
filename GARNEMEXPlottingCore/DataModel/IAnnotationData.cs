namespace GARNEMEX.Plotting.Core.DataModel
{
    /// <summary>
    /// Abstract model to represent an annotation for a line or current line of sight or location for this annotation. Needs to be
    /// concrete for derivied type
    /// </summary>
    public interface IAnnotationData
    {
        /// <summary>
        /// Associated Chart name for this annotation
        /// </summary>
        string ChartName { get; }
    }
}
