/*
 * Shifts points by one fixed vector held for the life of the instance. Forward methods apply the
 * vector and reverse methods apply its negation, which is why IsReversible is true. The
 * list-returning methods leave the input untouched and build new lists, while the Buffer methods
 * overwrite each element of the given list in place.
 */
using System;
using System.Collections.Generic;
using Geospatial.Vectors;

namespace Geospatial.Transformers {
    public class TranslateTransformer : ISpatialTransformer {
        private Vector _translation;
        public bool IsReversible { get { return true; } }

        public TranslateTransformer( Vector translation ) {
            _translation = translation;
        }

        public TranslateTransformer( double dx, double dy ) {
            _translation = new Vector( dx, dy );
        }

        /// <summary>
        /// Capacity is preset to the input count, and the input list itself is not modified.
        /// </summary>
        public List<Point> Transform( IList<Point> points ) {
            List<Point> retn = new List<Point>( points.Count );
            for ( int i = 0; i < points.Count; i++ ) {
                retn.Add( points[i].Translate( _translation ) );
            }

            return retn;
        }

        /// <summary>
        /// Requires a list that supports setting by index, since each point is replaced where it
        /// stands.
        /// </summary>
        public void TransformBuffer( IList<Point> points ) {
            for ( int i = 0; i < points.Count; i++ ) {
                points[i] = points[i].Translate( _translation );
            }
        }

        public List<Point> ReverseTransform( IList<Point> points ) {
            // The negated vector is rebuilt on every call rather than stored.
            Vector reverse = _translation.Negate();

            List<Point> retn = new List<Point>( points.Count );
            for ( int i = 0; i < points.Count; i++ ) {
                retn.Add( points[i].Translate( reverse ) );
            }

            return retn;
        }

        public void ReverseTransformBuffer( IList<Point> points ) {
            Vector reverse = _translation.Negate();

            for ( int i = 0; i < points.Count; i++ ) {
                points[i] = points[i].Translate( reverse );
            }
        }
    }
}
