using Geospatial.Rasters;
using Geospatial.Vectors;
using Geospatial.Vectors.Polylines;
using Geospatial.Vectors.Rasterizers;
using Utility.Memory;

namespace Geospatial.Rendering.Systems.Rendering;

/// <summary>
/// Draws polylines into a tile's raster: thin pens use per-segment rasterizing, wider pens are
/// drawn as filled quads.
/// </summary>
public class CPUPolylineRenderer : IPolylineRenderer
{
    /// <summary>
    /// Shared, reusable four-corner polygons and rasterizers avoid an allocation on each render.
    /// </summary>
    private static Pool<Polygon> scratchSpacePolygons =
        new Pool<Polygon>(() => new Polygon(new Point[4]));

    private static Pool<PolygonRasterizer> scratchSpaceRasterizers =
        new Pool<PolygonRasterizer>(() => PolygonRasterizer.MakeUninitializedPolygonRasterizer());

    /// <summary>
    /// Segments that do not overlap the extent are skipped. Returns whether any cell was written.
    /// </summary>
    public static bool Render_Internal(in Segment seg, Extent ext, double distance, Polygon pgon, PolygonRasterizer rasterizer, Memory<int> clrBuf, int clr)
    {
        Segment overlapSeg = seg;
        if(!ext.Overlaps(ref overlapSeg))
        {
            return false;
        }

        // Offsetting both ways by half the width gives a quad of the full pen width around the
        // segment.
        Segment segA = seg.Offset(distance);
        Segment segB = seg.Offset(-distance);

        pgon[0] = segA.A;
        pgon[1] = segA.B;
        pgon[2] = segB.B;
        pgon[3] = segB.A;

        return rasterizer.Rasterize(pgon, (clrBuf, clr), static (index, payload) =>
        {
            payload.clrBuf.Span[index] = payload.clr;
        });
    }

    public bool Render<T,K>(PlotRequest request, K model, Func<int, K, Polyline> getPolyline, IList<FeatureSegmentSubset> candidates, VectorSymbology symbology)
        where T : Polyline
    {
        //If the symbology says to draw a single-width line, just do it in a brute-force manner.
        if (symbology.PenWidth <= 1)
        {
            return RenderSegments(request, getPolyline, model, candidates, symbology.PenColor.ToARGB());
        }

        int requestBufferSize = request.RasterQuery.CellCount;
        using var clrBufferOwner = SharedMemoryPool<int>.Rent(requestBufferSize, out Memory<int> clrBuf);
            bool write = false;

            int pgonClr = symbology.PenColor.ToARGB();

            //Get all our free scratch space.
            PoolHandle<Polygon> pgonDef = scratchSpacePolygons.Acquire();
            PoolHandle<PolygonRasterizer> rasterizer = scratchSpaceRasterizers.Acquire();
            Polygon pgon = pgonDef.Data;
            PolygonRasterizer rast = rasterizer.Data;
            rast.Reset(request.RasterQuery);

            //Determine how far we're gonna spread the pen width.
            //Divide by two because we'll push it both directions at once.
            double distance = ((symbology.PenWidth * request.RasterQuery.CellSize) / 2.0);

            //Iterate the objects
            Extent ext = request.RasterQuery.Extent;
            foreach(FeatureSegmentSubset feat in candidates)
            {
                //Grab the object
                Polyline poly = getPolyline(feat.Fid, model);
                bool isPolygon = poly is Polygon;

                //Iterate the line segments
                FastSegmentIterator fsi = new(poly, false);
                foreach(Range1D range in feat.Ranges)
                {
                    // A polygon range ending at the open count also takes in the wrapping segment
                    // from the last vertex back to the first.
                    bool closed = (isPolygon && range.End == fsi.CountWhenOpen);
                    int limit = closed ? (range.End - 1) : range.End;
                    for (int segment = range.Start; segment <= limit; segment += 1)
                    {
                        write |= Render_Internal(fsi[segment], ext, distance, pgon, rast, clrBuf, pgonClr);
                    }
                    if(closed)
                    {
                        //closing segment uses a different wrapping strategy.
                        write |= Render_Internal(fsi.GetClosingSegment(), ext, distance, pgon, rast, clrBuf, pgonClr);
                    }
                }
            }

            if (write)
            {
                // The buffer is only handed to the request when something was drawn.
                request.Splat(clrBuf);
            }

            // The scratch objects go back to their pools only on this path; an exception above
            // skips the return.
            scratchSpacePolygons.Return(pgonDef);
            scratchSpaceRasterizers.Return(rasterizer);
            return write;
    }

