using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using CommunityToolkit.HighPerformance.Helpers;
using Geospatial.Numerics;
using Geospatial.Transformers;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;
using Utility.Extensions;
using Utility.Progress;

namespace Geospatial.Vectors.MeshTopology;

/// <summary>
/// Lays a rectangular grid, rotated by rotateDegCCW about the ring centroid, over the region and
/// then clips and fits it to the region boundary.
/// </summary>
public class CartesianPatch : IRegionGenerator
{
    public SlidingMesh result;

    public ConceptualMesh cmesh;
    public int regionIdx;
    public ISizeFunction sizeFunctionU;
    public ISizeFunction sizeFunctionV;
    public Point origin;            // Should be centroid of merged exterior ring
    public double rotateDegCCW;

    public double clearanceFactor=0.66;
    public double stretchRateFromBoundary=0.3;

    public SlidingMesh.ClipMode defaultClipMode = SlidingMesh.ClipMode.RaggedWithScale;


    public CartesianPatch(ConceptualMesh mesh, int cIdx)
    {
        cmesh = mesh;
        regionIdx = cIdx;
    }

    /// <summary>
    /// Returns null only when cancellation is seen in the ragged clip modes. Other modes run to
    /// completion and report 100.
    /// </summary>
    public SlidingMesh? Generate(Action<SlidingMesh> Progress = null, ProgressReporter? reporter=null)
    {
        reporter ??= ProgressReporter.None();

        reporter.ReportProgress((int)0);
        result = GenerateOversized();
        reporter.ReportProgress((int)20);
        result.ClipToBoundary(cmesh, regionIdx, defaultClipMode, false, true, true);
        reporter.ReportProgress((int)25);

        // Only the ragged modes clear and re-add constraints. Other clip modes keep whatever
        // ClipToBoundary left.
        if (defaultClipMode == SlidingMesh.ClipMode.RaggedCells
            || defaultClipMode == SlidingMesh.ClipMode.RaggedWithScale)
        {
            // Ragged cells get modified later to be unconstrained. Here, I remove all constraints
            // to make it easier to add back in the constraints in the ragged zone.
            result.ClearConstraints(true);

            if (defaultClipMode == SlidingMesh.ClipMode.RaggedWithScale)
            {
                // In RaggedWithScale mode, we previously mesh a larger polygon, and then clipped onto the actual
                // constraint polygon, giving a ragged, messy polygon. Most triangles will be of the appropriate size,
                // including those that will be deleted later. Deleted ones do not matter, but exterior triangles
                // that are adjacent to deleted triangles need to be subdivided anyway. As I go, I need
                // to keep a list of nodes that were only added due to this and snap them to the polygon boundary
                // after I'm done.
                result.ClipByScaleAndClearance(cmesh, regionIdx, stretchRateFromBoundary, clearanceFactor,
                    true, reporter.WithProgressModifier(25, 0.7f));
                if (reporter.CancelRequested)
                    return null;
            }

            // Constraints have to be re-added after ClearConstraints and any scale clipping, or
            // the clipped nodes would stay free.
            result.AddNodeArcsWithConstraints(cmesh, regionIdx, true, true);

            // This is the crux of the whole thing. Because boundary faces free vertices are
            // not constrained, they automatically move onto the line (they move and bend to track the line).
            // and because they satisfy the Delaunay criterion, the edges conform exactly to the line.
            // But it might produce deg 1/2 cells (with edges visible failures -- not deleted failures like the cross
            // compound regions) on the exterior that need to be deleted. I may do the fill gaps in the CompoundPatch,
            // since it requires the fill gaps to be constrained to the compound region first.
            result.FillGaps(reporter.WithProgressModifier(95, 0.03f));
            if(reporter.CancelRequested)
                return null;
        }

        reporter.ReportProgress((int)100);
        return result;
    }

    public SlidingMesh GenerateOversized()
    {
        var cPol = cmesh.CellSmoothComplexPolygon(regionIdx);
        var ringPol = cPol.OuterRing.Polygon;
        Extent extent = cPol.Extent;
        // This overwrites any origin set beforehand, so both the rotation centre and the size
        // queries use the ring centroid.
        origin = ringPol.ComputeCentroid();

        double uSize = sizeFunctionU.Query(origin);
        double vSize = sizeFunctionV.Query(origin);
        // The ring is rotated by the negative angle so the grid can be laid out axis-aligned in
        // this frame.
        var rot = new RotateTransformer(origin, -rotateDegCCW, RotationUnits.Degrees, Orientation.CounterClockwise);
        var pntsClone = ringPol.Points.ToArray();
        var pnts = (Point[])pntsClone.Clone();
        rot.Transform(pntsClone, pnts);
        var polRot = new Polygon(pnts);
        var ext = polRot.Extent;
        // For example, a width of 95 with uSize 10 gives 2+9 = 11 nodes, which span 10 intervals
        // of 10. That is 100, which covers 95.
        int Nx = Math.Max(2,2+(int)(ext.Width / uSize));
        int Ny = Math.Max(2,2+(int)(ext.Height / vSize));

        // The grid spans at least (Nx-1)*uSize by (Ny-1)*vSize. In the example above that is 100,
        // so the spacing stays at the queried sizes.
        var extRot = ext.EnforceMinDimensions((Nx-1)*uSize,(Ny-1)*vSize);


        SlidingMesh mesh = new();
        var nodeGrid = mesh.AddCartesian(Nx,Ny,extRot.LowerLeft,extRot.UpperRight);

        mesh.Transform(rot,true);
        // Grid entries at odd i and even j are used as face indices and get uSize. Entries at even
        // i and odd j get vSize below.
        for (int i = 1; i < nodeGrid.GetLength(0); i += 2)
        {
            for (int j = 0; j < nodeGrid.GetLength(1); j += 2)
            {
                mesh.FaceTargetLength[nodeGrid[i, j]] =(float) uSize;
            }
        }

        for (int i = 0; i < nodeGrid.GetLength(0); i += 2)
        {
            for (int j = 1; j < nodeGrid.GetLength(1); j += 2)
            {
                mesh.FaceTargetLength[nodeGrid[i, j]] = (float)vSize;
            }
        }


        return mesh;
    }

    public ISizeFunction GetRegionSizeFunction(bool secondary)
    {
        if (!secondary)
            return sizeFunctionU;
        else
            return sizeFunctionV;
    }
}
