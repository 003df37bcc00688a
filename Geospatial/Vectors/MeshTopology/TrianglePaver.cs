using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;




namespace Geospatial.Vectors.MeshTopology {

	/// <summary>
	/// Paves one conceptual-mesh region with an advancing front. Triangles touching the outside or
	/// accepted triangles are active, and each active triangle is either accepted or gets a new
	/// point placed beyond one of its front edges, until none are active. sizeFunction must be set
	/// before Generate, since DoRebay and AnnotateScale query it.
	/// </summary>
	public class TrianglePaver : IRegionGenerator {
		/// <summary>
		/// States are stored per triangle index in TriStates; the dump script assumes their numeric
		/// values 0 to 5.
		/// </summary>
		public enum TriState { UNKNOWN, EXTERNAL, INTERNAL, ACTIVE,  WAITING, ACCEPTED }

		/// <summary>
		/// Keeps the corner indices alongside the index so a queue entry can be recognised as stale
		/// once its slot holds a different triangle after an insertion.
		/// </summary>
		private struct ActiveTriangle {
			public int p0;
			public int p1;
			public int p2;
			public int idx;
		}

		
		public SlidingMesh result;

		public DynamicTINFactory<NativePredicates> DTin;   // The Dynamic Tin to hold triangles (with constrained perimeter and islands)

		public ConceptualMesh cmesh;                // The parent conceptual mesh
		public HashSet<int> islandArcs;     // Islands of cell - not necessarily a complete list: islands may be ignored if they fail to print correctly
		public int regionIdx;               // This index to the cell to pave
		public List<int> cmeshBreakFaces;   // Cache for the face indices of break lines with a candidate smooth geometry

		// Acceptance Parameters
		private bool eagerAcceptance = true;   // Eagerly accept triangles whose neighbours have been inserted
		public double deltaAccept = 1.3;      // Delaunay-Rebay fuzziness parameter
		public double stretchRate = 0.08;     // Stretch-rate for size function
		// Tactical Bias
		private double biasRebay { get { return Math.Max(0.1, 1.2 * stretchRate); } }  // The Delaunay-Rebay function bias: bias must be >0 and gets stiffer as stretchRate increases
				
		// Active triangle queue
		private PriorityQueue<ActiveTriangle, double> activeQueue;
		public ISizeFunction sizeFunction;
		public ISizeFunction targetSizeFunction;

		public Dictionary<int, TriState> TriStates;

		public double expandMBR;

		private int loop; // For debugging in case we are stuck in an infinite loop.

		public TrianglePaver(ConceptualMesh mesh, int cIdx ) {
			this.cmesh = mesh;
			this.regionIdx = cIdx;
		}

		

		/// <summary>
		/// Returns null whenever cancellation is seen after a stage.
		/// </summary>
		public SlidingMesh Generate( Action<SlidingMesh> Progress = null, Utility.Progress.ProgressReporter reporter=null ) {
			if ( reporter is null ) reporter = Utility.Progress.ProgressReporter.None();

			DTin = InitializeTin( reporter.WithProgressModifier( 0, 0.5f ) );
			if ( reporter.CancelRequested ) return null;

			// Must run before DoRebay, because TargetRadius reads the per-node lengths this stores
			// in Tin.Z.
			InitializePointScale( DTin );
			reporter.ReportProgress( 70 );

			DoRebay( reporter.WithProgressModifier( 70, 0.2f ) );
			if ( reporter.CancelRequested ) return null;

			reporter.ReportProgress( 90 );
			result = TinToSlidingMesh( reporter.WithProgressModifier( 90, 0.1f ) );
			if ( reporter.CancelRequested ) return null;

			return result;
		}

