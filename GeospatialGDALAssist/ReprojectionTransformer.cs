/*
 * Reprojects points and polygons from one projection to another using OSR coordinate
 * transformations. The constructor builds the forward transformation from the two spatial
 * references. The reverse transformation is built on the first ReverseTransform call and reused
 * after that. The point overloads copy coordinates into x and y arrays, convert them in one batch
 * call and rebuild the points in the same order. Dispose releases the forward transformation and
 * any reverse one that was built.
 */
using Geospatial.Vectors;
using Geospatial.Transformers;
using OSGeo.OSR;
using Utility.Progress;
using System.Collections.Generic;
using System;
#nullable enable

namespace Geospatial.GDALAssist;
public sealed class ReprojectionTransformer : ISpatialTransformer, IDisposable
{
    private readonly SpatialReference _srcSR;
    private readonly SpatialReference _destSR;
    private readonly CoordinateTransformation _ct;
    /// <summary>
    /// Null until a reverse transform is first requested through GetReverseTransform.
    /// </summary>
    private CoordinateTransformation? _reverseCt;
    public bool IsReversible => true;

    public ReprojectionTransformer(Projection srcProj, Projection destProj)
    {
        _srcSR = srcProj.GetSRS();
        _destSR = destProj.GetSRS();
        _ct = new CoordinateTransformation(_srcSR, _destSR);
    }

    public List<Point> Transform(IList<Point> points) => Transform(points, _ct);

    public List<Point> ReverseTransform(IList<Point> points) => Transform(points, GetReverseTransform());

    /// <summary>
    /// Progress is reported at every 100th collection as the percentage done before it. For
    /// example, with 250 collections it reports 0 at index 0, 40 at index 100 and 80 at index 200,
    /// and it never reports 100.
    /// </summary>
    public List<ComplexPolygonCollection> Transform(IList<ComplexPolygonCollection> collections, ProgressReporter? prog = null)
    {
        prog ??= ProgressReporter.None();
        var outList = new List<ComplexPolygonCollection>(collections.Count);
        for (int i = 0; i < collections.Count; i++)
        {
            outList.Add(new ComplexPolygonCollection(Transform(collections[i].Polygons)));
            if (i % 100 == 0) prog.ReportProgress(i * 100 / collections.Count);
        }
        return outList;
    }
    public List<ComplexPolygon?> Transform(IReadOnlyList<ComplexPolygon?> polygons)
    {
        var outList = new List<ComplexPolygon?>(polygons.Count);
        for (int pi = 0; pi < polygons.Count; pi++)
        {
            var poly = polygons[pi];
            // A null or ring-less input gives a null entry, so output indices stay aligned with
            // input indices.
            if (poly is null || poly.Rings.Count == 0)
            {
                outList.Add(null);
                continue;
            }
            // If the transformed rings cannot form a complex polygon, a null is stored in that
            // slot rather than dropping it.
            if (ComplexPolygon.TryCreateComplexPolygon(Transform(poly.Rings), out var cPoly))
                outList.Add(cPoly);
            else
                outList.Add(null);
        }
        return outList;
    }

    public List<Polygon> Transform(IReadOnlyList<Polygon?> polygons)
    {
        var outList = new List<Polygon>(polygons.Count);
        for (int pi = 0; pi < polygons.Count; pi++)
            outList.Add(Polygon.CreateWithBuffer(Transform(polygons[pi]!.Points, _ct)));
        return outList;
    }

    private CoordinateTransformation GetReverseTransform()
    {
        // Built once, from destination to source, and cached for later calls.
        _reverseCt ??= new CoordinateTransformation(_destSR, _srcSR);
        return _reverseCt;
    }
    private static List<Point> Transform(IList<Point> points, CoordinateTransformation ct)
    {
        double[] x = new double[points.Count];
        double[] y = new double[points.Count];
        for (int i = 0; i < points.Count; i++)
        {
            var pt = points[i];
            x[i] = pt.X; y[i] = pt.Y;
        }
        // Converts the x and y arrays in place; with no z array passed, only 2D coordinates are
        // converted.
        ct.TransformPoints(x.Length, x, y, null);
        var outList = new List<Point>(points.Count);
        for (int i = 0; i < points.Count; i++)
            outList.Add(new Point(x[i], y[i]));
        return outList;
    }

    /// <summary>
    /// Does the same batch conversion as the IList overload, for inputs typed as IArray.
    /// </summary>
    private static List<Point> Transform(Utility.DataStructures.IArray<Point> points, CoordinateTransformation ct)
    {
        double[] x = new double[points.Count];
        double[] y = new double[points.Count];
        for (int i = 0; i < points.Count; i++)
        {
            var pt = points[i];
            x[i] = pt.X; y[i] = pt.Y;
        }
        ct.TransformPoints(x.Length, x, y, null);
        var outList = new List<Point>(points.Count);
        for (int i = 0; i < points.Count; i++)
            outList.Add(new Point(x[i], y[i]));
        return outList;
    }

    public void Dispose()
    {
        _ct.Dispose();
        _reverseCt?.Dispose();
    }
}
