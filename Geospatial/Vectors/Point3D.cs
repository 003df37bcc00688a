/*
 * Presents a PointCollection's 2D points and optional Z and M arrays as sequences of Point3D or
 * Point4D values. Nothing is stored: each index or enumeration step builds a new value from the
 * underlying collection, and a missing Z or M array is replaced by the collection's fill value.
 * The 3D view also writes back through its indexer.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Geospatial.DataStructures;
using Utility.DataStructures;

namespace Geospatial.Vectors
{

    /// <summary>
    /// Wraps a single PointCollection, so edits made through the wrapper and edits made directly on
    /// the collection are visible to each other.
    /// </summary>
    public class VirtualPoint3DCollection : IReadOnlyList<Point3D>, IArray< Point3D >
    {
        private readonly PointCollection _points;

        public int Count
        { get { return _points.Count; } }

        public Point3D this[ int index ]
        {
            get
            {
                // Without a Z array every point reports ZFillValue as its Z.
                if( _points.HasZ )
                { return new Point3D( _points[ index ], _points.Z[ index ] ); }
                else
                { return new Point3D( _points[ index ], _points.ZFillValue ); }
            }
            set
            {
                // The 2D part is always written; Z is stored only when the collection has a Z
                // array, otherwise value.Z is dropped.
                _points[ index ] = value.AsPoint2D();
                if( _points.HasZ )
                { _points.Z[ index ] = value.Z; }
            }
        }

        public VirtualPoint3DCollection( PointCollection pts )
        {	_points = pts ?? throw new ArgumentNullException( "pts" );	}

        public IEnumerator< Point3D > GetEnumerator()
        { return GetEnumerator_Internal(); }

        IEnumerator IEnumerable.GetEnumerator()
        { return GetEnumerator_Internal(); }

        private IEnumerator< Point3D > GetEnumerator_Internal()
        {
            // An empty collection ends the sequence before HasZ is checked.
            if( _points.Count == 0 )
                yield break;

            // HasZ is tested once, outside the loop, so each loop either reads Z directly or
            // reuses a single fill value.
            if( _points.HasZ )
            {
                for( int i = 0; i < _points.Count; i++ )
                { yield return new Point3D( _points[ i ], _points.Z[ i ] ); }
            }
            else
            {
                var fill = _points.ZFillValue;
                for( int i = 0; i < _points.Count; i++ )
                { yield return new Point3D( _points[ i ], fill ); }
            }
        }

        public Point3D First() { throw new NotImplementedException(); }
        public Point3D Last() { throw new NotImplementedException(); }
        public List< Point3D > ToList() { throw new NotImplementedException(); }

        public IList< Point3D > BackingBuffer
        {   get { throw new NotImplementedException(); }   }
    }


    /// <summary>
    /// Same approach as the 3D view, with Z and M each taken from their own array or from their
    /// fill value; this view has no setter.
    /// </summary>
    public class VirtualPoint4DCollection : IReadOnlyList< Point4D >
    {
        private PointCollection _points;

        public int Count
        {   get { return _points.Count; }    }

        public Point4D this[ int index ]
        {
            get
            {
                // The four branches cover every combination of Z and M arrays present or absent.
                // Example: HasZ true and HasM false gives Z from Z[index] and M as MFillValue.
                if( _points.HasZ && _points.HasM )
                {	return new Point4D( _points[ index ], _points.Z[ index ], _points.M[ index ] );    }
                else if( _points.HasZ )
                {	return new Point4D( _points[ index ], _points.Z[ index ], _points.MFillValue );    }
                else if( _points.HasM )
                {	return new Point4D( _points[ index ], _points.ZFillValue, _points.M[ index ] );    }
                else
                {	return new Point4D( _points[ index ], _points.ZFillValue, _points.MFillValue );    }
            }
        }

        public VirtualPoint4DCollection( PointCollection pts )
        {	_points = pts ?? throw new ArgumentNullException( "pts" );	}

        public IEnumerator< Point4D > GetEnumerator()
        { return GetEnumerator_Internal(); }

        IEnumerator IEnumerable.GetEnumerator()
        { return GetEnumerator_Internal(); }

        private IEnumerator< Point4D > GetEnumerator_Internal()
        {
            if( _points.Count == 0 )
                yield break;

            // Same four cases as the indexer, chosen once before looping so each fill value is
            // read only once.
            if( _points.HasZ && _points.HasM )
            {
                for( int i = 0; i < _points.Count; i++ )
                { yield return new Point4D( _points[ i ], _points.Z[ i ], _points.M[ i ] ); }
            }
            else if( _points.HasZ )
            {
                var mFill = _points.MFillValue;
                for( int i = 0; i < _points.Count; i++ )
                { yield return new Point4D( _points[ i ], _points.Z[ i ], mFill ); }
            }
            else if( _points.HasM )
            {
                var zFill = _points.ZFillValue;
                for( int i = 0; i < _points.Count; i++ )
                { yield return new Point4D( _points[ i ], zFill, _points.M[ i ] ); }
            }
            else
            {
                var zFill = _points.ZFillValue;
                var mFill = _points.MFillValue;
                for( int i = 0; i < _points.Count; i++ )
                { yield return new Point4D( _points[ i ], zFill, mFill ); }
            }
        }
    }
}
