/*
 * Collects the errors found while building a mesh and turns them into a text report. Messages are
 * grouped with an element type and a set of indexes, while mesh error lists are stored per index;
 * each AddError call sets Success to false. Both dictionaries start null, are created on first use
 * under their own locks, and are read under those same locks.
 */
using Geospatial.Vectors.MeshTopology;
using System.Collections.Concurrent;
using System.Text;

namespace Geospatial.Vectors.Topology;

public class ConceptualMeshResult
{
    public bool Success = true;
    private readonly object _errorLock = new object();
    private readonly object _meshErrorLock = new object();

    public Dictionary<string, Tuple<TopologyPrincipleElementType, HashSet<int>>> Errors;
    public Dictionary<int, List<DynamicMeshError>> MeshErrors;
    public TimeSpan BuildDuration;

    public void AddError(string msg, TopologyPrincipleElementType type, int index)
    {
        Success = false;

        lock (_errorLock)
        {
            Errors ??= new Dictionary<string, Tuple<TopologyPrincipleElementType, HashSet<int>>>();
            // The first call for a message fixes its element type; later calls only add the index.
            // For example, adding "gap" for index 3 twice and then for index 5 gives {3,5}.
            if (!Errors.TryGetValue(msg, out var connections))
            {
                connections = new Tuple<TopologyPrincipleElementType, HashSet<int>>(type, new HashSet<int>());
                Errors[msg] = connections;
            }
            connections.Item2.Add(index);
        }
    }
    public void AddError(int cIdx, List<DynamicMeshError> errors)
    {
        Success = false;
        lock (_meshErrorLock)
        {
            MeshErrors ??= new Dictionary<int, List<DynamicMeshError>>();
            // A second call with the same cIdx replaces the earlier list.
            MeshErrors[cIdx] = errors;
        }
    }

    public string GetDiagnosticString()
    {
        var sb = new StringBuilder();
        sb.AppendLine($"Conceptual Mesh Success: {Success}");
        sb.AppendLine($"Time Elapsed: {BuildDuration}");
        // A section is left out while nothing has been added to it.
        if (Errors != null)
        {
            lock (_errorLock)
            {
                foreach (var err in Errors)
                {
                    sb.AppendLine($"Error: {err.Key}  [{err.Value.Item1}]");
                    sb.AppendLine($"  Indexes: {{{string.Join(',', err.Value.Item2)}}}");
                }
            }
        }

        if (MeshErrors != null)
        {
            lock (_meshErrorLock)
            {
                foreach (var err in MeshErrors)
                {
                    sb.AppendLine($"{err.Key}: {string.Join(',', err.Value.Select(s => $"{s.element}:{s.errorType}"))}");
                }
            }
        }

        return sb.ToString();
    }
}
