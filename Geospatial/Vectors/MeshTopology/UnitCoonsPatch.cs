/*
 * Maps points of the unit square onto a region bounded by four side curves with a Coons patch, and
 * maps points back. PrepNodes turns each side's nodes into distances along its smooth curve, so
 * that nodes fall at equal steps of the side parameter. CoordToPoint and PointToCoord convert
 * between that parameter and positions on the curve. Forward blends the four sides, and Reverse
 * inverts Forward by a bounded numerical search.
 */
using Geospatial.Trigonometry;
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Transformers;

namespace Geospatial.Vectors.MeshTopology
{
	public class UnitCoonsPatch : CoonsBase, ISpatialTransformer
	{
		public double[] c0Nodes;
		public double[] d1Nodes;
		public double[] c1Nodes;
		public double[] d0Nodes;

		public bool IsReversible { get { return true; } }

		public UnitCoonsPatch( Polyline south, Polyline east, Polyline north, Polyline west,
				Polyline southNodes = null, Polyline eastNodes = null, Polyline northNodes = null, Polyline westNodes = null ) : base( south, east, north, west ) {
			this.c0Nodes = PrepNodes( this.c0, southNodes, false );
			this.d1Nodes = PrepNodes( this.d1, eastNodes, false );
			this.c1Nodes = PrepNodes( this.c1, northNodes, true );
			this.d0Nodes = PrepNodes( this.d0, westNodes, true );
		}

		public UnitCoonsPatch( List<PatchSide> sides ) : this( sides[0].Smooth,sides[1].Smooth,sides[2].Smooth,sides[3].Smooth,
				sides[0].Nodes, sides[1].Nodes, sides[2].Nodes, sides[3].Nodes ) { }

		/// <summary>
		/// Returns one distance along smooth per node: the first is 0, the last is the full length,
		/// and interior nodes are projected onto the curve. With no nodes the result is [0,
		/// length], which gives a plain arc-length parameter.
		/// </summary>
		public double[] PrepNodes( Polyline smooth, Polyline nodes, bool reverse ) {
			if ( nodes == null ) {
				nodes = new Polyline();
				nodes.Add( smooth.First() );
				nodes.Add( smooth.Last() );
			} else if ( reverse ) {
				nodes = nodes.Clone();
				nodes.Reverse();
			}

			double[] lengths = new double[nodes.Count];
			lengths[0] = 0;
			lengths[lengths.Length - 1] = smooth.Length;
			for ( int i = 1; i < nodes.Count - 1; i++ ) {
				PointOnPolyline pop = smooth.NearestPointOnPolyline( nodes[i] );
				lengths[i] = smooth.DistanceAlong( pop );
			}
			return lengths;
		}

		/// <summary>
		/// Each interval between neighbouring nodes gets an equal share of coord. For example, with
		/// pNodes [0, 10, 40] and coord 0.75, fIdx is 1.5, so i is 1 and pLen is 25.
		/// </summary>
		private Point CoordToPoint( Polyline p, double[] pNodes, double coord ) {
			if ( pNodes.Length == 1 ) return p.Points[0];
			double fIdx = ( pNodes.Length - 1 ) * coord;
			// The clamp keeps coord 1 inside the last interval: fIdx 2 gives i 1 and fraction 1,
			// so pLen is 40 and the array is not read past its end.
			int i = Math.Min( (int)fIdx, pNodes.Length - 2);
			fIdx -= i;
			double pLen = ((1-fIdx)*pNodes[i])+(fIdx*pNodes[i+1]);
			Point result = p.PointAtDistance( pLen ).Point;
			return result;
		}

		private double PointToCoord( Polyline p, double[] pNodes, Point point ) {
			PointOnPolyline pop = p.NearestPointOnPolyline( point );
			return PointToCoord( p, pNodes, pop );
		}

