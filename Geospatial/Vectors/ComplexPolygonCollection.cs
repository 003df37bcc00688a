/*
 * Holds a list of independent ComplexPolygon objects and exposes them as one collection, with
 * combined segment, area, extent and spatial-index queries. The combined segment view and the
 * index both read the same list in order, so a polygon's position in the list fixes where its
 * segments appear. Items can be added, replaced, cleared and enumerated; the constructor copies
 * the caller's list.
 */
using Geospatial.DataStructures;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Utility.Progress;

namespace Geospatial.Vectors
{

    public class ComplexPolygonCollection : IList< ComplexPolygon >
    {
        /// <summary>
        /// Backing list; its order gives the polygon index used in spatial index keys and the order
        /// of the combined segments.
        /// </summary>
        private readonly List< ComplexPolygon >        _polygonCollection;

        /// <summary>
        /// Guaranteed to be readonly and the same size as the collection
        /// </summary>
        public IReadOnlyList< ComplexPolygon >         Polygons      => _polygonCollection.AsReadOnly();
        public ComplexPolygon this[ int index ]        { get { return _polygonCollection[index]; } set { _polygonCollection[index] = value; } }
        public int                                     Count         => _polygonCollection.Count;
        public IReadOnlyList< Segment >        Segments      { get; private set; }
        public bool                            IsReadOnly    => false;

        public ComplexPolygonCollection()
        {
            _polygonCollection          = new List< ComplexPolygon >();
            Init();
        }

        public ComplexPolygonCollection( IList< ComplexPolygon > polygons )
        {
            // ToList copies the input, so later changes to the caller's list do not reach this
            // collection.
            _polygonCollection          = polygons.ToList();
            Init();
        }

        private void Init()
        {
            // The segment view is given this collection rather than a snapshot, so it sees
            // polygons added or replaced afterwards.
            Segments                    = new VirtualSegmentCollection( this );
        }

        /// <summary>
        /// Keys are (polygon index in this collection, segment index within that polygon's
        /// Segments); the index bounds are the union of all member extents.
        /// </summary>
        public SpatialIndex< Tuple< int, int > > CreateSegmentSpatialIndex()
        {
            if( Count == 0 )
            {   return SpatialIndex< Tuple< int, int > >.DefaultSpatialIndex();    }
            var ext     = ComputeExtent();
            var retVal  = new SpatialIndex< Tuple< int, int > >( ext, 4096 );
            for( int pg_i = 0; pg_i < _polygonCollection.Count; pg_i++ )
            {
                var pg = _polygonCollection[ pg_i ];
                for( int ptIndex = 0; ptIndex < pg.SegmentCount; ptIndex++ )
                {
                    var seg = pg.Segments[ ptIndex ];
                    retVal.Add( seg, new Tuple< int, int >( pg_i, ptIndex ) );
                }
            }
            return retVal;
        }

        /// <summary>
        /// Retrieves the unsigned area of all polygons within.
        /// No subtraction is made for internal rings on the assumption that the
        /// each input contains all necessary boundary rules.
        /// </summary>
        public double ComputeArea()
        {
            return _polygonCollection.Sum( pg => pg.ComputeArea() );
        }

        /// <summary>
        /// Computes the union of the extents of all polygons within.
        /// </summary>
        public Extent ComputeExtent()
        {
            // Union of each member's extent, which for a ComplexPolygon is the extent of its outer
            // ring.
            return Extent.Union( _polygonCollection.Select( pc => pc.ComputeExtent() ) );
        }

        #region -------------- IList --------------
        public void Add( ComplexPolygon item )
        { _polygonCollection.Add( item ); }

        public void Clear()
        { _polygonCollection.Clear(); }

        public bool Contains( ComplexPolygon item )
        { return _polygonCollection.Contains( item ); }

        public void CopyTo( ComplexPolygon[] array, int arrayIndex )
        { throw new NotImplementedException(); }

        public int IndexOf( ComplexPolygon item )
        { throw new NotImplementedException(); }

        public void Insert( int index, ComplexPolygon item )
        { throw new NotImplementedException(); }

        public bool Remove( ComplexPolygon item )
        { throw new NotImplementedException(); }

        public void RemoveAt( int index )
        { throw new NotImplementedException(); }

        /// <summary>
        /// Moves every member polygon, and through it each of its rings, in place.
        /// </summary>
        public void Translate(double x, double y)
        {
            foreach( var polygon in this )
            {   polygon.Translate( x, y );   }
        }
        #endregion

        #region -------------- IEnumerable --------------
        public IEnumerator<ComplexPolygon> GetEnumerator()
        { return _polygonCollection.GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator()
        { return _polygonCollection.GetEnumerator(); }
        #endregion

        #region -------------- class VirtualSegmentCollection --------------
        /// <summary>
        /// Read-only view chaining the segments of all polygons in list order; Count and each
        /// lookup are recomputed from the inputs on every call.
        /// </summary>
        private class VirtualSegmentCollection : IReadOnlyList< Segment >
        {
            private IList< ComplexPolygon >    _inputs;

            public int           Count
            {   get {   return _inputs.Sum( a => a.SegmentCount );   }     }

            public Segment       this[ int index ]
            {
                get
                {
                    // Finds the owning polygon by accumulating segment counts. Example: polygons
                    // with 3 and 5 segments, index 4: the first gives newOffset 3, which is not
                    // above 4, so idxOffset becomes 3; the second gives 8 > 4 and returns its
                    // segment 4 - 3 = 1.
                    int idxOffset  = 0;
                    for( int i = 0, n = Count; i < n; i++ )
                    {
                        var cpoly      = _inputs[ i ];
                        int newOffset  = idxOffset + cpoly.SegmentCount;
                        if( newOffset > index )
                        {   return cpoly.Segments[ index - idxOffset ]; }
                        idxOffset      = newOffset;
                    }
                    // Reached when index is at or past the total segment count.
                    throw new ArgumentOutOfRangeException();
                }
            }

            public VirtualSegmentCollection( IList< ComplexPolygon > inputs )
            { _inputs = inputs ?? throw new ArgumentNullException( "inputs" ); }

            public IEnumerator< Segment > GetEnumerator()
            { return GetEnumerator_Internal(); }

            IEnumerator IEnumerable.GetEnumerator()
            { return GetEnumerator_Internal(); }

            /// <summary>
            /// Enumeration walks each polygon's rings and their segments directly instead of going
            /// through the polygon's own Segments view.
            /// </summary>
            private IEnumerator< Segment > GetEnumerator_Internal()
            {
                foreach( var poly in _inputs )
                {
                    foreach( var ring in poly.Rings )
                    {
                        foreach( var seg in ring.Segments )
                        { yield return seg; }
                    }
                }
            }
        }
        #endregion
    }
}