		/// <summary>
		/// Create a DynamicTinFactory containing the region perimiter and island arc-lines, ready for meshing
		/// </summary>
		/// <returns></returns>
		public DynamicTINFactory<NativePredicates> InitializeTin( Utility.Progress.ProgressReporter reporter = null ) {
			if ( reporter is null ) reporter = Utility.Progress.ProgressReporter.None();

			// ringset[0] is the outer boundary and its extent sets the enforced MBR; islandArcs is
			// filled here and reused by ConstrainMesh.
			List<Polygon> ringset = cmesh.CellNodeComplexRings( regionIdx, out islandArcs ); // Get the region boundary and any islands in it

			TriangulationParameters tinParameters = null;
			// Only a ratio above 1.0 enlarges the extent; the default of zero leaves the
			// parameters null.
			if ( expandMBR > 1.0 ) {
				tinParameters = new TriangulationParameters();
				tinParameters.EnforcedMBR = ringset[0].Extent.RatioAroundCenter( expandMBR );
			}

			DynamicTINFactory<NativePredicates> dynTin = new DynamicTINFactory<NativePredicates>( tinParameters ); // Triangulate

			foreach ( Polygon poly in ringset ) {
				dynTin.AddPerimeter( poly ); // Triangulate (Polygon first is perimeter, the rest are islands)
			}
			// Kept in a field because ConstrainMesh constrains the same break faces after the copy
			// to the mesh.
			cmeshBreakFaces = cmesh.CellBreaklines( regionIdx );
			List<Polyline> polyLines = ( from fIdx in cmeshBreakFaces select cmesh.FaceNodeString[fIdx] ).ToList();
			dynTin.AddBreaklines( polyLines );

			dynTin.ComputeTIN( reporter );

			return dynTin;
		}

		public ISizeFunction GetRegionSizeFunction( bool secondary = false, DynamicTINFactory<NativePredicates> dynTin = null ) {
			if ( dynTin is null )
				dynTin = InitializeTin();

			InitializePointScale( dynTin );

			Tin tin = dynTin.Tin;
			// Read before AddInteriorFill, which appends points, so indices from this count upward
			// are fill points.
			int regionNodeCount = tin.PointCount;

			if ( stretchRate > 0 ) {
				double targetLen = double.NaN;
				// Only a constant target size gives a fill length; otherwise NaN is passed.
				if ( targetSizeFunction is ConstantSizeFunction csf ) targetLen = csf.size;

				dynTin.AddInteriorFill( 0.25, targetLen );
			}
			else dynTin.AddInteriorFill( 0.25, 1E10 );

			// Set all points free, except for the dummy values and the boundary
			TinSizeFunction.NodeState[] nodeStates = new TinSizeFunction.NodeState[tin.PointCount];
			int i = 0;
			// Indices 0 to 7 are taken as the dummy nodes and indices up to regionNodeCount-1 as
			// the boundary.
			for ( ; i < 8; i++ ) nodeStates[i] = TinSizeFunction.NodeState.FREE; // Keep dummy boundary nodes unfixed
			for ( ; i < regionNodeCount; i++ ) nodeStates[i] = TinSizeFunction.NodeState.FIXED; // Fix region boundary
			for ( ; i < tin.PointCount; i++ ) nodeStates[i] = TinSizeFunction.NodeState.FREE;     // Free interior fill points

			return new TinSizeFunction( tin, stretchRate, nodeStates );
		}

		/// <summary>
		/// Get rough point-radii for the dynTin from perimeter and constraint edges.
		/// This is a bit of a stop-gap measure until we get a better radius estimator
		/// for points not on edges, e.g. based on arc-specific smooth lines.  For now,
		/// the node radii is the average length of a boundary edge incident on the point,
		/// which gives a conservative estimate, especially in narrow fault zones between
		/// two faults.
		/// </summary>
		private void InitializePointScale( DynamicTINFactory<NativePredicates> dynTin ) {
			// Per point: (number of incident constrained edges, sum of their lengths). Example: a
			// point on edges of length 2 and 4 gets Z = 3. Points on no constrained edge get no
			// value here, and TargetRadius skips nodes whose Z is not finite.
			Dictionary<int, Tuple<int, double>> ptLen = new Dictionary<int, Tuple<int, double>>();
			foreach ( (int p0, int p1) in dynTin.ConstrainedEdges() ) {
				double len = dynTin.Tin[p0].DistanceTo( dynTin.Tin[p1] );
				var points = new List<int>(); points.Add( p0 ); points.Add( p1 );
				foreach ( int pIdx in points ) {
					if ( !ptLen.ContainsKey( pIdx ) ) ptLen[pIdx] = new Tuple<int, double>( 0, 0.0 );
					var tup = ptLen[pIdx];
					ptLen[pIdx] = new Tuple<int, double>( tup.Item1 + 1, tup.Item2 + len );
				}
			}
			// Z storage must be enabled before it is written below.
			dynTin.Tin.TrackZ();
			foreach ( int idx in ptLen.Keys ) {
				Tuple<int, double> tup = ptLen[idx];
				double meanR = tup.Item2 / tup.Item1;
				dynTin.Tin.Z[idx] = meanR;
			}
		}


