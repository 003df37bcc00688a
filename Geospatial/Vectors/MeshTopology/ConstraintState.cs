namespace Geospatial.Vectors.MeshTopology;

/// <summary>
/// All values are explicitly negative (constraint indices are 0 and up). Changing them alters any
/// stored or compared numbers.
/// </summary>
public enum ConstraintState
{
    FREE=-1,
    FIXED=-2,
    FIXED_ANGLE=-3
}
