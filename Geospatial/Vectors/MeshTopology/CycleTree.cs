/*
 * Arranges the closed cycles of a DynamicMesh into a containment tree and attaches open linear
 * features to the cycles holding them. CreateCycleTree gets both from mesh.FindCycles, sorts the
 * cycles by descending absolute area and inserts each from a node-less root. Each one descends
 * into whichever child encloses it, as judged by RelatePolygons. Linear features found on their
 * own are then pushed to the deepest cycle whose polygon contains them, or stay on the root.
 */
namespace Geospatial.Vectors.MeshTopology;

public class CycleTree : IComparable<CycleTree>
{
    // X/Y are in the same projection, which is the projection of the DynamicMesh
    public List<int> nodes;
    public HashSet<int> nodeSet;
    public Polygon poly;
    public List<CycleTree> children;

    /// <summary>
    /// On a cycle, the open node paths it holds; on the root, those inside no cycle.
    /// </summary>
    public List<LinearFeature> linearFeatures;

    // for the root node of the cycle tree, returns greater than 0
    public double cwArea => poly.Area;

    /// <summary>
    /// The polygon follows the mesh points of nodes in order, and each inner list of linearFeatures
    /// becomes one LinearFeature.
    /// </summary>
    public CycleTree(List<int> nodes, DynamicMesh mesh, List<List<int>> linearFeatures = null)
    {
        // preprocessing the loop into a polygon would make containment queries faster
        poly = new Polygon(nodes.Select(i => mesh.NodePoints[i]));
        this.nodes = nodes;
        nodeSet = new HashSet<int>(nodes);
        children = new List<CycleTree>();
        this.linearFeatures = new List<LinearFeature>();
        if (linearFeatures != null)
        {
            foreach (var lf in linearFeatures)
            {
                this.linearFeatures.Add(new(lf, mesh));
            }
        }
    }

    /// <summary>
    /// A null nodes list marks the root, which SummaryHelper, Insert and InsertLinearFeature test
    /// for. Because poly and nodeSet stay null, Congruent, RelatePolygons and CompareTo must not be
    /// called on it.
    /// </summary>
    private CycleTree()
    {
        //  only used as a hack for creating the root cycle tree
        poly = null;
        nodes = null;
        children = new List<CycleTree>();
        linearFeatures = new List<LinearFeature>();
    }

    public string Summary()
    {
        List<string> accum = new();
        SummaryHelper("", accum);
        return string.Join('\n', accum);
    }
    /// <summary>
    /// Writes one line per cycle, indented two more spaces per level.
    /// </summary>
    private void SummaryHelper(string prefix, List<string> accum)
    {
        if (nodes == null)
        {
            accum.Add($"{prefix}root  {linearFeatures.Count} linear features");
        } else
        {
            accum.Add($"{prefix}cwArea: {cwArea} {nodes.Count} nodes  {linearFeatures.Count} linear features");
        }
        string childPrefix = "  " + prefix;
        foreach (var child in children)
        {
            child.SummaryHelper(childPrefix, accum);
        }
    }
    /// <summary>
    /// Returns false when this cycle does not contain item, so the caller tries the next sibling;
    /// the root takes everything. Sorted insertion puts an enclosing cycle in the tree before
    /// anything inside it.
    /// </summary>
    private bool Insert(CycleTree item, DynamicMesh mesh)
    {
        if (nodes != null)
        {
            var relation = RelatePolygons(item, mesh);
            // A congruent cycle, which CompareTo orders after its positive twin, becomes a direct
            // child without descending.
            if (relation == CycleRelationship.CONGRUENT)
            {
                children.Add(item);
                return true;
            }
            else if (relation == CycleRelationship.SUPERSET)
            {
                foreach (var child in children)
                {
                    if (child.Insert(item, mesh))
                        return true;
                }
                children.Add(item);
                return true;
            }
            else
                return false;
        }
        else
        {
            foreach (var child in children)
            {
                if (child.Insert(item, mesh))
                    return true;
            }
            children.Add(item);
            return true;
        }
    }

    /// <summary>
    /// Stores the feature on the deepest cycle whose polygon contains its polyline; the root
    /// returns false when no child takes it.
    /// </summary>
    private bool InsertLinearFeature(LinearFeature linearFeature)
    {
        if (nodes != null)
        {
            if (poly.Contains(linearFeature.polyline))
            {
                foreach (var child in children)
                {
                    if (child.InsertLinearFeature(linearFeature))
                        return true;
                }
                linearFeatures.Add(linearFeature);
                return true;
            }
            else
                return false;
        }
        else
        {
            foreach (var child in children)
            {
                if (child.InsertLinearFeature(linearFeature))
                    return true;
            }
            return false;
        }
    }

