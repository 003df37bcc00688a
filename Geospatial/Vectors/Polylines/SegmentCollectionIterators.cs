using System;
using System.Runtime.CompilerServices;

namespace Geospatial.Vectors.Polylines;

/// <summary>
/// Fold helpers: each passes every segment and the running state to a delegate and returns the
/// final state.
/// </summary>
public static class SegmentCollectionIterators
{
    /// <summary>
    /// Iterate polyline points, making sure all segments are visited.
    /// How the polyline points within a 'polygon' derived Polyline is
    /// an architectual/structural detial of how the Polyline type works
    /// and how the polygon is built and maintained (the closing segment is
    /// handled a a structure as well (assumed as a closed polygon).
    /// </summary>
    /// <typeparam name="T">Payload type</typeparam>
    /// <param name="gonext">Action to invoke for each segment on the polyline</param>
    /// <param name="pl">Polyline instance</param>
    /// <param name="initState">State of the pipeline</param>
    /// <returns>Payload of the iteration</returns>
    public static T Injectable<T>(this Func<Segment, T, T> gonext, Polyline pl, T initState)
    {
        //Handling these as opposing spans allow for SIMD to be injected differently
        //and may further influence the number of options the compiler thinks it has
        //available in light of a given dynamic definition (given the spans are spliced earlier, the fetching logic is
        //eliminated)

        var mem = pl.GetPointBufferUnsafe();

        var span = mem.Span;
        var isPoly = pl is Polygon;

        // For a polygon, the in-place loop stops one point short and the closing segment is added
        // after it. So 5 points give segments 0–3 and then (p4, p0), 5 calls in all; an open line
        // of 5 points gives 4.
        var count = pl.PointCount - 1;


        T payload = initState;


        for (var d = 0; d < count; d++)
        {
            // Points d and d+1 are read as a segment without copying them.
            ref var aSeg = ref Unsafe.As<Point, Segment>(ref span[d]);

            payload = gonext(aSeg, payload);
        }


        if (isPoly)
        {
            //Last Segment
            var aSeg = new Segment(span[^1], span[0]);
            payload = gonext(aSeg, payload);
        }

        return payload;
    }

    public static T InjectableWithContinue<T>(this Func<Segment, T, (T, bool)> gonext, Polyline pl, T initState)
    {
        //Handling these as opposing spans allow for SIMD to be injected differently
        //and may further influence the number of options the compiler thinks it has
        //available in light of a given dynamic definition (given the spans are spliced earlier, the fetching logic is
        //eliminated)

        var mem = pl.GetPointBufferUnsafe();

        var span = mem.Span;
        // Each step reads points d and d+1 in place; a polygon's last step joins its last point to the first.
        int count = pl.SegmentCount;

        T payload = initState;

        for (var d = 0; d < count; d++)
        {
            var aSeg = d < pl.PointCount - 1 ? Unsafe.As<Point, Segment>(ref span[d]) : new Segment(span[d], span[0]);

            (T g, bool shouldContinue) = gonext(aSeg, payload);

            // Returning false stops the walk, and the state from that call is the result.
            if (!shouldContinue)
                return g;

            payload = g;
        }

        return payload;
    }


    /// <summary>
    /// Same as above, with the model passed unchanged to every call.
    /// </summary>
    public static T InjectableWithContinue<T, K>(this Func<Segment, T, K, (T, bool)> gonext, Polyline pl, K model,
        T initState)
    {
        //Handling these as opposing spans allow for SIMD to be injected differently
        //and may further influence the number of options the compiler thinks it has
        //available in light of a given dynamic definition (given the spans are spliced earlier, the fetching logic is
        //eliminated)

        var mem = pl.GetPointBufferUnsafe();

        var span = mem.Span;
        int count = pl.SegmentCount;

        T payload = initState;

        for (var d = 0; d < count; d++)
        {
            var aSeg = d < pl.PointCount - 1 ? Unsafe.As<Point, Segment>(ref span[d]) : new Segment(span[d], span[0]);

            (T g, bool shouldContinue) = gonext(aSeg, payload, model);

            if (!shouldContinue)
                return g;

            payload = g;
        }

        return payload;
    }


    public static T InjectableWithContinuePreSpanned<T, K>(this Func<Segment, T, K, (T, bool)> gonext,
        Span<Point> ptSpan, K model, T initState)
    {
        //Handling these as opposing spans allow for SIMD to be injected differently
        //and may further influence the number of options the compiler thinks it has
        //available in light of a given dynamic definition (given the spans are spliced earlier, the fetching logic is
        //eliminated)

        int count = ptSpan.Length - 1;

        T payload = initState;

        // The count is one less than the span length; step d reads points d and d+1.
        for (var d = 0; d < count; d++)
        {
            ref var aSeg = ref Unsafe.As<Point, Segment>(ref ptSpan[d]);

            (T g, bool shouldContinue) = gonext(aSeg, payload, model);

            if (!shouldContinue)
                return g;

            payload = g;
        }

        return payload;
    }
}
