/*
 * Builds a one-cell SlidingMesh for a conceptual-mesh region that contains a junction of
 * centerlines. Generate runs the steps in order, because each needs the state left by the one
 * before. FindNode picks the centerline node inside the region. ExtractBranches walks outward from
 * that node along each centerline until it meets the region boundary. AddCellAndConstraints copies
 * the region's faces and forms the cell, which Generate then retypes as a junction.
 */
using System;
using System.Collections.Generic;
using System.Numerics;
using Geospatial.IO;
using Utility.Logging;
using Utility.Progress;

namespace Geospatial.Vectors.MeshTopology;

public class OneDJunction : PatchCommon, IRegionGenerator
{
    public int cmeshNode;
    
    public struct Branch
    {
        public Polyline centerline;
        public HalfEdge entry;
    }

    public List<Branch> branches { get; private set; }
    
    public OneDJunction(ConceptualMesh mesh, int cIdx) : base(mesh, cIdx) { }
    
    public SlidingMesh Generate(Action<SlidingMesh> Progress = null, ProgressReporter reporter = null)
    {
        result = new SlidingMesh();
        
        cmeshNode = FindNode();
        ExtractBranches();

        // AddCellAndConstraints types the cell as CELL_1D_REACH; the next line overwrites that
        // with CELL_1D_JUNCTION.
        int cellIdx = AddCellAndConstraints();

        result.CellTypes[cellIdx] = SlidingMesh.CellType.CELL_1D_JUNCTION;
        
        return result;
    }

    public int AddCellAndConstraints()
    {
        result.AddFacesFromConceptualMesh(cmesh, regionIdx);
        result.AddCellsFromFaces();

        // Index 0 is used because the cell is built in a freshly created mesh.
        int cellIdx = 0;
        
        result.CellTypes[cellIdx] = SlidingMesh.CellType.CELL_1D_REACH;

        return cellIdx;
    }

    /// <summary>
    /// Returns the first centerline node whose point lies inside the region polygon. If no node
    /// lies inside, finalNode[0] throws.
    /// </summary>
    public int FindNode()
    {
        var cpoly = cmesh.CellSimplePolygon(regionIdx);
        List<int> finalNode = new List<int>();
        foreach (var nIdx in cmesh.CenterlineNodes())
        {
            if (cpoly.Contains(cmesh.NodePoints[nIdx]))
            {
                finalNode.Add(nIdx);
            }
        }

        return finalNode[0];
    }
    
    /// <summary>
    /// For each half-edge leaving the junction node, joins consecutive conceptual faces into one
    /// polyline until a piece crosses a face of the region's boundary. The walk is capped at
    /// FaceCount steps so that a closed loop cannot run forever.
    /// </summary>
    protected void ExtractBranches()
    {
        branches = new List<Branch>();

        foreach (var hedge in cmesh.NodeToHalfEdges(cmeshNode))
        {
            var subcenterlines = new List<Polyline>();
            var branch = new Branch();

            var curHedge = hedge;
            int loopCount;
            for (loopCount = 0; loopCount < cmesh.FaceCount; loopCount++)
            {
                var subLine = cmesh.FaceRawLine[curHedge.fIdx];
                if (curHedge.orient == 1)
                {
                    // The line is cloned before it is reversed, so the conceptual mesh's stored
                    // line is left unchanged.
                    subLine = subLine.Clone();
                    subLine.Reverse();
                }

                bool atCell = false;
                foreach (var cellHedge in cmesh.CellFaces[regionIdx])
                {
                    var cellLine = cmesh.FaceRawLine[cellHedge.fIdx];

                    var intxs = subLine.GetAllIntersections(cellLine).ToList();
                    if (intxs.Count > 0)
                    {
                        var pt = intxs[0];
                        
                        // The piece is cut before its first crossing, and this boundary half-edge
                        // becomes the entry. If more than one boundary face is crossed, the last
                        // one checked wins.
                        subLine = subLine.SubsectionBefore(pt.AIntersection);

                        branch.entry = cellHedge;

                        atCell = true;
                    }
                }
                
                subcenterlines.Add(subLine);
                
                if (atCell)
                    break;

                curHedge = cmesh.HalfEdgeNextByNode(curHedge);
            }

            branch.centerline = Polyline.Concatenate(subcenterlines);

            branches.Add(branch);
        }
    }



}
