/*
 * Mock images, bitmaps, shapes and a vector group that store what they are given and draw nothing.
 * The two providers create a new object on every Acquire, use their constructor size for any
 * requested dimension of zero or less, and ignore Return. The line collection flattens its lines
 * into one point buffer with a start index per line. The polygon collection keeps its rings in an
 * inner line collection, so rings are its parts. The vector group keeps shapes in a list and runs
 * queued updates at once on the calling thread.
 */
using System.Numerics;
using Geospatial.Systems.Shapes;
using Geospatial.Vectors;
using Utility.VisualElements;
using Color = System.Windows.Media.Color;

namespace Geospatial.Rendering.Systems;

// The remaining mock shapes, images and groups that MockTileDisplayControl and MockVectorManager
// are built from: they hold what they are given and draw nothing.

public class MockImage : MockVisualElement, IImage
{
    public MockImage(double wd, double ht) : base(wd, ht)
    {
    }

    public IBitmap Source { get; set; }
    public Vector3 Scale { get; set; } = Vector3.One;
    public Vector3 CenterPoint { get; set; }
}

/// <summary>
/// Hands out a new mock image of the asked size; returned images are dropped.
/// </summary>
public class MockImageProvider(double width, double height) : IImageProvider
{
    /// <summary>
    /// A requested size of zero or less falls back to the constructor's size: with a provider built
    /// as (256, 256), Acquire(0, 50) gives a 256 × 50 image.
    /// </summary>
    public IImage Acquire(double wd, double ht) => new MockImage(wd > 0 ? wd : width, ht > 0 ? ht : height);
    public void Return(IImage image) { }
}

/// <summary>
/// Hands out a new mock bitmap of width × height pixels; returned bitmaps are dropped.
/// </summary>
public class MockBitmapProvider(int width, int height) : IBitmapProvider
{
    /// <summary>
    /// The pixel buffer has one int per pixel: with a provider built as (64, 64), Acquire(-1, 10)
    /// gives a buffer of 64 × 10 = 640 ints.
    /// </summary>
    public IBitmap Acquire(int wd, int ht) => new MockBitmap(new int[(wd > 0 ? wd : width) * (ht > 0 ? ht : height)]);
    public void Return(IBitmap bmp) { }
}

public class MockSegment : MockShape, ISegment
{
    public Segment Segment { get; set; }
}

/// <summary>
/// Lines kept in one flat point buffer, with the index where each line starts.
/// </summary>
public class MockContiguousLineCollection : MockShape, IContiguousLineCollection
{
    public Memory<Point> Lines { get; private set; } = Memory<Point>.Empty;
    public Memory<int> LineStartIndices { get; private set; } = Memory<int>.Empty;
    public int PointCount => Lines.Length;
    public int LineCount => LineStartIndices.Length;

    /// <summary>
    /// Replaces any earlier content by copying every line into one new buffer, with each start set
    /// to the point count so far. For lines of 3 and 2 points, starts are [0, 3] and Lines holds 5
    /// points.
    /// </summary>
    public void SetLines(IReadOnlyList<Memory<Point>> lines)
    {
        var points = new List<Point>();
        var starts = new int[lines.Count];
        for (int i = 0; i < lines.Count; i++)
        {
            starts[i] = points.Count;
            points.AddRange(lines[i].ToArray());
        }
        Lines = points.ToArray();
        LineStartIndices = starts;
    }

    public void SetLines<T>(IReadOnlyList<T> lines) where T : IReadOnlyList<Point>
        => SetLines(lines.Select(l => new Memory<Point>(l.ToArray())).ToList());

    /// <summary>
    /// A line ends where the next one starts, and the last line ends at the buffer end. With starts
    /// [0, 3] and 5 points, GetLine(1) is Slice(3, 2); an index outside the starts throws from the
    /// span indexer.
    /// </summary>
    public Memory<Point> GetLine(int index)
    {
        var starts = LineStartIndices.Span;
        int end = index + 1 < starts.Length ? starts[index + 1] : Lines.Length;
        return Lines.Slice(starts[index], end - starts[index]);
    }

    /// <summary>
    /// Resetting both buffers to empty brings PointCount and LineCount to zero, and SetLines can
    /// fill the object again afterwards.
    /// </summary>
    public void DisposeInternalResources()
    {
        Lines = Memory<Point>.Empty;
        LineStartIndices = Memory<int>.Empty;
    }