		/// <summary>
		/// Inverts CoordToPoint. With pNodes [0, 10, 40], a distance of 25 falls in the second
		/// interval at fraction 0.5, giving coord 0.75. A distance at or beyond the last node
		/// leaves coord at 1.
		/// </summary>
		private double PointToCoord( Polyline p, double[] pNodes, PointOnPolyline pop ) { 
			double coord = 1.0;
			double dist = p.DistanceAlong(pop);
			for(int i=0;i<pNodes.Length-1;i++) {
				if(dist<pNodes[i+1]) {
					double fProp = (dist-pNodes[i])/(pNodes[i+1]-pNodes[i]);
					coord = (i+fProp)/(pNodes.Length - 1);   // number of intervals = nodeCount -1
					break;
				}
			}
			return coord;
		}

		/// <summary>
		/// Adds the south/north blend and the west/east blend, then subtracts the bilinear blend of
		/// the four corners taken from the ends of c0 and c1.
		/// </summary>
		public Point Forward( Point point ) { 
			double u = point.X;
			double v = point.Y;
			Point p1 = (1-v)*CoordToPoint(c0, c0Nodes, u) + v*CoordToPoint(c1, c1Nodes, u); // Linear combination in y in [0-1]
			Point p2 = (1-u)*CoordToPoint(d0, d0Nodes, v) + u*CoordToPoint(d1, d1Nodes, v); // Linear combination in x in [0-1]
			Point p3 = (1-u)*(1-v)*c0.FirstPointOnPolyline().Point + u*(1-v)*c0.LastPointOnPolyline().Point + (1-u)*v*c1.FirstPointOnPolyline().Point + u*v*c1.LastPointOnPolyline().Point;
			return p1 + p2 + (-1.0*p3);
		}

		public Point Reverse( Point point ) {
			// Get the nearest point on each side
			Polyline[] fSides = new Polyline[] {c0, c1, d0, d1};
			List<double[]> fSideNodes = new List<double[]>() {c0Nodes, c1Nodes, d0Nodes, d1Nodes};
			double fMinDist = double.MaxValue;
			PointOnPolyline fPOP = PointOnPolyline.NullPointOnPolyline;
			int fSide = -1;
			for(int i=0;i<4;i++) {
				var pop = fSides[i].NearestPointOnPolyline( point, out double dist );
				if ( dist < fMinDist ) {
					fMinDist = dist;
					fPOP = pop;
					fSide = i;
				}
			}

			// Get the parametric coordinates on the nearest side as a starting point
			double fCoord = PointToCoord(fSides[fSide], fSideNodes[fSide], fPOP);
			// The nearest side fixes one coordinate of the seed: sides 0 and 1 set v to 0 or 1,
			// and sides 2 and 3 set u to 0 or 1.
			Point startPoint;
			if(fSide<2) {
				startPoint = new Point( fCoord, (double)fSide );
			} else {
				startPoint = new Point( (double)(fSide-2),fCoord);
			}

			// The result is approximate: the search minimises the distance from Forward(test) to
			// the input within the unit-square extent.
			var pm = new PointMinimizer( ( Point test ) => Forward(test).DistanceTo( point ), startPoint, new Extent( 0, 1, 0, 1 ), 1E-6, 1E-3 );
			pm.Minimize( out Point result );
			return result;
		}

		public void Transform( Memory<Point> points, Memory<Point> transformed ) {
			Span<Point> ptsIn = points.Span; Span<Point> ptsOut = transformed.Span;
			for(int i=0;i<ptsIn.Length;i++) {
				ptsOut[i] = Forward( ptsIn[i] );
			}
		}

		public void ReverseTransform( Memory<Point> points, Memory<Point> transformed ) {
			Span<Point> ptsIn = points.Span; Span<Point> ptsOut = transformed.Span;
			for ( int i = 0; i < ptsIn.Length; i++ ) {
				ptsOut[i] = Reverse( ptsIn[i] );
			}
		}
	}
}