    /// <summary>
    /// Uses overlap rather than containment, so segments that cross the tile edge are drawn too.
    /// </summary>
    public bool RenderSegments<K>(PlotRequest request, Func<int, K, Polyline> getPolyline, K model, IList<FeatureSegmentSubset> candidates, int clr)
    {
        int requestBufferSize = request.RasterQuery.CellCount;
        using var clrBufferOwner = SharedMemoryPool<int>.Rent(requestBufferSize, out Memory<int> clrBuf);
            bool write = false;

            //Iterate the objects
            Extent ext = request.RasterQuery.Extent;
            for (int featureIndex = 0; featureIndex < candidates.Count; featureIndex++)
            {
                FeatureSegmentSubset feat = candidates[featureIndex];
                //Grab the object
                Polyline poly = getPolyline(feat.Fid, model);
                bool isPolygon = poly is Polygon;

                //Iterate the line segments
                FastSegmentIterator fsi = new(poly, false);
                for (int subsetIndex = 0; subsetIndex < feat.Ranges.Count; subsetIndex++)
                {
                    Range1D range = feat.Ranges[subsetIndex];

                    bool closed = (isPolygon && range.End == fsi.CountWhenOpen);
                    int limit = closed ? (range.End - 1) : range.End;

                    for (int segmentIndex = range.Start; segmentIndex <= limit; segmentIndex += 1)
                    {
                        //Grab the segment
                        Segment segment = fsi[segmentIndex];

                        //Render it, perhaps
                        if (ext.Overlaps(ref segment))
                        {
                            write = true;
                            RenderSegmentInContext(request, segment, clr, clrBuf);
                        }
                    }
                    if (closed)
                    {
                        //closing segment uses a different wrapping strategy.
                        Segment segment = fsi.GetClosingSegment();

                        //Render it, perhaps
                        if (ext.Overlaps(ref segment))
                        {
                            write = true;
                            RenderSegmentInContext(request, segment, clr, clrBuf);
                        }
                    }
                }
            }

        //Splat our results
        if(write)
        {
            request.Splat(clrBuf);
        }

        return write;
    }

    /// <summary>
    /// Rasterizes a single segment into the shared context of a plot request and a relevant payload.
    /// </summary>
    /// <param name="request">The <see cref="PlotRequest"/> encoding the raster size and extent.</param>
    /// <param name="segment">The <see cref="Segment"/> to rasterize.</param>
    /// <param name="clr">The color to draw the <paramref name="segment"/> with.</param>
    /// <param name="clrBuffer">The buffer into which our color data will be copied.</param>
    private void RenderSegmentInContext(PlotRequest request, in Segment segment, int clr, Memory<int> clrBuffer)
    {
        void RENDER(int idx, (Memory<int>, int) payload)
        {
            payload.Item1.Span[idx] = payload.Item2;
        }
        //Rasterize it.  If the index is valid, write it to the given buffer.
        segment.Rasterize(request.RasterQuery, (clrBuffer, clr), RENDER);
    }

    /// <summary>
    /// Draws the given segments with no extent check; the rasterizer reports whether any cell was
    /// hit.
    /// </summary>
    public bool Render(PlotRequest request, IReadOnlyList<Segment> segments, VectorSymbology symbology)
    {
        void RENDER(int idx, (Memory<int>, int) payload)
        {
            payload.Item1.Span[idx] = payload.Item2;
        }

        int requestBufferSize = request.RasterQuery.CellCount;
        bool write = false;

        int clr = symbology.PenColor.ToARGB();

        using var clrBufferOwner = SharedMemoryPool<int>.Rent(requestBufferSize, out Memory<int> clrBuf);

            (Memory<int>, int) payload = (clrBuf, clr);

            foreach (Segment segment in segments)
            {
                //Rasterize it.  If the index is valid, write it to the given buffer.
                write |= segment.Rasterize(request.RasterQuery, payload, RENDER);
            }

            if (write)
            {
                request.Splat(clrBuf);
                return true;
            }
        
        return write;
    }
}
