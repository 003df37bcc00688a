/*
 * Holds an ordered list of polygons behind the IList interface and calls OnListChanged on each
 * mutation, passing removed polygons when there are any. Segments is a read-only view that joins
 * every polygon's segments in list order without copying them. CreateSegmentSpatialIndex indexes
 * those segments by (polygon position, segment position). Area and extent are recomputed from the
 * polygons on each call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.DataStructures;

namespace Geospatial.Vectors
{
    public partial class PolygonCollection : IList<Polygon>, IPolygonCollection
    {
        private List<Polygon> _polygonCollection;

        public Polygon this[int index]
        {
            get => _polygonCollection[index]; 
            // The replaced polygon is captured before the write so it can be passed to
            // OnListChanged.
            set { var old = _polygonCollection[index]; _polygonCollection[index] = value; OnListChanged(old); }
        }

        public int Count => _polygonCollection.Count;

        /// <summary>
        /// Assigned once in Init; the view wraps this collection rather than a snapshot, so it sees
        /// later adds and removes without being rebuilt.
        /// </summary>
        public IReadOnlyList<Segment> Segments { get; private set; }

        public bool IsReadOnly => false;

        public PolygonCollection()
        {
            _polygonCollection = new List<Polygon>();
            Init();
        }

        public PolygonCollection(IList<Polygon> polygons)
        {
            // ToList copies the caller's list, so later changes to that list do not reach this
            // collection.
            _polygonCollection = polygons.ToList();
            Init();
        }

        private void Init()
        {
            Segments = new VirtualSegmentCollection(this);
        }

        public SpatialIndex<Tuple<int, int>> CreateSegmentSpatialIndex()
        {
            // An empty collection returns the default index instead of one built over an empty
            // extent.
            if (Count == 0) { return SpatialIndex<Tuple<int, int>>.DefaultSpatialIndex();}

            var index = new SpatialIndex<Tuple<int, int>>(ComputeExtent(), 4096);
            
            for (var i = 0; i < _polygonCollection.Count; i++)
            {
                var pg = _polygonCollection[i];
                for (var j= 0; j < pg.SegmentCount; j++)
                {
                    // Keys are polygon and segment positions at build time; inserting or removing
                    // polygons afterwards shifts positions, so a stored key can refer to a
                    // different segment unless the index is rebuilt.
                    index.Add(pg.Segments[j], new Tuple<int, int>(i, j));
                }
            }

            return index; 
        }

        public double ComputeArea()
        {
            return _polygonCollection.Sum(pg => pg.ComputeArea());
        }

        /// <summary>
        /// The extent for all polygons. If the collection is empty, then the return extent is
        /// Extent.EmptyExtent
        /// </summary>
        public Extent ComputeExtent()
        {
            return Extent.Union(_polygonCollection);
        }

        public void Add(Polygon item)
        {
            _polygonCollection.Add(item);
            OnListChanged();
        }

        public void Clear()
        {
            // Snapshot taken before clearing so the removed polygons can still be reported.
            var removed = _polygonCollection.ToArray();
            _polygonCollection.Clear();
            OnListChanged(removed);
        }

        public bool Contains(Polygon item)
        {
            return _polygonCollection.Contains(item);
        }

        public void CopyTo(Polygon[] array, int arrayIndex)
        {
            _polygonCollection.CopyTo(array, arrayIndex);
        }

        public int IndexOf(Polygon item)
        {
            return _polygonCollection.IndexOf(item);
        }

        public void Insert(int index, Polygon item)
        {
            _polygonCollection.Insert(index, item);
            // Add and Insert call OnListChanged with no argument, while the removal paths pass
            // what was removed.
            OnListChanged();
        }

        public bool Remove(Polygon item)
        {
            bool removed = _polygonCollection.Remove(item);
            if (removed) OnListChanged(item);
            return removed;
        }

        public void RemoveAt(int index)
        {
            var old = _polygonCollection[index];
            _polygonCollection.RemoveAt(index);
            OnListChanged(old);
        }

        public void Translate(double x, double y)
        {
            foreach (var pg in this)
            {
                pg.Translate(x ,y);
            }
        }

        public IEnumerator<Polygon> GetEnumerator()
        {
            return _polygonCollection.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return _polygonCollection.GetEnumerator();
        }

        /// <summary>
        /// Class is not thread safe. As an example, you will get index out of range exceptions if the
        /// underlyingg collections change.
        /// </summary>
        public class VirtualSegmentCollection : IReadOnlyList<Segment>
        {
            private IList<Polygon> _inputs;

            public int Count
            {
                get
                {
                    // Recomputed on every access by summing each polygon's SegmentCount.
                    return _inputs.Sum(a => a.SegmentCount);
                }
            }

            public Segment this[int index]
            {
                get
                {
                    // Keeps a running total of segments seen; the first polygon whose cumulative
                    // end exceeds index holds it, at offset index - total. Example: with polygons
                    // of 4 and 3 segments and index 5, the first ends at 4, so total becomes 4;
                    // the second ends at 7 > 5, which gives its segment 1.
                    int total = 0;
                    int inputCount = Count;
                    for (int i = 0; i < inputCount; i++)
                    {
                        var input = _inputs[i];
                        int inputSegCount = input.SegmentCount;
                        int inputMax = total + inputSegCount;
                        if (inputMax > index)
                        {
                            return input.Segments[index - total];
                        }
                        else
                        {
                            total = inputMax;
                        }
                    }

                    throw new System.ArgumentOutOfRangeException();
                }
            }
            public VirtualSegmentCollection(IList<Polygon> inputs)
            {
                // A null list is rejected here, so the other members can read _inputs without
                // checking it.
                _inputs = inputs ?? throw new ArgumentNullException("inputs");
            }

            public System.Collections.Generic.IEnumerator<Segment> GetEnumerator()
            {
                return GetEnumerator_Internal();
            }

            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
                return GetEnumerator_Internal();
            }

            private IEnumerator<Segment> GetEnumerator_Internal()
            {
                // Yields lazily in polygon order, then segment order, which matches the indexer's
                // numbering.
                foreach (var pg in _inputs)
                {
                    foreach (var seg in pg.Segments)
                    {
                        yield return seg;
                    }
                }
            }
        }
    }
}
