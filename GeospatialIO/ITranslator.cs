namespace Geospatial.IO
{
    /// <summary>
    /// Describes the main operation performed by a class responsible for reading and writing.
    /// </summary>
    public interface ITranslator
    {      
        /// <summary>
        /// The untyped form takes and returns object, so callers must cast the result to the
        /// expected type.
        /// </summary>
        object TranslateForward(object srcElement);

        /// <summary>
        /// This is intended as the inverse of TranslateForward, turning a destination element back
        /// into a source element.
        /// </summary>
        object TranslateBackward(object destElement);
    }

    /// <summary>
    /// Describes a generic  class responsible for reading, writing
    /// and translating between two types that implement IGeometry or its subinterfaces
    /// PointZ, PolyLineZa and etc.
    /// </summary>
    public interface ITranslator<TSource, TDestination>
    {
        /// <summary>
        /// Perform a translation forward.
        /// </summary>
        TDestination TranslateForward(TSource srcElement);

        /// <summary>
        /// Perform a translation backward.
        /// </summary>
        TSource TranslateBackward(TDestination destElement);
    }
}
