using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Geospatial.Vectors
{
    public static class ListSpanExtensions
    {
        extension<T>(T[] array)
        {
            /// <summary>
            /// The array viewed in place as a span, so code written for Memory-held tile data
            /// reads array-held data the same way.
            /// </summary>
            public Span<T> Span => array;
        }

        extension(IList<int> list)
        {
            /// <summary>
            /// The indices as a span, as the cell and face-point face lists are read in the
            /// Memory-based mesh code. Arrays and lists are viewed in place; any other list is
            /// copied, so writes then do not reach it.
            /// </summary>
            public Span<int> Span => list switch
            {
                null => Span<int>.Empty,
                int[] array => array,
                List<int> l => CollectionsMarshal.AsSpan(l),
                _ => list.ToArray(),
            };

            /// <summary>The number of indices, as the Memory-based mesh code reads it.</summary>
            public int Length => list.Count;
        }
    }
}