		public SlidingMesh TinToSlidingMesh( Utility.Progress.ProgressReporter reporter = null ) {
			if ( reporter is null ) reporter = Utility.Progress.ProgressReporter.None();

			// Fill in the mesh
			SlidingMesh mesh = new SlidingMesh();
			// Copy first, because the constraints below look up mesh nodes by position.
			DTin.CopyToDynMesh( mesh, false, reporter );
			reporter.ReportProgress( 90 );

			// Annotate the mesh
			ConstrainMesh( mesh );
			reporter.ReportProgress( 95 );

			AnnotateScale( mesh );
			reporter.ReportProgress( 100 );

			return mesh;
		}

		public void ConstrainMesh( SlidingMesh mesh ) {
			// t is a search hint passed by ref through every constraint call, so each lookup
			// starts near the previous find.
			int t = 0;
			List<TriangleDefinition> triDefs = DTin.Tin.TriangleDefinition;
			for ( t = 0; t < triDefs.Count; t++ ) {
				if ( !triDefs[t].IsDeleted ) break; // Try to speed up finding triangles by starting nearby
			}

			double largestInTin = Math.Max( Math.Max( Math.Abs( DTin.Tin.Extent.MinX ), Math.Abs( DTin.Tin.Extent.MaxX ) ), Math.Max( Math.Abs( DTin.Tin.Extent.MinY ), Math.Abs( DTin.Tin.Extent.MaxY ) ) );
			// Relative to the largest absolute coordinate so node matching scales with the data:
			// coordinates up to 5e6 give a tolerance of 5e-9.
			double toleranceForDoubles = 1E-15 * largestInTin;

			// Constrain the region boundary
			ConstrainToCell( mesh, regionIdx, toleranceForDoubles, ref t );
			// Constrain the region's islands
			foreach ( int fIdx in islandArcs ) {
				// Island and break-line faces are applied after the boundary; a node shared by
				// several arcs keeps the state from the last call.
				ConstrainToFace( mesh, fIdx, toleranceForDoubles, ref t );
			}
			// Constrain the region's breaklines
			foreach ( int fIdx in cmeshBreakFaces ) {
				ConstrainToFace( mesh, fIdx, toleranceForDoubles, ref t );
			}
		}

		public void AnnotateScale( SlidingMesh mesh ) {
			for ( int f = 0; f < mesh.FaceCount; f++ ) {
				if ( mesh.FaceDeleted[f] ) continue;

				mesh.FaceTargetLength[f] = (float)sizeFunction.Query( mesh.FaceMidPoint( f ) );
			}
		}


		/// <summary>
		/// Constrain all arcs and islands of a cell (conceptual mesh cell)
		/// </summary>
		public void ConstrainToCell( SlidingMesh mesh, int cIdx, double tolerance, ref int t ) {
			foreach ( HalfEdge he in cmesh.CellFaces[cIdx] ) {
				ConstrainToFace( mesh, he.fIdx, tolerance, ref t );
			}
		}

