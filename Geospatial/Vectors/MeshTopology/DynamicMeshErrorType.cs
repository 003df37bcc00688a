/*
 * Error categories for dynamic mesh checks, covering null, nonfinite or duplicate points, face,
 * cell and node cross-reference mismatches, constraints, nonpositive cell area, sides, cell type
 * and invalid face geometry.
 */
namespace Geospatial.Vectors.MeshTopology {
    public enum DynamicMeshErrorType {
        NULL_POINT,
        NONFINITE_POINT,
        DUPLICATE_POINT,
        FACE_INVALID_NODE,
        FACE_INVALID_CELL,
        FACE_CELL_MISMATCH,
        HALFEDGE_MISMATCH,
        CELL_INVALID_FACE,
        CELL_FACE_MISMATCH,
        CELL_NONPOSITIVE_AREA,
        FACE_NODE_MISMATCH,
        NODE_FACE_MISMATCH,
        NODE_CONSTRAINT,
        FACE_CONSTRAINT,
        BAD_SIDES,
        BAD_CELL_TYPE,
        FACE_GEOMETRY_INVALID,
    }
}
