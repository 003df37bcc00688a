/*
 * Reads the attributes of groups and datasets in an open file. Every read opens the owning object
 * and the attribute by name, asks for the dataspace and type, reads through H5Types, and closes
 * all handles in a finally block. ReadAttributeArray does the actual reading and converting; the
 * scalar, 2-D, Try and default-valued readers all build on it. GetAttributeNames lists names with
 * H5Aiterate2, and the type and read-all methods then reopen each attribute by that name.
 */
using System.Runtime.InteropServices;
using H5Assist.Identifiers;
using H5Assist.Native;

namespace H5Assist;

public partial class H5Reader
{
    /// <summary>Opens the group or dataset that carries attributes; the root is "/".</summary>
    protected long OpenObject(string objectName)
    {
        CheckOpen();
        objectName = Norm(objectName);
        // A negative object type means nothing is at the path, so a clear exception is thrown
        // before H5Oopen can fail.
        if (ObjectType(objectName) < 0) throw new ObjectNotFoundException(objectName);
        // The caller owns the returned handle and must close it with H5Oclose.
        return H5.Check(H5.H5Oopen(_fid, objectName, H5.P_DEFAULT), "open " + objectName);
    }

    /// <summary>
    /// Returns the attribute handle and hands the object handle back in obj; the caller closes
    /// both. H5Aexists gives 0 when absent and a negative value on error, and both count as
    /// missing; in that case the object is closed here before throwing, so nothing is left open.
    /// </summary>
    long OpenAttribute(string objectName, string attributeName, out long obj)
    {
        obj = OpenObject(objectName);
        if (H5.H5Aexists(obj, attributeName) <= 0)
        {
            H5.H5Oclose(obj);
            throw new AttributeNotFoundException(objectName, attributeName);
        }
        return H5.H5Aopen(obj, attributeName, H5.P_DEFAULT);
    }

    /// <summary>Reads an attribute's values as an array of T, converting numbers and parsing strings as needed.</summary>
    T[] ReadAttributeArray<T>(string objectName, string attributeName)
    {
        long a = OpenAttribute(objectName, attributeName, out long obj);
        long s = H5.H5Aget_space(a);
        long t = H5.H5Aget_type(a);
        try
        {
            long n = H5.H5Sget_simple_extent_npoints(s);
            Type stored = H5Types.ToClr(t);
            // Direct reads let HDF5 convert. For example, a stored int asked for as double is
            // direct. A stored string asked for as double is not direct, so it is read as strings
            // and parsed below. A stored bool asked for as int is also not direct. Asking for
            // string or object is always direct.
            bool direct = typeof(T) == typeof(string) || typeof(T) == typeof(object)
                || (stored != typeof(string) && (stored != typeof(bool) || typeof(T) == typeof(bool)) && H5Types.Native(typeof(T)) > 0);
            if (direct)
            {
                var r = new T[n];
                H5Types.Read(a, true, H5.S_ALL, H5.S_ALL, r, n);
                return r;
            }
            // The temporary array uses the stored element type, so the read needs no conversion by
            // HDF5.
            var tmp = Array.CreateInstance(stored, n);
            H5Types.Read(a, true, H5.S_ALL, H5.S_ALL, tmp, n);
            var res = new T[n];
            // Each value is converted on its own, and any conversion error propagates to the
            // caller.
            for (int i = 0; i < n; i++) res[i] = (T)H5Types.ConvertTo(tmp.GetValue(i), typeof(T));
            return res;
        }
        finally { H5.H5Tclose(t); H5.H5Sclose(s); H5.H5Aclose(a); H5.H5Oclose(obj); }
    }

    /// <summary>Reads all values of an attribute.</summary>
    public void ReadAttribute<T>(string objectName, string attributeName, ref T[] values) => values = ReadAttributeArray<T>(objectName, attributeName);

    /// <summary>Reads a 2-D attribute (a 1-D one becomes one column), e.g. a table of names and units.</summary>
    public void ReadAttribute<T>(string objectName, string attributeName, ref T[,] values)
    {
        // The attribute is opened only to learn its dimensions and is closed again before
        // ReadAttributeArray reopens it.
        long a = OpenAttribute(objectName, attributeName, out long obj);
        ulong[] dims;
        long s = H5.H5Aget_space(a);
        try { dims = SpaceDims(s); }
        finally { H5.H5Sclose(s); H5.H5Aclose(a); H5.H5Oclose(obj); }
        var flat = ReadAttributeArray<T>(objectName, attributeName);
        // A scalar dataspace has no dimensions and becomes one row.
        int rows = dims.Length > 0 ? (int)dims[0] : 1;
        // For example, dims [3,2] with 6 values gives 3 rows of 2, and dims [4] gives 4 rows of 1.
        // When rows is 0, cols is set to 0 instead of dividing by zero.
        int cols = rows == 0 ? 0 : flat.Length / rows;
        values = new T[rows, cols];
        H5Types.CopyFlat(flat, values);
    }

    /// <summary>Reads the first (usually only) value of an attribute.</summary>
    public void ReadAttribute<T>(string objectName, string attributeName, ref T value) => value = ReadAttributeScalar<T>(objectName, attributeName);

    public void ReadAttributeScalar<T>(string objectName, string attributeName, ref T value) => value = ReadAttributeScalar<T>(objectName, attributeName);

    public T ReadAttributeScalar<T>(string objectName, string attributeName)
    {
        var v = ReadAttributeArray<T>(objectName, attributeName);
        // An attribute that exists but holds no values is reported as not found.
        if (v.Length == 0) throw new AttributeNotFoundException(objectName, attributeName);
        return v[0];
    }