		/// <summary>
		/// End nodes of the arc become FIXED; inner nodes follow the arc's smooth line and store
		/// their nearest point on it. Each mesh edge between consecutive nodes takes the arc
		/// constraint; if no such edge exists, nothing is marked.
		/// </summary>
		public void ConstrainToFace( SlidingMesh mesh, int arcIdx, double tolerance, ref int t ) {
			Polyline nodeLine = cmesh.FaceNodeString[arcIdx];
			Polyline nl2 = cmesh.FaceSmoothLine[arcIdx];
			ConstraintState arcConstraint = (ConstraintState)mesh.constraints.Add( nl2, arcIdx, cmesh.ArcRigidity( arcIdx ) );
			int lN0 = -1;
			for ( int i = 0; i < nodeLine.Count; i++ ) {
				int pN;
				DTin.Tin.FindTriangleCheckNearbyCorners( nodeLine[i], tolerance, ref t, out pN );
				if ( i == 0 || i == nodeLine.Count - 1 ) mesh.NodeConstraints[pN] = ConstraintState.FIXED;
				else {
					mesh.NodeConstraints[pN] = arcConstraint;
					mesh.NodePointOnConstraint[pN] = nl2.NearestPointOnPolyline( mesh.NodePoints[pN] );
				}
				if ( i > 0 ) {
					HalfEdge he = mesh.NodesToHalfEdge( lN0, pN );
					if ( !he.IsNull() ) mesh.FaceConstraints[he.fIdx] = arcConstraint;
				}
				lN0 = pN;
			}
		}
		
				
		/// <summary>
		/// Rebay's Delaunay-based, fringe-directed triangulation expansion algorithm
		/// </summary>
		public void DoRebay( Utility.Progress.ProgressReporter reporter = null ) {

			//Loading all triangles
			activeQueue = new PriorityQueue<ActiveTriangle, double>();  // Will pop largest-radius-first

			// Label the mesh with "external" if dummy points or deleted, or label as "active"
			LabelInitial();

			List<TriangleDefinition> triDefs = DTin.Tin.TriangleDefinition;

			// Main loop (Rebay, 1993)
			loop = 0;
			// Each pass either accepts the selected triangle or inserts one point. The loop ends
			// only when no valid active entry is left.
			while ( true ) {
				if ( reporter?.CancelRequested == true ) return;

				// --- 1 --- Select triangle with least radius to edge-length ratio
				int tIdx = SelectNextTriangle();

				// Terminate when there are no more active triangles.
				if ( tIdx < 0 ) break;

				// --- 2 --- 
				if ( TriangleAcceptable( tIdx ) ) MarkAccepted( tIdx, false );
				else {
					// Find smallest active edge, break ties with bias to non-fixed edge
					Segment se = Segment.NullSegment;
					double sLen = double.MaxValue;
					bool sFix = false;
					// Only edges facing an external or accepted neighbour are front edges. A
					// constrained front edge always wins over unconstrained ones; among edges of
					// the same kind, the shortest is kept.
					for ( int i = 0; i < 3; i++ ) {
						int iAdj = triDefs[tIdx].AdjacentTriangleIdx( i );
						if ( TriStates[iAdj] == TriState.EXTERNAL || TriStates[iAdj] == TriState.ACCEPTED ) {
							Segment eSeg = DTin.Tin.Edge( tIdx, i );
							bool eFix = DTin.TriFaceIsConstrained( tIdx, i );
							if ((eFix == sFix && eSeg.Length < sLen) || eFix) {
								sLen = eSeg.Length;
								se = eSeg;
								sFix = eFix;
							}
						}
					}

					// Get edge radius
					double eRad = 0.5 * se.Length;
					// Get target radius
					Point centroid = se.Midpoint();
					// realTRad keeps the unclamped value, which becomes the new point's stored
					// length. The clamp below only keeps the square root real.
					double tRad = TargetRadius( centroid, tIdx );

					// Extrapolate outwards - don't let extrapolated value to be smaller than the radius of the edge
					double realTRad = tRad;
					tRad = Math.Max( tRad, eRad );

					// Determine candidate point
					Point circumCen = DTin.Tin.Triangles[tIdx].CircumCircleCenter();
					// dMC is the signed distance of the circumcentre from the edge midpoint along
					// the unit normal; zero or less means it lies on or behind the front edge.
					Vector eUnit = se.AsVector().Perpendicular( false ).UnitVector();
					// distance from midpoint to circumCen
					double dMC = ( circumCen - centroid ).Dot( eUnit );
					// Don't try to insert outside the edge
					if ( dMC <= 0.0 ) MarkAccepted( tIdx, false );
					else {
						// If the distance along the edge normal exceeds the target radius, extend a bit for an equilateral-ish triangle
						// The factor, 1.33, comes from Ruppert/Chew to get a 40 degree triangle
						double cuspDist = tRad + Math.Sqrt( tRad * tRad - eRad * eRad );   // Distance along bisector to cusp (after cusp, split subsegments)
						// If the distance is longer (1.33 gets rid of flat triangles) to the cusp point, put it in the circumCenter
						if ( cuspDist >= 1.33 * dMC && sFix ) {
							// Don't add points far from the edge in narrow triangles, just mark as accepted and move on
							MarkAccepted( tIdx, false );
						}
						else {
							// cuspDist is the far point of the circle of radius tRad through both
							// edge ends. Example: edge length 2 (eRad 1) and tRad 2/√3 give 0.577
							// + 1.155 = 1.732, the apex height of an equilateral triangle.
							Point xNew;
							// For unconstrained front edges, a circumcentre closer than
							// cuspDist/1.33 is used in place of the cusp point.
							if ( cuspDist >= 1.33 * dMC ) xNew = circumCen;
							else xNew = centroid + cuspDist * eUnit;

							// Which triangle on the other side?  One link away should be close enough
							int tnIdx = tIdx;
							// Searches from tIdx. A negative result, or a landing triangle that is
							// neither active nor waiting, accepts tIdx instead of inserting.
							DTin.Tin.FindTriangleContainingPoint( xNew, ref tnIdx );
							if ( tnIdx < 0 || ( TriStates[tnIdx] != TriState.ACTIVE && TriStates[tnIdx] != TriState.WAITING ) ) MarkAccepted( tIdx, false );
							else {
								// Don't close off the triangle (test edge including new edges - new edges might end up smaller dump)
								bool noCloseHit = false; // Sometimes we did need to insert when this catch returns, but that was very rare, and hardly seemed necessary
								List<int> trisToTest = new List<int>(); trisToTest.Add( tIdx );
								if ( tnIdx != tIdx ) trisToTest.Add( tnIdx );
								// Any constrained or front edge of tIdx or tnIdx within 0.1·tRad
								// of xNew, negative signed distances included, blocks the
								// insertion and accepts tIdx. The break only leaves the inner
								// loop; the flag still decides.
								foreach ( int t in trisToTest ) {
									if ( reporter?.CancelRequested == true ) return;
									for ( int i = 0; i < 3; i++ ) {
										int iAdj = triDefs[t].AdjacentTriangleIdx( i );
										if ( DTin.TriFaceIsConstrained( t, i ) || TriStates[iAdj] == TriState.EXTERNAL || TriStates[iAdj] == TriState.ACCEPTED ) {
											Segment eSeg = DTin.Tin.Edge( t, i );
											double dPerp = eSeg.PerpendicularSignedDistance( xNew );
											if ( dPerp < 0.1 * tRad ) { noCloseHit = true; break; } // True when too close
										}
									}
								}
								if ( noCloseHit ) MarkAccepted( tIdx, false );
								else {
									// Insert the point, using quicker version, with mark travel turned off
									int nbrTest = InsertAndUpdateMarks( xNew, tnIdx, realTRad );
								}
							}
						}
					}

				}
				loop++;
			}
		} // end DoRebay()

