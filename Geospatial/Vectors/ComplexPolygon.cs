/*
 * Holds a polygon with holes as a flat list of rings, built either empty or from a validated
 * nesting tree of PolygonContainer nodes. IsValidComplexPolygon sorts the input rings by absolute
 * area, rejects them if any intersect, places each ring under the smallest larger ring whose
 * triangulation contains all its points, and then checks that nested area signs alternate.
 * TryCreateComplexPolygon wraps that check and flattens the resulting tree into the ring list. The
 * point view, the spatial index, the area and Translate all read that one ring list, while the
 * extent comes only from the outer ring node.
 */
using Geospatial.DataStructures;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;
using Utility.Progress;

namespace Geospatial.Vectors
{

    public class ComplexPolygon
    {
        /// <summary>
        /// Flat list of rings; its order fixes the ring index used in CreateSegmentSpatialIndex
        /// keys and the order in which Points returns points.
        /// </summary>
        private readonly List< Polygon >               _polygonCollection;

        public int                           RingCount      => _polygonCollection.Count;
        public IReadOnlyList< Segment >      Segments       { get; private set; }
        public int                           SegmentCount   => Segments.Count;
        public bool                          IsValid        { get; private set; }
        /// <summary>
        /// Root of the nesting tree; it stays null after the parameterless constructor, and
        /// ComputeExtent then returns Extent.NullExtent.
        /// </summary>
        public PolygonContainer              OuterRing      { get; private set; }
        public IReadOnlyList< Polygon >      Rings          => _polygonCollection.AsReadOnly();
        public IReadOnlyList< Point >        Points         { get; private set; }

        public ComplexPolygon()
        {
            _polygonCollection          = new List< Polygon >();
            Init();
        }

        public ComplexPolygon( PolygonContainer rootNode )
        {
            OuterRing                   = rootNode;
            // Rings come from the tree, so the list order follows RecurseGetAllPolygons rather
            // than the caller's input order.
            _polygonCollection          = rootNode.RecurseGetAllPolygons();
            Init();
        }

        private void Init()
        {
            Segments                    = new PolygonCollection.VirtualSegmentCollection( _polygonCollection );
            // The point view keeps a reference to this object and reads Rings on each access, so
            // it reflects rings added later by AddWithoutValidation.
            Points                      = new ComplexPolygonPointEnumerator( this );
            // Set unconditionally; no check of the rings is made here.
            IsValid                     = true;
        }

        public bool TryAddRevalidate( Polygon pgon )
        {
            return false;
        }

        /// <summary>
        /// This shouldn't be used publicly, but is available for debugging purposes if someone needs
        /// to know exactly which polygon breaks the rules for whatever reason.
        /// </summary>
        public void AddWithoutValidation( Polygon pgon )
        { _polygonCollection.Add( pgon ); }