    /// <summary>Reads an attribute's first value; false (value unchanged) when it is missing or cannot be converted.</summary>
    public bool TryReadAttributeScalar<T>(string objectName, string attributeName, ref T value)
    {
        // The existence check comes first, so a missing attribute returns false instead of
        // throwing.
        if (!ExistsAsAttribute(objectName, attributeName)) return false;
        try
        {
            var v = ReadAttributeArray<T>(objectName, attributeName);
            // An empty attribute returns false and leaves value unchanged.
            if (v.Length == 0) return false;
            value = v[0];
            return true;
        }
        catch (Exception ex) when (ex is FormatException || ex is InvalidCastException || ex is OverflowException || ex is ArgumentException) { return false; }
    }

    /// <summary>Reads all values of an attribute; false (values unchanged) when it is missing.</summary>
    public bool TryReadAttribute<T>(string objectName, string attributeName, ref T[] values)
    {
        if (!ExistsAsAttribute(objectName, attributeName)) return false;
        // ArgumentException is not caught here, so it reaches the caller.
        try { values = ReadAttributeArray<T>(objectName, attributeName); return true; }
        catch (Exception ex) when (ex is FormatException || ex is InvalidCastException || ex is OverflowException) { return false; }
    }

    /// <summary>
    /// v starts at defaultValue, and defaultValue is returned again whenever the read fails or the
    /// attribute is missing.
    /// </summary>
    public string TryReadStringAttributeScalar(string objectName, string attributeName, string defaultValue = "")
    {
        string v = defaultValue;
        return TryReadAttributeScalar(objectName, attributeName, ref v) ? v : defaultValue;
    }

    /// <summary>
    /// The NaN default lets callers tell a missing or unreadable value from a real number.
    /// </summary>
    public float TryReadSingleAttributeScalar(string objectName, string attributeName, float defaultValue = float.NaN)
    {
        float v = defaultValue;
        return TryReadAttributeScalar(objectName, attributeName, ref v) ? v : defaultValue;
    }

    /// <summary>Reads an enum attribute stored by WriteEnum (its name) or as its number.</summary>
    public bool TryReadEnum<TEnum>(string objectName, string attributeName, ref TEnum value) where TEnum : struct, Enum
    {
        string s = null;
        // The attribute is read as text, so a numeric attribute arrives as its digits.
        if (!TryReadAttributeScalar(objectName, attributeName, ref s) || string.IsNullOrWhiteSpace(s)) return false;
        // The parse ignores case and accepts either a member name or a number, for example "red"
        // or "2".
        if (!Enum.TryParse(s.Trim(), true, out TEnum parsed)) return false;
        value = parsed;
        return true;
    }

    /// <summary>
    /// This matches the native attribute-iteration callback, and returning 0 lets the iteration
    /// continue.
    /// </summary>
    unsafe delegate int AttrNameCallback(long loc, nint name, nint info, nint data);

    /// <summary>The names of the attributes of a group or dataset, in name order.</summary>
    public unsafe List<string> GetAttributeNames(string objectName)
    {
        var names = new List<string>();
        // A missing object yields an empty list instead of an exception.
        if (ObjectType(objectName) < 0) return names;
        long obj = OpenObject(objectName);
        try
        {
            AttrNameCallback cb = (loc, name, info, data) => { names.Add(Marshal.PtrToStringUTF8(name)); return 0; };
            ulong idx = 0;
            // Index type 0 and order 0 select name order, ascending.
            H5.H5Aiterate2(obj, 0, 0, &idx, Marshal.GetFunctionPointerForDelegate(cb), 0);
            // The function pointer does not keep the delegate alive, so it must stay reachable
            // until the native iteration returns.
            GC.KeepAlive(cb);
        }
        finally { H5.H5Oclose(obj); }
        return names;
    }

    /// <summary>Each attribute's name with the .NET type of its values.</summary>
    public Dictionary<string, Type> GetAttributeNamesAndTypes(string objectName)
    {
        var result = new Dictionary<string, Type>();
        foreach (var n in GetAttributeNames(objectName))
        {
            long a = OpenAttribute(objectName, n, out long obj);
            long t = H5.H5Aget_type(a);
            // ToClr maps the stored HDF5 type to the .NET type that is reported.
            result[n] = H5Types.ToClr(t);
            H5.H5Tclose(t); H5.H5Aclose(a); H5.H5Oclose(obj);
        }
        return result;
    }

    /// <summary>
    /// Every attribute of a group or dataset: a scalar attribute gives its value, others an array of their element type.
    /// </summary>
    public Dictionary<string, object> ReadAllAttributes(string objectName)
    {
        var result = new Dictionary<string, object>();
        foreach (var n in GetAttributeNames(objectName))
        {
            long a = OpenAttribute(objectName, n, out long obj);
            long s = H5.H5Aget_space(a);
            long t = H5.H5Aget_type(a);
            try
            {
                Type et = H5Types.ToClr(t);
                // Attributes mapped to object or to a compound type are left out; continue still
                // runs the finally block, which closes their handles.
                if (et == typeof(object) || et == typeof(CompoundFieldDefinition)) continue;
                long count = H5.H5Sget_simple_extent_npoints(s);
                var arr = Array.CreateInstance(et, count);
                H5Types.Read(a, true, H5.S_ALL, H5.S_ALL, arr, count);
                // Only a scalar dataspace holding one value is unwrapped; a simple dataspace with
                // one element still yields a 1-element array.
                result[n] = H5.H5Sget_simple_extent_type(s) == H5.S_SCALAR && count == 1 ? arr.GetValue(0) : arr;
            }
            finally { H5.H5Tclose(t); H5.H5Sclose(s); H5.H5Aclose(a); H5.H5Oclose(obj); }
        }
        return result;
    }
}
