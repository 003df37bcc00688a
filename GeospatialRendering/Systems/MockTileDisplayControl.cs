/*
 * Supplies in-memory mock canvases, bitmaps, shapes and providers so a PyramidedTileManager can be
 * built and exercised without drawing anything. MockBitmap keeps its pixels in a plain int array.
 * MockPolygonProvider hands out pooled MockPolygon instances through the IPolygonProvider
 * interface.
 */
using Geospatial.Rendering.TiledRenderingSystem;
using System.Drawing;
using Geospatial.Rasters;
using System;
using Utility.VisualElements;
using Geospatial.Rendering.Layers;
using Utility;
using Geospatial.GeometryFramework.DataManagement;
using Geospatial.Systems.Shapes;

namespace Geospatial.Rendering.Systems;
public static class MockTileDisplayControl
{
    /// <summary>
    /// Use to create a fully configured <see cref="PyramidedTileManager"/> instance,
    /// with Mock Cnvases, image providors, etc.  For pure testing purposes when actual rendering isn't needed.
    /// </summary>
    public static PyramidedTileManager CreatePyramidedTileManager(double width, double height)
    {
        // One MockCanvas fills both of the first two constructor arguments, so both roles see the
        // same width and height.
        MockCanvas cnv = new MockCanvas(width, height);
        PyramidedTileManager tileMan = new
        (
            cnv,
            cnv,
            null,
            new MockImageProvider(ImageTileSize, ImageTileSize),
            new MockBitmapProvider(ImageTileSize, ImageTileSize),
            new MockLabelProvider(),
            new Utility.SynchronizationContext(),
            null, 
            null
        );

        return tileMan;
    }

    /// <summary>
    /// Used for the width and height of both the image and bitmap providers; 256 equals
    /// RenderTile.TileSize.
    /// </summary>
    public const int ImageTileSize = 256;
    public const int BitmapTileSize = 256;
}
public class MockBitmap : IBitmap
{
    public MockBitmap(int[] bmp)
    {
        _bmpProxy = bmp;
    }
    private readonly int[] _bmpProxy;
    public bool HasData { get; set; }

    public unsafe void GetUnmanagedPointer(Action<nint> action)
    {

        // The array is pinned only while the callback runs, so the pointer must not be kept or
        // used after it returns.
        fixed (int* bmp = _bmpProxy)
        {
            action.Invoke((IntPtr)bmp);
        }
    }

    public void RenderColorBufferToBitmap(Memory<int> colorBuffer)
    {
        // Memory.CopyTo throws if the buffer is longer than the wrapped array; a shorter buffer
        // overwrites only the leading entries.
        colorBuffer.CopyTo(_bmpProxy);
    }

    public void RenderColorBufferToBitmap(byte[] colorBuffer)
    {
     
    }

    public ValueTask RenderColorBufferToBitmapAsync(ReadOnlyMemory<byte> colorBuffer)
    {
        return ValueTask.CompletedTask;
    }
}
public class MockShape : MockVisualElement, IShape
{
    public MockShape()
    {
    }

    public MockShape(double wd, double ht) : base(wd, ht)
    {
    }

    public double StrokeThickness { get; set; }
    public System.Drawing.Color Fill { get; set; }
    public System.Drawing.Color Stroke { get; set; }
    public object ShapeElement { get; set; }
}

public class MockPolygon : MockShape, IPolygon
{
    /// <summary>
    /// Points and PointsList are the same list, so changes made through either are visible through
    /// both.
    /// </summary>
    public IList<Vectors.Point> Points => PointsList;
    public List<Vectors.Point> PointsList { get; } = new();

    public MockPolygon()
    {
    }

    public MockPolygon(double wd, double ht) : base(wd, ht)
    {
    }

    public void AddPoint(Vectors.Point point)
    {
        Points.Add(point);
    }

    public void RemovePoint(Vectors.Point point)
    {
        Points.Remove(point);
    }

    public void ClearPoints()
    {
        Points.Clear();
    }

    public void AddPointRange(IList<Vectors.Point> pts)
    {
        PointsList.AddRange(pts);
    }
}

public class MockComplexPolygon : MockShape, IComplexPolygon
{
    public Vectors.ImmutableMultiPartPolygon Polygon { get; set; }

    public MockComplexPolygon() { }
}

public class MockPolygonProvider : PoolProvider<MockPolygon>, IPolygonProvider
{
    /// <summary>
    /// The factory makes a 100×100 polygon whenever the pool needs a new one.
    /// </summary>
    public MockPolygonProvider() : base(() => new MockPolygon(100d, 100d), 0)
    {
    }

    public void Return(IShape shape)
    {
        // The as cast gives null for any shape that is not a MockPolygon, and that null is what
        // the base Return receives.
        base.Return(shape as MockPolygon);
    }
    IPolygon IPolygonProvider.Acquire()
    {
        return Acquire();
    }
}
