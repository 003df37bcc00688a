/*
 * Converts between .NET element types and HDF5 types, and moves arrays of any rank between managed
 * memory and datasets or attributes. Read and Write pick a path by the array's element type.
 * Strings use a C-string memory type sized from the file type, either variable-length pointers or
 * fixed-width null-padded bytes. Booleans use a byte buffer, with the FALSE/TRUE enum type only
 * when the stored type is that enum. Object arrays are read as the CLR type of the stored type,
 * and other primitives are pinned and passed to HDF5 with their native type. Io alone chooses
 * between attribute and dataset calls, and CopyFlat and Flat convert between multi-rank arrays and
 * flat row-major buffers.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using H5Assist.Identifiers;

namespace H5Assist.Native;

/// <summary>
/// Maps .NET element types to HDF5 types and moves arrays of any rank between managed memory and
/// datasets or attributes (numbers through HDF5's own conversion, strings fixed-length or variable-length).
/// </summary>
internal static unsafe class H5Types
{
    /// <summary>The native HDF5 type for a primitive .NET type (not to be closed), or -1.</summary>
    internal static long Native(Type t)
    {
        H5.EnsureOpen();
        // Enums map by their underlying type, so an int-backed enum gets T_NATIVE_INT.
        if (t.IsEnum) t = Enum.GetUnderlyingType(t);
        if (t == typeof(double)) return H5.T_NATIVE_DOUBLE;
        if (t == typeof(float)) return H5.T_NATIVE_FLOAT;
        if (t == typeof(int)) return H5.T_NATIVE_INT;
        if (t == typeof(long)) return H5.T_NATIVE_LLONG;
        if (t == typeof(short)) return H5.T_NATIVE_SHORT;
        // bool shares the unsigned byte type, one byte per value.
        if (t == typeof(byte) || t == typeof(bool)) return H5.T_NATIVE_UCHAR;
        if (t == typeof(sbyte)) return H5.T_NATIVE_SCHAR;
        if (t == typeof(uint)) return H5.T_NATIVE_UINT;
        if (t == typeof(ulong)) return H5.T_NATIVE_ULLONG;
        // char is stored as its 16-bit code unit.
        if (t == typeof(ushort) || t == typeof(char)) return H5.T_NATIVE_USHORT;
        // -1 marks an unsupported type such as string or decimal; ReadPrimitive, Write and
        // FileType turn it into IncorrectTypeException.
        return -1;
    }

    /// <summary>The .NET type that holds values of an HDF5 type.</summary>
    internal static Type ToClr(long type)
    {
        int cls = H5.H5Tget_class(type);
        int size = (int)H5.H5Tget_size(type);
        switch (cls)
        {
            case H5.T_INTEGER:
            case H5.T_ENUM:
            case H5.T_BITFIELD:
                // For integers and bitfields the sign comes from the type itself; for enums it is
                // replaced below by the sign of the base type.
                bool unsigned = cls != H5.T_ENUM && H5.H5Tget_sign(type) == H5.T_SGN_NONE;
                // A one-byte FALSE/TRUE enum becomes bool before the size mapping could turn it
                // into byte or sbyte.
                if (cls == H5.T_ENUM && size == 1 && IsBoolEnum(type)) return typeof(bool);
                if (cls == H5.T_ENUM)
                {
                    long sup = H5.H5Tget_super(type);
                    unsigned = H5.H5Tget_sign(sup) == H5.T_SGN_NONE;
                    H5.H5Tclose(sup);
                }
                // Any size other than 1, 2 or 4 maps to 64 bits, e.g. a 3-byte integer becomes
                // long or ulong.
                return size switch
                {
                    1 => unsigned ? typeof(byte) : typeof(sbyte),
                    2 => unsigned ? typeof(ushort) : typeof(short),
                    4 => unsigned ? typeof(uint) : typeof(int),
                    _ => unsigned ? typeof(ulong) : typeof(long)
                };
            // Any float that is not 4 bytes wide is held as double.
            case H5.T_FLOAT: return size == 4 ? typeof(float) : typeof(double);
            case H5.T_STRING: return typeof(string);
            case H5.T_COMPOUND: return typeof(CompoundFieldDefinition);
            case H5.T_OPAQUE: return typeof(byte);
            default: return typeof(object);
        }
    }

    /// <summary>True for a two-member enum named FALSE and TRUE, the way booleans are stored in compound fields.</summary>
    static bool IsBoolEnum(long type)
    {
        if (H5.H5Tget_nmembers(type) != 2) return false;
        var names = new string[2];
        for (uint i = 0; i < 2; i++)
        {
            // Each member name is allocated by HDF5, copied, upper-cased so that any casing
            // matches, and then freed.
            nint p = H5.H5Tget_member_name(type, i);
            names[i] = Marshal.PtrToStringUTF8(p)?.ToUpperInvariant();
            H5.H5free_memory(p);
        }
        // Member order does not matter: TRUE before FALSE also counts.
        return names.Contains("FALSE") && names.Contains("TRUE");
    }

    /// <summary>
    /// The type id opened here is closed in the finally block, whatever the result.
    /// </summary>
    static bool StoredAsBool(long obj, bool attr)
    {
        long t = TypeOf(obj, attr);
        try { return H5.H5Tget_class(t) == H5.T_ENUM && ToClr(t) == typeof(bool); }
        finally { H5.H5Tclose(t); }
    }

    static long TypeOf(long obj, bool attr) => attr ? H5.H5Aget_type(obj) : H5.H5Dget_type(obj);

    /// <summary>
    /// Attributes are always transferred whole, so memSpace and fileSpace only matter for datasets.
    /// </summary>
    static int Io(long obj, bool attr, bool write, long memType, long memSpace, long fileSpace, void* buf)
    {
        if (attr) return write ? H5.H5Awrite(obj, memType, buf) : H5.H5Aread(obj, memType, buf);
        return write ? H5.H5Dwrite(obj, memType, memSpace, fileSpace, H5.P_DEFAULT, buf)
                     : H5.H5Dread(obj, memType, memSpace, fileSpace, H5.P_DEFAULT, buf);
    }

    /// <summary>
    /// Reads count values of the selection into dest (an array of any rank, in row-major element order).
    /// </summary>
    internal static void Read(long obj, bool attr, long memSpace, long fileSpace, Array dest, long count)
    {
        Type et = dest.GetType().GetElementType();
        if (et == typeof(string))
        {
            // Strings are read flat, then spread into dest, which may have any rank.
            var s = ReadStrings(obj, attr, memSpace, fileSpace, count);
            CopyFlat(s, dest);
            return;
        }
        if (et == typeof(bool))
        {
            // Booleans pass through bytes: with the enum memory type when the file holds
            // FALSE/TRUE, otherwise as stored numbers read into unsigned bytes; any nonzero byte
            // becomes true.
            var b = new byte[count];
            if (StoredAsBool(obj, attr))
            {
                long bt = H5.CreateBoolType();
                try { fixed (byte* p = b) H5.Check(Io(obj, attr, false, bt, memSpace, fileSpace, p), "read"); }
                finally { H5.H5Tclose(bt); }
            }
            else ReadPrimitive(obj, attr, memSpace, fileSpace, b, typeof(byte));
            CopyFlat(b.Select(v => v != 0).ToArray(), dest);
            return;
        }
        if (et == typeof(object))
        {
            // For object arrays the stored type chooses a concrete array, e.g. a signed 4-byte
            // integer gives int[]; that array is read recursively and then copied into dest as
            // boxed values.
            long ft = TypeOf(obj, attr);
            Type clr = ToClr(ft); H5.H5Tclose(ft);
            var tmp = Array.CreateInstance(clr, count);
            Read(obj, attr, memSpace, fileSpace, tmp, count);
            CopyFlat(tmp, dest);
            return;
        }
        ReadPrimitive(obj, attr, memSpace, fileSpace, dest, et);
    }

    static void ReadPrimitive(long obj, bool attr, long memSpace, long fileSpace, Array dest, Type et)
    {
        long mt = Native(et);
        if (mt < 0) throw new IncorrectTypeException(et.Name, typeof(double));
        // A zero-length array returns before HDF5 is called.
        if (dest.Length == 0) return;
        // Pins the first element; arrays of rank 2 and 3 are contiguous in row-major order, which
        // matches HDF5's layout.
        fixed (byte* p = &MemoryMarshal.GetArrayDataReference(dest))
            H5.Check(Io(obj, attr, false, mt, memSpace, fileSpace, p), "read");
    }

    internal static string[] ReadStrings(long obj, bool attr, long memSpace, long fileSpace, long count)
    {
        var result = new string[count];
        if (count == 0) return result;
        long ft = TypeOf(obj, attr);
        try
        {
            // A non-string stored type is read as its CLR type and each value is formatted with
            // invariant culture, e.g. 2.5 becomes "2.5".
            if (H5.H5Tget_class(ft) != H5.T_STRING)
            {
                Type clr = ToClr(ft);
                var tmp = Array.CreateInstance(clr, count);
                Read(obj, attr, memSpace, fileSpace, tmp, count);
                for (int i = 0; i < count; i++) result[i] = Convert.ToString(tmp.GetValue(i), System.Globalization.CultureInfo.InvariantCulture);
                return result;
            }
            // The memory type starts as a one-byte C string and is resized to match the file's
            // string form.
            long mt = H5.H5Tcopy(H5.T_C_S1);
            try
            {
                if (H5.H5Tis_variable_str(ft) > 0)
                {
                    H5.H5Tset_size(mt, H5.T_VARIABLE);
                    var ptrs = new nint[count];
                    fixed (nint* p = ptrs)
                    {
                        H5.Check(Io(obj, attr, false, mt, memSpace, fileSpace, p), "read strings");
                        // A null pointer from a variable-length read becomes an empty string.
                        for (int i = 0; i < count; i++) result[i] = ptrs[i] == 0 ? "" : Marshal.PtrToStringUTF8(ptrs[i]);
                        // The library-allocated strings are released against a dataspace; when the
                        // read used S_ALL, the object's own space is opened for this and closed
                        // afterwards.
                        long space = memSpace;
                        if (space == H5.S_ALL) space = attr ? H5.H5Aget_space(obj) : H5.H5Dget_space(obj);
                        H5.H5Dvlen_reclaim(mt, space, H5.P_DEFAULT, p);
                        if (space != memSpace) H5.H5Sclose(space);
                    }
                }
                else
                {
                    // Fixed-length strings are read with the file's width and null padding, so
                    // value i starts at byte i*size.
                    int size = (int)H5.H5Tget_size(ft);
                    H5.H5Tset_size(mt, (nuint)size);
                    H5.H5Tset_strpad(mt, H5.T_STR_NULLPAD);
                    var bytes = new byte[size * count];
                    fixed (byte* p = bytes)
                        H5.Check(Io(obj, attr, false, mt, memSpace, fileSpace, p), "read strings");
                    for (int i = 0; i < count; i++) result[i] = DecodeFixed(bytes, i * size, size);
                }
            }
            finally { H5.H5Tclose(mt); }
        }
        finally { H5.H5Tclose(ft); }
        return result;
    }

    internal static string DecodeFixed(byte[] bytes, int offset, int size)
    {
        // Stops at the first zero byte or after size bytes, so a value filling its full width
        // needs no terminator; e.g. 'a','b',0,0 with size 4 decodes to "ab".
        int n = 0;
        while (n < size && bytes[offset + n] != 0) n++;
        return Encoding.UTF8.GetString(bytes, offset, n);
    }

    /// <summary>Writes count values of src (any rank) to the selection.</summary>
    internal static void Write(long obj, bool attr, long memSpace, long fileSpace, Array src)
    {
        Type et = src.GetType().GetElementType();
        if (et == typeof(string))
        {
            long ft = TypeOf(obj, attr);
            try
            {
                // Multi-rank string arrays are flattened in row-major order.
                var strs = Flat<string>(src);
                long mt = H5.H5Tcopy(H5.T_C_S1);
                try
                {
                    if (H5.H5Tis_variable_str(ft) > 0)
                    {
                        H5.H5Tset_size(mt, H5.T_VARIABLE);
                        // Each string is copied to unmanaged UTF-8, with null written as empty,
                        // and every copy is freed after the write, whether it succeeds or fails.
                        var ptrs = strs.Select(s => Marshal.StringToCoTaskMemUTF8(s ?? "")).ToArray();
                        try { fixed (nint* p = ptrs) H5.Check(Io(obj, attr, true, mt, memSpace, fileSpace, p), "write strings"); }
                        finally { foreach (var q in ptrs) Marshal.FreeCoTaskMem(q); }
                    }
                    else
                    {
                        int size = (int)H5.H5Tget_size(ft);
                        H5.H5Tset_size(mt, (nuint)size);
                        H5.H5Tset_strpad(mt, H5.T_STR_NULLPAD);
                        // The target's width is kept, so values longer than size bytes are cut.
                        var bytes = EncodeFixed(strs, size);
                        fixed (byte* p = bytes) H5.Check(Io(obj, attr, true, mt, memSpace, fileSpace, p), "write strings");
                    }
                }
                finally { H5.H5Tclose(mt); }
            }
            finally { H5.H5Tclose(ft); }
            return;
        }
        if (et == typeof(bool))
        {
            var b = Flat<bool>(src).Select(v => v ? (byte)1 : (byte)0).ToArray();
            // When the target does not store the FALSE/TRUE enum, the 0/1 bytes are written
            // through the plain byte path.
            if (!StoredAsBool(obj, attr)) { Write(obj, attr, memSpace, fileSpace, b); return; }
            long bt = H5.CreateBoolType();
            try { fixed (byte* p = b) H5.Check(Io(obj, attr, true, bt, memSpace, fileSpace, p), "write"); }
            finally { H5.H5Tclose(bt); }
            return;
        }
        long m = Native(et);
        if (m < 0) throw new IncorrectTypeException(et.Name, typeof(double));
        // Nothing is written for an empty array.
        if (src.Length == 0) return;
        fixed (byte* p = &MemoryMarshal.GetArrayDataReference(src))
            H5.Check(Io(obj, attr, true, m, memSpace, fileSpace, p), "write");
    }

    internal static byte[] EncodeFixed(IList<string> strs, int size)
    {
        // The buffer starts as zeros, so shorter strings end up null-padded; a longer one is cut
        // at size bytes, which can split a multi-byte UTF-8 character; e.g. size 3 stores "abcd"
        // as "abc".
        var bytes = new byte[size * strs.Count];
        for (int i = 0; i < strs.Count; i++)
        {
            var b = Encoding.UTF8.GetBytes(strs[i] ?? "");
            Array.Copy(b, 0, bytes, i * size, Math.Min(size, b.Length));
        }
        return bytes;
    }

    /// <summary>
    /// The file type to create for values of element type et (strings: fixed length, null-terminated; booleans:
    /// an 8-bit FALSE/TRUE enum).
    /// </summary>
    internal static long FileType(Type et, Array data)
    {
        if (et == typeof(string))
        {
            int max = 0;
            // The width is the longest UTF-8 byte count plus one for the terminator, e.g. "é" (2
            // bytes) and "abc" give 4; an empty array gives 1.
            foreach (string s in data) max = Math.Max(max, Encoding.UTF8.GetByteCount(s ?? ""));
            long t = H5.H5Tcopy(H5.T_C_S1);
            H5.H5Tset_size(t, (nuint)(max + 1));
            H5.H5Tset_strpad(t, H5.T_STR_NULLTERM);
            return t;
        }
        if (et == typeof(bool)) return H5.CreateBoolType();
        long n = Native(et);
        if (n < 0) throw new IncorrectTypeException(et.Name, typeof(double));
        // A copy is returned so that the caller can close every result from this method the same
        // way.
        return H5.H5Tcopy(n);
    }

    internal static T[] Flat<T>(Array a)
    {
        // A 1-D T[] is returned as is, not copied, so writes to the result reach the source.
        if (a is T[] one) return one;
        var r = new T[a.Length];
        int i = 0;
        // foreach walks a multi-dimensional array in row-major order.
        foreach (T v in a) r[i++] = v;
        return r;
    }

    /// <summary>Copies the elements of a 1-D source into dest of any rank, in row-major order.</summary>
    internal static void CopyFlat(Array src, Array dest)
    {
        // With a 1-D target of the same element type, a plain copy takes as many elements as both
        // arrays hold.
        if (dest.Rank == 1 && src.GetType().GetElementType() == dest.GetType().GetElementType())
        {
            Array.Copy(src, dest, Math.Min(src.Length, dest.Length));
            return;
        }
        // Otherwise each flat index is split into coordinates starting from the last dimension,
        // e.g. a 2x3 target with i=4 gives [1,1]; SetValue boxes values for object targets.
        var idx = new int[dest.Rank];
        int n = Math.Min(src.Length, dest.Length);
        for (int i = 0; i < n; i++)
        {
            int rem = i;
            for (int d = dest.Rank - 1; d >= 0; d--)
            {
                int len = dest.GetLength(d);
                idx[d] = rem % len;
                rem /= len;
            }
            dest.SetValue(src.GetValue(i), idx);
        }
    }

    /// <summary>Converts an object of one primitive/string type to another, parsing strings invariantly.</summary>
    internal static object ConvertTo(object v, Type t)
    {
        if (v == null) return null;
        // A value that already has the target type is returned unchanged.
        if (t.IsInstanceOfType(v)) return v;
        if (t.IsEnum)
        {
            // Enum names match in any case; numbers go through the underlying type, e.g. 2.0 into
            // an int-backed enum gives value 2.
            if (v is string es) return Enum.Parse(t, es.Trim(), true);
            return Enum.ToObject(t, Convert.ChangeType(v, Enum.GetUnderlyingType(t)));
        }
        if (t == typeof(bool) && v is string bs)
        {
            bs = bs.Trim();
            // Accepts "true" or "false" in any case, otherwise any number, so "0" is false and
            // "1.5" is true.
            if (bool.TryParse(bs, out bool b)) return b;
            return double.Parse(bs, System.Globalization.CultureInfo.InvariantCulture) != 0;
        }
        if (t == typeof(string)) return Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture);
        if (v is string s) s = s.Trim();
        // Conversions use invariant culture, so a decimal point is always a dot.
        return Convert.ChangeType(v, t, System.Globalization.CultureInfo.InvariantCulture);
    }
}
