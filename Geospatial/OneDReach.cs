using System;
using System.Linq;

using System.Collections.Generic;
using Geospatial.Transformers;
using Geospatial.DataStructures;

namespace Geospatial
{

namespace Vectors
{

namespace MeshTopology
{

/// <summary>
/// Turns one reach patch into a chain of cross-section faces that join side 0 to side 2 at points
/// spaced along the channel centerline.
/// </summary>
public class OneDReach : PatchCommon
{
	public enum InterpolationMethod
	{
		PATCH,
		NEAREST
	}

	protected HalfEdge heEntryFace;		// Face at inflow side
	protected HalfEdge heExitFace;		// Face at outflow side
	public Polyline centerline { get; private set; }

	public InterpolationMethod interpolationMethod = InterpolationMethod.NEAREST;

	DiscretizeLine discretizer;		// Used to find where cross sections cross centerline
	public int sectionCount;			// Alternative to sizeFunction: exact count of sections
	public ISizeFunction sizeFunction; // How many sections to make along the reach
	public double sectionBias = 1;	// Increasing makes sections closer to inlet

	public OneDReach(ConceptualMesh mesh, int cIdx) : base(mesh, cIdx)
	{
	}

	/// <summary>
	/// A sizeFunction takes precedence over sectionCount. One of them must be set before Generate,
	/// or the discretizer stays null. Once built, the discretizer is kept, so later changes to
	/// either field have no effect.
	/// </summary>
	void SetDiscretizer()
	{
		if (discretizer != null)
			return;
		if (sizeFunction != null)
			discretizer = new DiscretizeLine(sizeFunction, false);
		else if (sectionCount > 0)
			discretizer = new DiscretizeLine(sectionCount, sectionBias);
	}



	// Create a SlidingMesh respresenting this one-dimensional reach
	public SlidingMesh Generate(Action<SlidingMesh> Progress = null)
	{
		SetDiscretizer();
		result = new SlidingMesh();
		// Extract the channel centerline
		ExtractCenterline();
		// Discretize the centerline
		Polyline X = null;
		// ExtractCenterline must run first, because it sets both centerline and heEntryFace. The
		// side ordering that follows depends on heEntryFace through RotateSides.
		discretizer.Apply(centerline, ref X);

		// Order beds, sides, and banks counter-clockwise 
		SetSides();

		// Set the coordinate transform matrix
		var mapping = CreateTransform();


		CreateFaces(X, mapping);

		result.AddCellsFromFaces(-1);
		// Every cell built here is tagged as a 1D reach, so the 2D-only quality optimizer skips
		// it.
		foreach ( var cIdx in result.CellIterator() )
			result.CellTypes[cIdx] = SlidingMesh.CellType.CELL_1D_REACH;
		return result;
	}

	protected void SimpleCreateMesh(Polyline sectionCrossings, ISpatialTransformer mapping)
	{
		// Start with a simple Cartesian mesh on (0..1, 0..1) and map it onto the patch
		result.AddCartesian(sectionCrossings.Count, 2, new Point(0, 0), new Point(1, 1));
		var pts = new List<Point>(result.NodePoints);
		result.Transform( mapping, false );

	}

	protected void CreateFaces(Polyline sectionCrossings, ISpatialTransformer mapping)
	{
		result.constraints = new VirtualConstraints();
		result.AddFacesFromConceptualMesh(cmesh, regionIdx);
		// Find nodes on sides 0 and 2
		// Side 0 = left side section intersections
		// Side 2 = right side section intersections
		// Step along the centerline,
		SpatialIndex<int> nodeFinder = result.PointIndex();
		int goalRight = 0;
		int goalLeft = 0;
		// The first and last crossings are the centerline ends on the entry and exit faces, which
		// already come from the conceptual mesh, so only interior crossings are used.
		for (int i = 1; i < sectionCrossings.Count-1; i++)  // Intersections on outsides left and right sides
		{
			// Find point 
			Point outside = Point.NullPoint;
			Point inside = Point.NullPoint;

			switch (interpolationMethod)
			{
			case InterpolationMethod.PATCH:
				// Find the point on the patch edge closest at the same distance from the centerline inlet
				Point pnt = mapping.ReverseTransform(sectionCrossings[i]);
				outside = mapping.Transform(new Point(pnt.X, 0));
				inside = mapping.Transform(new Point(pnt.X, 1));
				break;
			case InterpolationMethod.NEAREST:
				outside = sectionCrossings[i];
				inside = sectionCrossings[i];
				break;
			}

			// Find the nearest boundary point on each side
			PointOnPolyline ptandanydirleft = Sides[0].Nodes.NearestPointOnPolyline(outside);
			// Faces snap to existing side vertices rather than to the exact nearest point, so each
			// face end is an existing mesh node.
			int idxLeft = Sides[0].Nodes.NearestPointIndex(ptandanydirleft, out double distLeft);
			PointOnPolyline ptandanydirright = Sides[2].Nodes.NearestPointOnPolyline(inside);
			int idxRight = Sides[2].Nodes.NearestPointIndex(ptandanydirright, out double distRight);

			// Create a face between the two sides when either side has advanced
			if (idxLeft > goalRight || idxRight > goalLeft)
			{
				goalRight = idxLeft;
				goalLeft = idxRight;
				var pl = Sides[0].Nodes.Points[idxLeft];
				var pr = Sides[2].Nodes.Points[idxRight];
				// The tight tolerance matches the side vertex to the node already created from the
				// conceptual mesh.
				int adjpl = result.FindNearestNode(pl, ref nodeFinder, 1e-06);
				int adjpr = result.FindNearestNode(pr, ref nodeFinder, 1e-06);
				result.AddFace(
					adjpr, adjpl, PatchNode.NodeFlags.FIXED_NONE, PatchNode.NodeFlags.FIXED_NONE );
			}

		}
	}



