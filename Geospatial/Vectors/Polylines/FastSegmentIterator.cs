using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;


namespace Geospatial.Vectors.Polylines;

/// <summary>
/// A runnable ref struct that allows clients to iterate over spans of points from a polyline 
/// and have them returned back as spans of segments they can use.
/// 
/// This lets clients feed in single segments at a time into tight loops, potentially exposing auto-vectorization situations 
/// where delegates might be preventing it.
/// 
/// This also allows single-level of inlining on the capture-determine actions if the loops are setup correctly.
/// </summary>
public ref struct FastSegmentIterator
{
    /// <summary>
    /// Span over the polyline's own point buffer; nothing is copied, so segments read or written
    /// here alias the points.
    /// </summary>
    private Span<Point> _backingSpan;
    public readonly bool ConnectsEndToStart;


    /// <summary>
    /// Total count of segments if the segment collections were OPEN ONLY FORM
    /// </summary>
    public int CountWhenOpen => _backingSpan.Length - 1;


    /// <summary>
    /// Total count of segments value, either CountWhenOpen OR CountWhenOpen + 1, based on if you 
    /// connect the last point to the first point (which is determined by pline being a polygon OR 'isConnectedToStart'
    /// being set to true in the constructor)
    /// 
    /// 
    /// </summary>
    public int SegmentCount => ConnectsEndToStart ? _backingSpan.Length : _backingSpan.Length - 1;


    /// <summary>
    /// Reinterprets points index and index+1 as one Segment in place, which assumes a Segment is
    /// laid out as two consecutive Points. It is valid only for index ≤ Length - 2. Adjacent
    /// segments share a point, so writing B of one moves A of the next.
    /// </summary>
    public ref Segment this[int index]
        => ref Unsafe.As<Point, Segment>(ref _backingSpan[index]);


    /// <summary>
    /// The closing segment wraps from the last point to the first, so it cannot alias the buffer
    /// and is built as a copy.
    /// </summary>
    public Segment GetClosingSegment() => new Segment(_backingSpan[^1], _backingSpan[0]);


    //Eclipse GC if used as a value object within the scope of methods (and not escaping too, I think?)
    /// <summary>
    /// When a polyline is not open, segments are going to be following index [i] and [i + 1],
    /// we will handle the closing ourselves to a minimall significant extent.
    /// </summary>
    /// <param name="pline">
    /// Polyline instance whose backing point location buffer
    /// needs to spliced out a segment buffer.
    /// 
    /// If it is found to be a polygon, the closing segments will be closed and returned.
    /// </param>
    public FastSegmentIterator(Polyline pline)
    {
        _backingSpan = pline.GetPointBufferUnsafe().Span;
        ConnectsEndToStart = pline is Polygon;
    }


    /// <summary>
    /// When a polyline is not open, segments are going to be following index [i] and [i + 1],
    /// we will handle the closing ourselves to a minimall significant extent.
    /// </summary>
    /// <param name="pline">
    /// Polyline instance whose backing point location buffer
    /// needs to spliced out a segment buffer.
    /// 
    /// If it is found to be a polygon, the closing segments will be closed and returned.
    /// </param>
    public FastSegmentIterator(Polyline pline, bool isClosed)
    {
        // Closure follows isClosed, not the polyline's type.
        _backingSpan = pline.GetPointBufferUnsafe().Span;

        ConnectsEndToStart = isClosed;
    }


    /// <summary>
    /// When a polyline is not open, segments are going to be following index [i] and [i + 1],
    /// we will handle the closing ourselves to a minimall significant extent.
    /// </summary>
    /// <param name="pline">
    /// Polyline instance whose backing point location buffer
    /// needs to spliced out a segment buffer.
    /// 
    /// If it is found to be a polygon, the closing segments will be closed and returned.
    /// </param>
    public FastSegmentIterator(List<Point> pline, bool isClosed)
    {
        // Span over the list's backing array, not a copy.
        _backingSpan = Utility.Unsafe.Unsafe.GetListBackingBuffer(pline).Span;
        ConnectsEndToStart = isClosed;
    }
}
