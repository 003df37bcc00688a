using Utility.VisualElements;

namespace Geospatial.Systems.Shapes
{
    /// <summary>
    /// A vector shape that a vector canvas holds and draws.
    /// </summary>
    public interface IShape : IVisualElement
    {
    }
}
