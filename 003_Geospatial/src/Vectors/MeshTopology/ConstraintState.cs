namespace Geospatial.Vectors.MeshTopology;

/// <summary>
/// Both values are explicitly negative. Changing them alters any stored or compared numbers.
/// </summary>
public enum ConstraintState
{
    FREE=-1,
    FIXED=-2
}
