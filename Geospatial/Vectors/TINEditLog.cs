/*
 * Tracks the net changes made to a TIN's edges and triangles since the last Clear, in four sets
 * keyed independently of how callers order the vertices. Each Log call first cancels a pending
 * opposite entry: deleting something logged as created just forgets the creation, and adding
 * something logged as deleted forgets the deletion. After any edit sequence, the created and
 * deleted sets therefore hold only the difference from the starting state.
 */
using Microsoft.Extensions.Logging;

namespace Geospatial.Vectors;

public class TinEditLog
{
    public IEnumerable<Tuple<int,int>> CreatedEdges => _createdEdges;
    public IEnumerable<Tuple<int,int>> DeletedEdges => _deletedEdges;
    public IEnumerable<Tuple<int,int,int>> CreatedTriangles => _createdTriangles;
    public IEnumerable<Tuple<int,int,int>> DeletedTriangles => _deletedTriangles;

    private HashSet<Tuple<int, int>> _deletedEdges = new();
    private HashSet<Tuple<int, int>> _createdEdges = new();
    private HashSet<Tuple<int, int, int>> _createdTriangles = new();
    private HashSet<Tuple<int, int, int>> _deletedTriangles = new();


    public void LogDeleteEdge(int pA, int pB)
    {
        // Example: LogAddEdge(3,7) then LogDeleteEdge(7,3) leaves both edge sets empty, since both
        // map to key (3,7).
        var key = Key(pA, pB);
        if (_createdEdges.Contains(key))
        {
            _createdEdges.Remove(key);
        }
        else
        {
            _deletedEdges.Add(key);
        }
    }
    
    public void LogAddEdge(int pA, int pB)
    {
        var key = Key(pA, pB);
        if (_deletedEdges.Contains(key))
        {
            _deletedEdges.Remove(key);
        }
        else
        {
            _createdEdges.Add(key);
        }
    }
    
    public void LogDeleteTriangle(TriangleDefinition triDef)
    {
        var key = Key(triDef);
        if (_createdTriangles.Contains(key))
        {
            _createdTriangles.Remove(key);
        }
        else
        {
            _deletedTriangles.Add(key);
        }
    }
    
    public void LogAddTriangle(TriangleDefinition triDef)
    {
        var key = Key(triDef);
        if (_deletedTriangles.Contains(key))
        {
            _deletedTriangles.Remove(key);
        }
        else
        {
            _createdTriangles.Add(key);
        }
    }

    /// <summary>
    /// Puts the smaller vertex first so (5,2) and (2,5) map to the same key; Tuple compares by
    /// value in the sets.
    /// </summary>
    private Tuple<int,int> Key(int pA, int pB)
    {
        if (pA < pB) return new Tuple<int, int>(pA, pB);
        return new Tuple<int, int>(pB, pA);
    }

    /// <summary>
    /// Rotates the smallest vertex to the front while keeping the cyclic order, so (4,1,9) and
    /// (9,4,1) both become (1,9,4), but the opposite winding (1,4,9) is a different key.
    /// </summary>
    private Tuple<int, int, int> Key(TriangleDefinition triDef)
    {
        if (triDef.p0 < triDef.p1 && triDef.p0 < triDef.p2) return new Tuple<int, int, int>(triDef.p0, triDef.p1, triDef.p2);
        if (triDef.p1 < triDef.p0 && triDef.p1 < triDef.p2) return new Tuple<int, int, int>(triDef.p1, triDef.p2, triDef.p0);
        return new Tuple<int, int, int>(triDef.p2, triDef.p0, triDef.p1);
    }

    /// <summary>
    /// Resets the baseline: later edits are logged relative to the mesh as it stands now.
    /// </summary>
    public void Clear()
    {
        _deletedEdges.Clear();
        _createdEdges.Clear();
        _deletedTriangles.Clear();
        _createdTriangles.Clear();
    }
}
