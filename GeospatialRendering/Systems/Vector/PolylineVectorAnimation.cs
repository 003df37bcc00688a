/*
 * Moves evenly spaced points along a polyline over time and publishes them as a point vector
 * through the manager on each timer tick. Elapsed wall-clock time since construction sets how far
 * along the line the points have travelled. Distances wrap with a modulo, so the points loop
 * around the line. Dispose deletes the vector and drops the point list.
 */
using Geospatial.Systems.Shapes;
using Color = System.Windows.Media.Colors;
using Geospatial.Vectors;
using System.Collections.Generic;
using Point = Geospatial.Vectors.Point;

namespace Geospatial.Rendering.Systems.Vector;

public class PolylineVectorAnimation
{
    public static readonly VectorSymbology DefaultAnimationSymb = new(Color.Black, 1.0, Color.Blue)
    {
        PointSize = 12
    };

    public Polyline BasePolyline { get; }
    public List<Point> Points { get; private set; }
    public IVectorManager Manager { get; }
    public float SizeRatio { get; set; } = 1f;
    public double PointSeparation { get; set; } = 600;
    public double TravelSpeed { get; set; } = 600;
    /// <summary>
    /// Captured once, when the object is constructed, so motion is measured from creation rather
    /// than from the first tick.
    /// </summary>
    public long StartTick { get; } = DateTime.Now.Ticks;
    public VectorSymbology Symbology { get; } = new(Color.Black, 1.0, Color.LightBlue)
    {
        PointSize = 12
    };

    public VectorID VectorID;

    public PolylineVectorAnimation(IVectorManager manager, Polyline pline)
    {
        Manager = manager;
        BasePolyline = pline;
    }

    private void Init()
    {
        var len = BasePolyline.Length;
        // For example, a line of length 1500 with a separation of 600 gets floor(2.5) = 2 points,
        // and a line shorter than the separation gets none.
        var numPoints = (int)Math.Floor(len / PointSeparation);

        Points = new List<Point>();
        for (var i = 0; i < numPoints; i++)
        {
            Points.Add(default);
        }
    }

    public void Dispose()
    {
        Manager.TryDeleteVector(ref VectorID);
        Points = null;
    }

    public void AnimationTimerTick(object? sender, object? e)
    {
        // Init runs on every tick until AddOrUpdateVector writes a non-zero ID back through the
        // ref parameter.
        if (VectorID == 0)
        {
            Init();
        }

        var curTicks = DateTime.Now.Ticks;
        var diffTicks = curTicks - StartTick;
        var timeSpan = TimeSpan.FromTicks(diffTicks);
        var totalTime = timeSpan.TotalSeconds;
        var totalTravel = totalTime * TravelSpeed;
        var len = BasePolyline.Length;

        for (var i = 0; i < Points.Count; i++)
        {
            // For example, after 2 seconds at speed 600 the travel is 1200; on a line of length
            // 1500, point 1 sits at (1200 + 600) % 1500 = 300.
            var distance = (totalTravel + PointSeparation * i) % len;
            Points[i] = BasePolyline.PointAtDistance(distance).Point;
        }

        Manager.AddOrUpdateVector(ref VectorID, Points, Symbology, VectorType.Point);
    }
}
