/*
 * Declares the shape contracts for ellipses, segments and complex polygons, plus providers that
 * hand out lines, polygons, text, ellipses and segments, and collections that keep many shapes'
 * points together in Memory buffers. Each provider's Acquire returns its own shape type, while its
 * Return accepts any IShape. The contiguous collections implement IDisposable and also expose a
 * separate DisposeInternalResources.
 */
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace Geospatial.Systems.Shapes;

public interface IEllipse : IShape {
    double Width { get; set; }
    double Height { get; set; }

    /// <summary>
    /// Position is float while Width and Height are double, so assigning a double coordinate here
    /// needs an explicit cast.
    /// </summary>
    float X { get; set; }
    float Y { get; set; }
}
public interface IEllipseProvider {
    IEllipse Acquire();
    void Return(IShape shape);
}

public interface IContiguousEllipseCollection : IShape, IDisposable {
    double Width { get; set; }
    double Height { get; set; }
    Memory<Point> Points { get; }
    void DisposeInternalResources();
    void SetPoints(Memory<Point> pts);
    void ClearAndInitialize(int length);
}

public interface ILineProvider {
    ILine Acquire();
    void Return(IShape shape);
}

public interface ISegment : IShape {

    Segment Segment { get; set; }
}
public interface ISegmentProvider {
    ISegment Acquire();
    void Return(IShape shape);
}
public interface IContiguousLineCollection : IDisposable {
    public Memory<Point> Lines { get; }
    public Memory<int> LineStartIndices { get; }
    int PointCount { get; }
    int LineCount { get; }
    public void DisposeInternalResources();
    public void SetLines(IReadOnlyList<Memory<Point>> lines);

    /// <summary>
    /// The generic constraint lets callers pass lists of any point-list type, such as
    /// List&lt;Point&gt;, without first converting each one to Memory&lt;Point&gt;.
    /// </summary>
    public void SetLines<T>(IReadOnlyList<T> lines) where T : IReadOnlyList<Point>;
    public Memory<Point> GetLine(int index);
}

public interface IPolygonProvider {
    IPolygon Acquire();
    void Return(IShape shape);
}

public interface ITextProvider {
    IText Acquire();
    void Return(IShape shape);
}



// For complex color polygons
public interface IComplexPolygon : IShape {
    // start points must match end points
    ImmutableMultiPartPolygon Polygon {
        get;set;
    }
}

public interface IContiguousComplexPolygonCollection : IDisposable {
    Memory<Point> Points { get; }
    Memory<int> PolygonStartIndices { get; }
    int PointCount { get; }
    void DisposeInternalResources();

    void SetComplexPolygons(IReadOnlyList<ImmutableMultiPartPolygon> pgons);
    void SetComplexPolygons(IReadOnlyList<ComplexPolygon> pgons);

    Memory<Point> GetPolygon(int polygonIndex);
}