    public void Dispose() => DisposeInternalResources();
}

/// <summary>
/// Polygon rings kept in one flat point buffer, with the index where each ring starts.
/// </summary>
public class MockContiguousComplexPolygonCollection : MockShape, IContiguousComplexPolygonCollection
{
    private readonly MockContiguousLineCollection _rings = new();

    public Memory<Point> Points => _rings.Lines;
    public Memory<int> PolygonStartIndices => _rings.LineStartIndices;
    public int PointCount => _rings.PointCount;

    /// <summary>
    /// Each part of each input polygon becomes a separate ring. Two polygons with 2 and 1 parts
    /// give three start indices, so GetPolygon takes a ring index across all inputs, not an input
    /// polygon index.
    /// </summary>
    public void SetComplexPolygons(IReadOnlyList<ImmutableMultiPartPolygon> pgons)
    {
        var rings = new List<Memory<Point>>();
        foreach (var pgon in pgons)
            for (int i = 0; i < pgon.PolygonCount; i++)
                rings.Add(pgon.GetPolygon(i));
        _rings.SetLines(rings);
    }

    /// <summary>
    /// Flattens the same way, one ring per entry of each polygon's Rings.
    /// </summary>
    public void SetComplexPolygons(IReadOnlyList<ComplexPolygon> pgons)
        => _rings.SetLines(pgons.SelectMany(p => p.Rings).ToList());

    public Memory<Point> GetPolygon(int polygonIndex) => _rings.GetLine(polygonIndex);

    public void DisposeInternalResources() => _rings.DisposeInternalResources();

    public void Dispose() => DisposeInternalResources();
}

public class MockContiguousEllipseCollection : MockShape, IContiguousEllipseCollection
{
    public double Width { get; set; }
    public double Height { get; set; }
    public Memory<Point> Points { get; private set; } = Memory<Point>.Empty;

    /// <summary>
    /// The given memory is stored as it is, so it still refers to the caller's buffer and later
    /// writes to that buffer show through Points.
    /// </summary>
    public void SetPoints(Memory<Point> pts) => Points = pts;

    /// <summary>
    /// Points becomes a new zero-filled array of the given length.
    /// </summary>
    public void ClearAndInitialize(int length) => Points = new Point[length];

    public void DisposeInternalResources() => Points = Memory<Point>.Empty;

    public void Dispose() => DisposeInternalResources();
}

/// <summary>
/// A vector group that keeps its shapes in a list and runs queued render updates at once.
/// </summary>
public class MockVectorGroup : MockVisualElement, IVectorCanvas
{
    private readonly List<IShape> _shapes = new();

    public IReadOnlyList<IShape> Shapes => _shapes;

    public double StrokeThickness { get; set; }
    public Color Fill { get; set; }
    public Color Stroke { get; set; }
    public Color HaloColor { get; set; }
    public bool IsStrokeDotted { get; set; }
    public float[]? DottedStrokeStyle { get; set; }
    public bool IsTranslated { get; set; }
    public float[]? Translation { get; set; }
    public float HaloThickness { get; set; }
    public string? Font { get; set; }
    public int TextEmphasis { get; set; }
    public int TextMaxWidth { get; set; }
    public Memory<Point> ClipExtent { get; set; }
    public int Count => _shapes.Count;

    public void AddShape(IShape child) => _shapes.Add(child);
    public void RemoveShape(IShape child) => _shapes.Remove(child);
    public bool ContainsShape(IShape child) => _shapes.Contains(child);
    /// <summary>
    /// Removes the last count shapes; a count below zero or above Count makes RemoveRange throw.
    /// </summary>
    public void TrimShapesFromEnd(int count) => _shapes.RemoveRange(_shapes.Count - count, count);
    public void Clear() => _shapes.Clear();
    public void DisposeInternalResources() => _shapes.Clear();
    public void Dispose() => DisposeInternalResources();

    /// <summary>
    /// The action runs immediately with the model instead of waiting for a render pass; a null
    /// action does nothing.
    /// </summary>
    public void QueueRenderUpdate(Action<object>? action, object model) => action?.Invoke(model);
    public void QueueRenderUpdate<Model>(Action<Model>? action, Model model) => action?.Invoke(model);
}
