using System.Collections.Generic;

namespace Geospatial.Rendering.Systems.Vector;

/// <summary>
/// This is a simple wrapper around long that can be used to help
/// prevent mistakes when interacting with the vector manager. There are multiple UID
/// types in the system, now, and this is an attempt to ensure the provided ID is
/// the correct type.
///
/// The validity of the provided ID is not guaranteed.
/// </summary>
public struct VectorID
{
    /// <summary>
    /// Equality uses only the ID value. The hash comes from the struct's default GetHashCode over
    /// the same single field.
    /// </summary>
    public class Comparer : IEqualityComparer<VectorID>
    {
        public bool Equals(VectorID x, VectorID y) => x.ID == y.ID;
        public int GetHashCode(VectorID obj) => obj.GetHashCode();
    }

    /// <summary>
    /// Zero means "no vector"; a default VectorID is therefore null.
    /// </summary>
    public const long NullVal = 0;

    /// <summary>
    /// The null identifier under the names callers use for "no vector yet".
    /// </summary>
    public static readonly VectorID Zero = new(NullVal), InvalidVectorID = Zero, UNASSIGNED = Zero;

    private long _id;

    public long ID => _id;

    /// <summary>
    /// NOTE: Internal use only. This should never be called from another assembly.
    /// </summary>
    public VectorID()
    {
        _id = NullVal;
    }

    /// <summary>
    /// NOTE: Internal use only. This should never be called from another assembly.
    /// </summary>
    public VectorID(long id)
    {
        _id = id;
    }

    public bool IsNull()
    {
        return _id == NullVal;
    }

    /// <summary>
    /// These implicit conversions let a long and a VectorID be used in place of each other.
    /// </summary>
    public static implicit operator VectorID(long id) => new(id);

    public static implicit operator long(VectorID id) => id._id;
}