		public void DumpRebayState() {
			// For debugging, dump the DTin and VMesh states
			string jsonPath = "C:\\Temp\\cmd.json";
			using ( FileStream createStream = File.Create( jsonPath ) ) {
				JsonSerializerOptions serializerOptions = new JsonSerializerOptions {
					WriteIndented = true,
					NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals,
					Converters = { new TinJsonConverter() }
				};

				// Integer dictionary keys serialize as strings in System.Text.Json, hence str(i)
				// in the script; enum states serialize as numbers 0 to 5.
				List<object> dataOut = new List<object> {
					new List<object>{"SET","dt_raw", DTin.Tin},
					new List<object>{"SET","dt_state", this.TriStates},
					new List<object>{"PYTHON", @"
dt=json_to_mesh(dt_raw)
fig,ax=plt.subplots(num=1,clear=1)
ax.set_adjustable('datalim')
state=[dt_state.get(str(i),0) for i in range(dt.Ncells())]
dt.plot_cells(ax=ax,values=state,zorder=-2,alpha=0.3,clim=[0,5])
dt.plot_edges(ax=ax,color='k',lw=0.5)
ax.axis('equal')
"}
				};

				System.Text.Json.JsonSerializer.Serialize( createStream, dataOut, serializerOptions );
			}
		}

		/// <summary>
		/// Clamps the size-function length at p to the range implied by the triangle's corner
		/// lengths, then converts it to a circumradius.
		/// </summary>
		private double TargetRadius( Point p, int triIdx ) {
			double targetLength = sizeFunction.Query( p );

			TriangleDefinition td = DTin.Tin.TriangleDefinition[triIdx];

			// Build a linear model to extrapolate target size from adjacent triangles
			// Find the max and min nbr extrapolations of targetSize to centroid - we'll clamp to that range, or take the geometric mean if the range is empty
			double maxNbrXLength = 0.0;
			double minNbrXLength = double.MaxValue;
			for ( int i = 0; i < 3; i++ ) {
				int p0 = td.AdjacentPointIdx( i );
				double nodeLength = DTin.Tin.Z[p0];
				if ( double.IsFinite( nodeLength ) ) {
					// With bias b, each corner allows its length to change by dist·b/(1+b).
					// Example: b = 0.1, which is the floor and also applies at the default
					// stretchRate 0.08, and dist 11 give ±1, so a corner length of 5 allows 4 to
					// 6.
					double proportionUsableDistantFromP0 = 1d / ( 1d + biasRebay );

					double dist = p.DistanceTo( DTin.Tin[p0] );
					double xNexL = dist * ( 1d - proportionUsableDistantFromP0 );
					double iNewL = nodeLength - xNexL;
					maxNbrXLength = Math.Max( maxNbrXLength, iNewL );
					minNbrXLength = Math.Min( minNbrXLength, nodeLength + xNexL );
				}
			}
			double smoothLength = targetLength;
			// Written as negations so a NaN size also takes this branch. If the corner ranges do
			// not overlap (max above min), their geometric mean is used; otherwise the size is
			// clamped into the overlap. With no finite corner, the range is 0 to MaxValue and
			// positive sizes pass unchanged.
			if ( !( targetLength >= maxNbrXLength ) || !( targetLength <= minNbrXLength ) ) {
				if ( maxNbrXLength > minNbrXLength ) targetLength = Math.Sqrt( maxNbrXLength * minNbrXLength );
				else {
					targetLength = Math.Min( targetLength, minNbrXLength );
					targetLength = Math.Max( targetLength, maxNbrXLength );
				}
			}
			// The circumradius of an equilateral triangle with side L is L/√3: L = 6 gives 3.46.
			return targetLength / Math.Sqrt( 3.0 );
		}

		public bool TriangleAcceptable( int t, double targetRadius = 0.0 ) {
			Triangle tri = DTin.Tin.Triangles[t];
			double triRad = DTin.ConstrainedRadius( t );
			if ( targetRadius <= 0.0 ) targetRadius = TargetRadius( tri.Centroid(), t );
			// With the default deltaAccept 1.3, a target radius of 1 accepts radii below 1.3. A
			// targetRadius of 0 or less means it is computed at the centroid.
			return triRad < deltaAccept * targetRadius;
		}

		private bool ValidCandidate( ActiveTriangle candidate ) {
			// Is the candidate still active, not yet accepted or otherwise changed?
			List<TriangleDefinition> triDefs = DTin.Tin.TriangleDefinition;
			TriState ts;
			// A slot counts only while it is still ACTIVE and holds the same three corners;
			// demoted, accepted, removed or reused triangles fail.
			return ( TriStates.TryGetValue( candidate.idx, out ts ) && ts == TriState.ACTIVE && triDefs[candidate.idx].p0 == candidate.p0 && triDefs[candidate.idx].p1 == candidate.p1 && triDefs[candidate.idx].p2 == candidate.p2 );
		}

		// Debbugging tool to check the queue has all the active triangles
		private void CheckQueue() {
			HashSet<int> allActives = new HashSet<int>();
			foreach ( ( ActiveTriangle active, double radius ) in activeQueue.UnorderedItems ) {
				if ( ValidCandidate( active ) ) allActives.Add( active.idx );
			}
			int queueCount = 0;
			foreach ( KeyValuePair<int, TriState> state in TriStates ) {
				if ( state.Value == TriState.ACTIVE ) queueCount++;
			}
		}

		public int SelectNextTriangle() {
			int chosen = -1;

			// Get the highest-priority candidate, validate that it is still active, return -1 when no more active triangles
			while ( activeQueue.Count > 0 ) {
				// Peek, not Dequeue: a valid entry stays queued, so the caller must change that
				// triangle's state or corners, or it is returned again.
				ActiveTriangle entry = activeQueue.Peek();
				if ( !ValidCandidate( entry ) ) {
					activeQueue.Dequeue(); // remove stale, continue
				}
				else {
					chosen = entry.idx;
					break;
				}
			}
			return chosen;
		}

		public void LabelInitial() {
			TriStates = new Dictionary<int, TriState>();
			List<TriangleDefinition> triDefs = DTin.Tin.TriangleDefinition;
			// Needs activeQueue to exist, since MarkActive enqueues. Deleted triangles are
			// external; live triangles with a deleted neighbour form the first front.
			for ( int i = 0; i < triDefs.Count; i++ ) {
				TriangleDefinition td = triDefs[i];
				if ( td.IsDeleted ) TriStates[i] = TriState.EXTERNAL;
				else if ( triDefs[td.at0].IsDeleted || triDefs[td.at1].IsDeleted || triDefs[td.at2].IsDeleted )
					MarkActive( i );
				else TriStates[i] = TriState.WAITING;
			}
		}

		// Utility functions to keep track of states and queues for region-specific tin

		/// <summary>
		/// Mark a triangle active and add it to the queue
		/// </summary>
		public void MarkActive( int triIdx ) {
			// Just set the active flag & add a candidate to the queue
			TriStates[triIdx] = TriState.ACTIVE;
			ActiveTriangle candidate;
			candidate = new ActiveTriangle();
			TriangleDefinition td = DTin.Tin.TriangleDefinition[triIdx];
			candidate.p0 = td.p0; candidate.p1 = td.p1; candidate.p2 = td.p2;
			candidate.idx = triIdx;
			double radius = DTin.ConstrainedRadius( triIdx );
			// Negated so the min-priority queue pops the largest constrained radius first.
			activeQueue.Enqueue( candidate, -radius ); // Larger radii come out of the queue first
		}

		public void MarkAccepted( int triIdx, bool checkAcceptable = true, double targetRadius = 0.0 ) {
			// Labels a triangle (tIdx) accepted and potentially accepts or activates
			// adjacent triangles
			TriangleDefinition td = DTin.Tin.TriangleDefinition[triIdx];
			// checkAcceptable false forces acceptance; DoRebay uses this when no point can be
			// placed.
			if ( checkAcceptable && !TriangleAcceptable( triIdx, targetRadius ) )
				throw new DynamicMeshException( "Triangle was not acceptable" );
			TriStates[triIdx] = TriState.ACCEPTED;
			// We'll check neighbouring triangles in case we can mark them accepted too...
			//  - Accept acceptable adjacents and add the others to the queue as candidates
			for ( int i = 0; i < 3; i++ ) {
				int adjTriIdx = td.AdjacentTriangleIdx( i );
				TriState adjTriState;
				if ( TriStates.TryGetValue( adjTriIdx, out adjTriState ) ) {
					switch ( adjTriState ) {
						case TriState.ACTIVE:
						case TriState.ACCEPTED:
							continue;
						case TriState.EXTERNAL:
							continue;
					}
				}
				// Waiting or unlabelled neighbours are accepted recursively when acceptable, so
				// acceptance can cascade through a whole run of acceptable triangles, with
				// recursion depth growing with that run. The others become active.
				if ( TriangleAcceptable( adjTriIdx ) ) {
					MarkAccepted( adjTriIdx, true, 0.0 );
				}
				else MarkActive( adjTriIdx );
			}
		}

		/// <summary>
		/// Add a point to the mesh at xNew, with relevant triangle search point, and radius, then apply updates and markings
		/// </summary>
		public int InsertAndUpdateMarks( Point xNew, int triIdx, double radius ) {

			bool onEdge = DTin.DynInsertPoint( xNew, ref triIdx, false, out int pNew );
			// Stores an edge length, not a radius: radius 2 gives Z ≈ 3.46, matching the lengths
			// InitializePointScale writes.
			DTin.Tin.Z[pNew] = radius * Math.Sqrt( 3.0 );

			// Remove any deleted triangles from the cache queues
			foreach ( int tIdx in DTin.dynDeletedTriangles ) {
				// States of deleted triangles are dropped first; their queue entries then fail
				// ValidCandidate.
				TriStates.Remove( tIdx );
			}

			// Set all the new triangles initially to "waiting"
			List<TriangleDefinition> triDefs = DTin.Tin.TriangleDefinition;
			foreach ( int tIdx in DTin.dynCreatedTriangles ) {
				TriangleDefinition triDef = triDefs[tIdx];
				TriStates[tIdx] = TriState.WAITING;
				// Convert any neighbouring "active" to "waiting" if one of their neighbours is "accepted" or external
				for ( int i = 0; i < 3; i++ ) {
					int iAdj = triDef.AdjacentTriangleIdx( i );
					if ( !DTin.dynCreatedTriangles.Contains( iAdj ) ) { // Adjacent is one of the old triangles
						// A new triangle touching an accepted or external old triangle joins the
						// front.
						if ( TriStates[iAdj] == TriState.EXTERNAL || TriStates[iAdj] == TriState.ACCEPTED )
							MarkActive( tIdx );
						else if ( TriStates[iAdj] == TriState.ACTIVE ) {
							// Does the active triangle now have an adjacent accepted or external triangle?
							bool noFreeNeighbour = true;
							TriangleDefinition triDef2 = triDefs[iAdj];
							for ( int j = 0; j < 3; j++ ) {
								int jAdj = triDef2.AdjacentTriangleIdx( j );
								if ( !DTin.dynCreatedTriangles.Contains( jAdj ) ) { // Adjacent is one of the old triangles
									if ( TriStates[jAdj] == TriState.ACCEPTED || TriStates[jAdj] == TriState.EXTERNAL ) {
										noFreeNeighbour = false;
										break;
									}
								}
							}
							// An old active neighbour with no accepted or external old neighbour
							// left goes back to waiting, and its queue entry turns stale.
							if ( noFreeNeighbour ) // Put it back into waiting state
								TriStates[iAdj] = TriState.WAITING;
						}
					}
				}
			}
			// In eager mode, accept new active triangles that are already acceptable
			if ( eagerAcceptance ) {
				foreach ( int tIdx in DTin.dynCreatedTriangles ) {
					// The state is re-read because accepting one new triangle can already have
					// accepted its new neighbours.
					if ( TriStates[tIdx] == TriState.ACTIVE && TriangleAcceptable( tIdx ) ) MarkAccepted( tIdx );
				}
			}
			return pNew;
		}


	} // End of TrianglePaver

} // End of namespace
