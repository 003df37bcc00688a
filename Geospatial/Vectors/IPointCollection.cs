using System.Collections.Generic;

namespace Geospatial.Vectors;

/// <summary>
/// An editable list of points, as the vertex edit operations use it: read and replace a point,
/// append, insert and remove by index.
/// </summary>
public interface IPointCollection : IReadOnlyList<Point>
{
    new Point this[int index] { get; set; }

    void Add(Point item);

    void Insert(int index, Point item);

    void RemoveAt(int index);
}
