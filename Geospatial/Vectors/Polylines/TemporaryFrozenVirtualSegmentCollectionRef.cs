using System;
using System.Runtime.CompilerServices;


namespace Geospatial.Vectors.Polylines
{
    /// <summary>
    /// A runnable ref struct that allows clients to iterate over a Polyline instance
    /// as a contigous collection of segments without constructing actual Segment(s).
    /// </summary>
    public ref struct TemporaryFrozenVirtualSegmentCollectionRef
    {
        /// <summary>
        /// Aliases the polyline's point buffer. As a ref struct it lives only on the stack and
        /// cannot outlive the method that made it.
        /// </summary>
        private Span<Point> _backingSpan;
        public readonly bool ConnectsEndToStart;

        public int Count => _backingSpan.Length - 1;


        /// <summary>
        /// Very, very important that you consume this segment within a tight loop and
        /// do not expect to do anything with it like move the pointer around
        /// too expensive for most situations to move the data into something else
        /// </summary>
        /// <param name="index">Segment index</param>
        public ref Segment this[int index] {
            get
            {
                // Points index and index+1 are read as one Segment in place; no Segment is
                // constructed.
                return ref Unsafe.As<Point, Segment>(ref _backingSpan[index]);
            }

        }

        public TemporaryFrozenVirtualSegmentCollectionRef(Polyline pline)
        {
            if (pline == null) throw new ArgumentNullException(nameof(pline));

            this._backingSpan = pline.GetPointBufferUnsafe().Span;
            this.ConnectsEndToStart = pline is Polygon;
        }

    }
}
