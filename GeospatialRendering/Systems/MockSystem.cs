using Geospatial.Rasters.Convolution;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Symbology;
using Geospatial.Systems.Shapes;
using Utility.VisualElements;
using Geospatial.Vectors;
using System.Numerics;

namespace Geospatial.Rendering.Systems;

/// <summary>
/// Pooled label source: labels come from the PoolProvider base, which creates them with the
/// MockLabel factory given below.
/// </summary>
public class MockLabelProvider : PoolProvider<MockLabel>, ILabelProvider
{
    public MockLabelProvider()
        : base(() => new MockLabel())
    {
    }

    /// <summary>
    /// The explicit interface member routes ILabelProvider callers to the pooled Acquire of the
    /// base class.
    /// </summary>
    ILabel ILabelProvider.Acquire() => Acquire();

    /// <summary>
    /// The 'as' cast yields null for any label that is not a MockLabel, and that null is what the
    /// base Return receives.
    /// </summary>
    public void Return(ILabel label) => base.Return(label as MockLabel);
}

public class MockTransformProvider : ITransformSystemProvider
{
    public static readonly MockTransformProvider Instance = new MockTransformProvider();
    public ITransformSystem Create() => new MockTransform();
}

public class MockTransform : ITransformSystem
{
    public double TranslateX { get; set; }
    public double TranslateY { get; set; }
    
    public double ScaleX { get; set; } 
    public double ScaleY { get; set; }
    public double ScaleCenterX { get; set; }
    public double ScaleCenterY { get; set; }

    /// <summary>
    /// Translation and scale centre start at 0, while the scale starts at 1, so a new transform
    /// leaves coordinates unchanged.
    /// </summary>
    public MockTransform()
    {
        ResetScale();
    }

    public void ResetScale()
    {
        ScaleX = 1;
        ScaleY = 1;
    }
}
  
public class MockVisualElement : IVisualElement
{
    private readonly double _actualWidth;
    private readonly double _actualHeight;


    public double ActualWidth => _actualWidth;
    public double ActualHeight => _actualHeight;
    public object Element { get; }

    /// <summary>
    /// With this constructor ActualWidth and ActualHeight stay 0.
    /// </summary>
    public MockVisualElement()
    {
    }

    public MockVisualElement(double wd, double ht)
    {
        _actualWidth = wd;
        _actualHeight = ht;
    }

    /// <summary>
    /// These methods assign a string to a discard and have no other effect.
    /// </summary>
    public void SetCanvasOffsets(double left, double top) => _ = "Dummy pass-thru for test compilation";
    public void SetVisibility(bool vis) => _ = "Dummy pass-thru for test compilation";
    public void UpdateLayout() => _ = "Dummy pass-thru for test compilation";
}

public class MockText : MockShape, IText
{
    public string Text { get; set; }
    public float X { get; set; }
    public float Y { get; set; }


    public float RotationDegrees { get; set; }



    /// <summary>
    /// LineAlignment exposes this instance, and SetLineAlignment leaves it untouched, so it stays
    /// an empty polyline.
    /// </summary>
    private Polyline _line = new Polyline();



    public Polyline LineAlignment => _line;


    public ILabelDefinition Label { get; set; }

    public void SetLineAlignment(Memory<Point> lineAlignment)
    {
    }


    public Matrix3x3D DataTransform { get; set; }
    public void Dispose() => _ = "Dummy pass-thru for test compilation";
}

public class MockCanvas : MockVisualElement, ICanvas
{
    /// <summary>
    /// Children are kept in insertion order, and duplicates are allowed.
    /// </summary>
    private readonly List<IVisualElement> _children = new List<IVisualElement>();

    public IReadOnlyList<IVisualElement> Children => _children;

    public Matrix3x3D Transformation { get; set; }
    public Matrix3x3D BaseTransform { get; set; }
    public Matrix3x3D TransformationFromBase { get; set; }

    public MockCanvas(double width, double height)
        : base(width, height)
    {
    }


    public void AddChild(IVisualElement child) => _children.Add(child);
    /// <summary>
    /// List.Remove removes only the first matching entry and does nothing if the child is absent.
    /// </summary>
    public void RemoveChild(IVisualElement child) => _children.Remove(child);

    public bool HasChild(IVisualElement child) => _children.Contains(child);
    public void SetZIndex(IVisualElement element, int value) => _ = "Dummy pass-thru for test compilation";
    public void ResetScale() => _ = "Dummy pass-thru for test compilation";
    public void SetScale(Vector3 scale, bool withAnimations = true) => _ = "Dummy pass-thru for test compilation";
    public void Invalidate() => _ = "Dummy pass-thru for test compilation";
    public void Invalidate(double upperLeftX, double upperLeftY, double lowerRightX, double lowerRightY) => _ = "Dummy pass-thru for test compilation";
}

public class MockLabel : MockVisualElement, ILabel
{
    /// <summary>
    /// Every label reports a fixed 100 by 20 size.
    /// </summary>
    public MockLabel() : base(100, 20)
    {
    }

    public string Text { get; set; }
}

public class MockVectorManager : VectorManager<MockCanvas, MockShape, MockContiguousLineCollection,
    MockContiguousComplexPolygonCollection, MockSegment, MockContiguousLineCollection,
    MockContiguousEllipseCollection, MockText, MockVectorGroup, MockTransform>
{
    /// <summary>
    /// The manager gets a 100 by 100 canvas, an extent callback that always returns
    /// Extent.EffectivelyInfinite, and an identity matrix.
    /// </summary>
    public MockVectorManager()
        : base(
            new MockCanvas(100, 100),
            () => Extent.EffectivelyInfinite,
            Matrix3x3D.Identity)
    {
    }
}