	/// <summary>
	///  Get the centerline from the reach's stream channel
	/// </summary>
	protected void ExtractCenterline()
	{
		// Find which streamchannel intersects with the first side
		//    -> This will be the centerline source, and the direction will be preserved.
		int startChannel = -1;
		heEntryFace = HalfEdge.NullHalfEdge;
		PointOnPolyline startPoint = PointOnPolyline.NullPointOnPolyline;
		int endChannel = -1;
		heExitFace = HalfEdge.NullHalfEdge;
		PointOnPolyline endPoint = PointOnPolyline.NullPointOnPolyline;
		foreach (int fIdx in cmesh.FaceIterator())  // Find streamchannels in this region's faces
		{
			if (cmesh.FaceType[fIdx] == ConceptualMesh.ArcType.CENTERLINE)
			{
				var chanLine = cmesh.FaceRawLine[fIdx];
				foreach (HalfEdge heFace in cmesh.CellFaces[regionIdx])
				{
					var side = cmesh.FaceRawLine[heFace.fIdx];
					// Reversing sides with orient 1 keeps every side in the cell's traversal
					// direction, so the cross-product sign below means the same thing on every
					// side.
					if (heFace.orient == 1)  // Get the orientation of the streamchannel relative to this cell
					{
						side = side.Clone();
						side.Reverse();
					}

					// If channel intersects this side
					if (side.Intersects(chanLine))
					{
						List<LineIntersection> intersects = chanLine.GetAllIntersections(side);
						foreach (var x in intersects)
						{
							var inter = x;
							Segment seg = chanLine.Segments[inter.AIntersection.SegmentIndex];
							var a = seg.AsVector();
							seg = side.Segments[inter.BIntersection.SegmentIndex];
							var b = seg.AsVector();

							// Determine if this is beginning (b is left of a: a->b counter-clockwise)
							// or end of chain  (b is right of a: a->b is clockwise)
							var Cross = b.CrossProduct(a);
							// If a channel crosses a side more than once, the last intersection
							// found wins.
							if (Cross > 0)
							{
								startChannel = fIdx;
								heEntryFace = heFace;
								startPoint = inter.AIntersection;
							}
							else
							{
								endChannel = fIdx;
								heExitFace = heFace;
								endPoint = inter.AIntersection;
							}
						}
					}
				}
			}
		}

		// Check for special case
		if (endChannel == startChannel)
		{
			// When one channel holds both the entry and exit points, the centerline is just the
			// piece of that channel between them.
			centerline = cmesh.FaceRawLine[startChannel].Subsection(startPoint, endPoint);
			return;
		}

		List<Polyline> cstrings = new List<Polyline>();

		// Create the centerline: first piece is a partial streamchannel
		cstrings.Add(cmesh.FaceRawLine[startChannel].SubsectionAfter(startPoint));

		// Walk along to the END_OUTFLOW point
		int chan = startChannel;
		// The walk always leaves a channel through its second node, so channels must be ordered
		// downstream. The loop exits only on reaching endChannel.
		for (; ; )
		{
			int nIdx = cmesh.FaceNodes[chan][1];
			List<int> chans = cmesh.NodeToEdges(nIdx);
			if (chans[0] == chan)
				chan = chans[1];
			else if (chans[1] == chan)
				chan = chans[0];

			if (chan == endChannel)
			{
				// Add the portion of the final streamchannel
				cstrings.Add(cmesh.FaceRawLine[chan].SubsectionBefore(endPoint));
				break;
			}
			else
				cstrings.Add(cmesh.FaceRawLine[chan]);
		}

		// Converts the centerline from a ordered list of classes to a new class
		centerline = Polyline.Concatenate(cstrings, 0);
	}

	/// <summary>
	/// Rotates at most four times until side 3 holds the entry face, which leaves sides 0 and 2 as
	/// the banks used by CreateFaces.
	/// </summary>
	protected override void RotateSides(ref List<PatchSide> sides)
	{
		// Set ordering by rotating them until coming to the boundary
		for (int i = 0; i < 4; i++)
		{
			foreach (var he in sides[3].SidePieces)
				if (he.fIdx == heEntryFace.fIdx)
					return;
			PatchSide.RotateSidesOnce(sides);
		}
		throw new MeshCorruptTopology("Failed to find which side intersects centerline entry");
	}
}
}
}
}