    // Creates a CycleTree and returns the root.
    // The root has no nodes and null polygon
    public static CycleTree CreateCycleTree(DynamicMesh mesh)
    {
        // cycles and linearFeatures are read as parallel lists, and an empty cycle marks an entry
        // that holds only linear features.
        var cycles = mesh.FindCycles(mesh.NodeCount, out var linearFeatures, false, true);
        List<CycleTree> trees = new();
        CycleTree root = new CycleTree();
        for (int i = 0; i < cycles.Count; i++)
        {
            if (cycles[i].Count == 0)  // linear feature
            {
                foreach (var lfs in linearFeatures[i])
                {
                    root.linearFeatures.Add(new(lfs, mesh));
                }
            }
            else
            {
                trees.Add(new(cycles[i], mesh, linearFeatures[i]));
            }
        }
        // maintain the convention that each cycle tree is ordered 
        // so that Greater than 0 area encloses less than 0 area

        trees.Sort();//  sorts in descending absolute area
                     //  equal is not possible, so if two cycles are congruent, return a non-zero comparison

        foreach (var tree in trees)
        {
            bool sit = root.Insert(tree, mesh);
        }

        // move linear features of the children into cycles that are not positive
        foreach (var ct in trees)
        {
            // Cycles with non-positive area take over their direct children's linear features,
            // leaving the children none.
            if (ct.cwArea > 0) continue;
            foreach (var child0 in ct.children)
            {
                ct.linearFeatures.AddRange(child0.linearFeatures);
                child0.linearFeatures.Clear();
            }
        }

        // process lfs already in root
        List<LinearFeature> newRootLfs = new();
        // Only the root's own features are pushed down here; features attached to a cycle during
        // construction are not re-placed.
        foreach (var lf in root.linearFeatures)
        {
            bool isChildOfPolygon = root.InsertLinearFeature(lf);
            if (!isChildOfPolygon)
                newRootLfs.Add(lf);  // will remain in the root.linearFeatures 
        }
        root.linearFeatures = newRootLfs;

        return root;
    }

    /// <summary>
    /// Checks for the same loop, possibly reversed: equal length and extent first, then nodes[0] is
    /// located in other and both lists are walked in step.
    /// </summary>
    public bool Congruent(CycleTree other)
    {
        int nN = nodes.Count;
        if (nN != other.nodes.Count) return false;
        if (poly.Extent != other.poly.Extent) return false;
        int idx = 0;
        int idx2 = 0;
        for (; idx2 < nN; idx2++)
        {
            if (nodes[idx] == other.nodes[idx2])
                break;
        }
        if (idx2 == nN) return false;
        // Opposite area signs mean opposite orientation, so other is walked backwards, and adding
        // nN keeps the index non-negative. Example: [1,2,3] against [3,2,1] gives idx2 2, then
        // other indices 2, 1, 0, all matching.
        int direction = (poly.Area * other.poly.Area) < 0 ? -1 : 1;
        for (int i = 0; i < nodes.Count; i++)
        {
            int idx3 = (nN + idx2 + i * direction) % nodes.Count;
            if (nodes[i] != other.nodes[idx3]) return false;
        }
        return true;
    }

    public enum CycleRelationship
    {
        CONGRUENT,  // the cycles have the same nodes, either clockwise or counterclockwise
        SUPERSET,
        SUBSET,
        DISJOINT,
    };

    /// <summary>
    /// Returns SUBSET when a node only this cycle has lies inside other's polygon, and SUPERSET
    /// when a node only other has lies inside this one; only the first such node is tested.
    /// Otherwise, differences both ways mean DISJOINT, no difference means CONGRUENT, and a
    /// one-sided difference makes the cycle with extra nodes the container.
    /// </summary>
    public CycleRelationship RelatePolygons(CycleTree other, DynamicMesh mesh)
    {
        var diff1 = nodeSet.Except(other.nodeSet);
        if (diff1.Any())
        {
            int pntIdx = diff1.First();
            if (other.poly.Contains(mesh.NodePoints[pntIdx]))
                return CycleRelationship.SUBSET;
        }
        var diff2 = other.nodeSet.Except(nodeSet);
        if (diff2.Any())
        {
            int pntIdx = diff2.First();
            if (poly.Contains(mesh.NodePoints[pntIdx]))
                return CycleRelationship.SUPERSET;
        }
        if (diff1.Any() && diff2.Any())
            return CycleRelationship.DISJOINT;
        else if (!diff1.Any() && !diff2.Any())
            return CycleRelationship.CONGRUENT;
        else if (diff1.Any())
            return CycleRelationship.SUPERSET;
        else if (!diff1.Any() && diff2.Any())
            return CycleRelationship.SUBSET;
        throw new DynamicMeshException("Failed to relate two cycles");
    }

    /// <summary>
    /// Descending absolute area puts enclosing cycles first in List.Sort. Congruent cycles order
    /// positive area first, and congruent cycles of equal sign throw.
    /// </summary>
    public int CompareTo(CycleTree other)
    {
        if (ReferenceEquals(this, other))
            return 0;
        // guarantee unique comparisons
        if (Congruent(other))
        {
            if (cwArea > 0 && other.cwArea < 0)
                return -1;
            else if (cwArea < 0 && other.cwArea > 0)
                return 1;
            throw new DynamicMeshException("Duplicate cycles");
        }
        if (Math.Abs(cwArea) < Math.Abs(other.cwArea))
            return 1;
        else if (Math.Abs(cwArea) > Math.Abs(other.cwArea))
            return -1;
        else
            return 0;
    }

    /// <summary>
    /// A path of mesh node indices together with the polyline through their points.
    /// </summary>
    public struct LinearFeature
    {
        public List<int> nodes;
        public Polyline polyline;

        public LinearFeature(List<int> nodes, DynamicMesh mesh)
        {
            this.nodes = nodes;
            polyline = new Polyline(nodes.Select(i => mesh.NodePoints[i]));
        }
    }

}