        /// <summary>
        /// Each segment is stored under a (ring index, segment index within that ring) key, so a
        /// hit can be traced back to Rings[ring].Segments[segment]. The index bounds come from
        /// ComputeExtent, which is the outer ring's extent.
        /// </summary>
        public SpatialIndex< Tuple< int, int > > CreateSegmentSpatialIndex()
        {
            // With no rings a default index is returned and ComputeExtent is never called.
            if( RingCount == 0 )
            {   return SpatialIndex< Tuple< int, int > >.DefaultSpatialIndex();    }
            var ext   = ComputeExtent();
            var retVal = new SpatialIndex< Tuple< int, int > >( ext, 4096 );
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
        /// Retrieves the unsigned area of all polygons within. Since ComplexPolygon
        /// enforces that inner rings have the opposite sign of the outer ring, this
        /// automatically subtracts the unsigned area of the inner from the unsigned
        /// area of the outer ring via addition.
        /// </summary>
        public double ComputeArea()
        {
            return _polygonCollection.Sum( pg => pg.ComputeArea() );
        }

        /// <summary>
        /// Computes the extent of all polygons within (this equals the extent of
        /// the outermost ring, which is the largest ring).
        /// </summary>
        public Extent ComputeExtent()
        {
            // Without an outer ring node, as after the parameterless constructor, the result is
            // Extent.NullExtent even if rings were added.
            return OuterRing?.Polygon.Extent ?? Extent.NullExtent;
        }

        public Extent Extent => ComputeExtent();

        #region -------------- Static Methods --------------
        /// <summary>
        /// Returns true with a new ComplexPolygon built from the validated tree; on failure poly is
        /// null and any reason has been sent to the reporter.
        /// </summary>
        public static bool TryCreateComplexPolygon( IList< Polygon > polygons, out ComplexPolygon poly, ProgressReporter reporter = null )
        {
            // A null reporter is replaced by ProgressReporter.None() so the validation calls need
            // no null checks.
            reporter = reporter ?? ProgressReporter.None();
            if( IsValidComplexPolygon( polygons, out PolygonContainer rootNode, reporter ) )
            {
                poly = new ComplexPolygon( rootNode );
                return true;
            }
            poly = null;
            return false;
        }

        public static bool IsValidComplexPolygon( IList< Polygon > polygons, out PolygonContainer rootNode, ProgressReporter reporter = null )
        {
            reporter       = reporter ?? ProgressReporter.None();
            //  0) We need at least one polygon
            if( polygons.IsNullOrEmpty() )
            {
                reporter.ReportError( "No polygon inputs" );
                rootNode   = null;
                return false;
            }
            //  1) List containing only one polygon is automatically valid
            else if( polygons.Count == 1 )
            {
                rootNode   = new PolygonContainer( polygons.First() );
                // A single ring needs no nesting checks but must have strictly positive area; zero
                // or negative area returns false without reporting an error, while rootNode is
                // still set.
                return polygons[0].Area > 0.0;
            }
            //  2) no two polygons can overlap one another
            else if( PolylineCollection.GetAllIntersections( polygons ).Count > 0 )
            {
                reporter.ReportError( "Input polygons intersect" );
                rootNode   = null;
                return false;
            }

            // Sorting by absolute area, largest first, puts every possible enclosing ring before
            // the rings it could contain; the first entry becomes the root.
            var pgList     = polygons.OrderByDescending( p => Math.Abs( p.Area ) ).ToList();

            //  3) ensure the root polygon has positive area (this is an overly-strict restriction,
            //  but it's built in such a way that restriction is easily relaxed should the need arise)
            var dict       = new Dictionary< Polygon, PolygonContainer >();
            Polygon root   = pgList.First();
            rootNode       = new PolygonContainer( root );
            dict[ root ]   = rootNode;
            // Only a negative root is rejected, and no error is reported; a zero-area root passes
            // this check.
            if( root.Area < 0.0 )
            {
                return false;
            }

            // Triangulations are cached by position in pgList and computed only the first time a
            // ring is tested as a container.
            var tinList    = new Tin[ polygons.Count ];
            for( int i = 1; i < pgList.Count; i++ )
            {
                var currPoly       = pgList[i];
                var node           = new PolygonContainer( currPoly );
                dict[ currPoly ]   = node;

                //  4) Every smaller ring must be within a larger one 
                bool wasContainedIn = false;

                // Scans from the next larger ring toward the largest, so the first container found
                // is the smallest ring holding every point of currPoly, and it becomes the parent.
                // Example: with rings of area 100, 40 and 5, where the 5 lies inside the 40, the 5
                // is attached to the 40, not to the root.
                for( int j = i - 1; j >= 0; j-- )
                {
                    var bigger = pgList[ j ];
                    var tin    = tinList[ j ];
                    if( tin == null )
                    {
                        tin        = bigger.ComputeTin();
                        tinList[j] = tin;
                    }

                    if( tin.ContainsAll( currPoly.Points ) )
                    {
                        wasContainedIn = true;
                        dict[ bigger ].Children.Add( node );
                        break;
                    }
                }

                if( !wasContainedIn )
                {
                    reporter.ReportError( "Polygon was outside the larger ring" );
                    return false;
                }
            }

            // The loop above checks only containment; this final pass over the tree rejects
            // nestings whose area signs do not alternate.
            if( !rootNode.RecurseEnsureAreaInverts() )
            {
                reporter.ReportError( "Nested polygons have same area sign (positive ring within positive ring, for example)" );
                return false;
            }
            return true;
        }
        #endregion

        /// <summary>
        /// Shifts every ring in place by (x, y).
        /// </summary>
        public void Translate(double x, double y)
        {
            foreach( var polygon in _polygonCollection )
            {   polygon.Translate( x, y );   }
        }

        #region -------------- class ComplexPolygonPointEnumerator --------------
        /// <summary>
        /// Read-only view that presents the points of all rings as one sequence, ring after ring,
        /// without copying them.
        /// </summary>
        protected class ComplexPolygonPointEnumerator : IReadOnlyList< Point >
        {
            private readonly ComplexPolygon   _poly;

            public Point this[ int index ]
            {
                get
                {
                    // Walks the rings, adding up point counts until index falls inside the current
                    // ring. Example: rings of 4 and 5 points, index 6: after ring 0 totalOffset is
                    // 4, after ring 1 it is 9 and 6 < 9, so ring 1's point 5 - (9 - 6) = 2 is
                    // returned.
                    int totalOffset = 0;
                    for( int i = 0; i < _poly.RingCount; i++ )
                    {
                        var ring = _poly.Rings[ i ];
                        int cnt  = ring.PointCount;
                        totalOffset += cnt;
                        if( index < totalOffset )
                        {   return ring.Points[ cnt - ( totalOffset - index ) ];    }
                    }
                    // Reached when index is at or past the total point count.
                    throw new ArgumentOutOfRangeException();
                }
            }

            /// <summary>
            /// Recomputed on every read by summing the ring point counts.
            /// </summary>
            public int Count
            {   get { return _poly.Rings.Sum( r => r.PointCount ); }    }

            public ComplexPolygonPointEnumerator( ComplexPolygon poly )
            { _poly = poly; }

            public IEnumerator< Point > GetEnumerator()
            { return GetEnumeratorInternal(); }

            IEnumerator IEnumerable.GetEnumerator()
            { return GetEnumeratorInternal(); }

            private IEnumerator< Point > GetEnumeratorInternal()
            {
                foreach( var pgon in _poly.Rings )
                {
                    for( int i = 0; i < pgon.PointCount; i++ )
                    {	yield return pgon.Points[ i ];	}
                }
            }
        }
        #endregion
    }
}
