using System.Runtime.InteropServices;
using H5Assist.Native;

namespace H5Assist.Identifiers;

/// <summary>
/// One field (column) of a compound dataset: its name, .NET type, byte offset within a record and byte size.
/// </summary>
public class CompoundFieldDefinition
{
    public string Name { get; }
    public Type Type { get; }
    public int Offset { get; internal set; }
    public int Size { get; }

    public CompoundFieldDefinition(string name, Type type, int offset, int size)
    {
        Name = name;
        Type = type;
        Offset = offset;
        Size = size;
    }

    public override string ToString() => Name;
}

/// <summary>
/// The fields of a compound (table) dataset, packed one after another in the order they are added.
/// </summary>
public class CompoundTypeDefinition
{
    public List<CompoundFieldDefinition> Fields { get; } = new();

    /// <summary>Bytes in one record.</summary>
    public int Size => Fields.Count == 0 ? 0 : Fields[^1].Offset + Fields[^1].Size;

    public void AddField<T>(string name) => AddField(typeof(T), name);

    /// <summary>Adds a numeric field, or a bool field (stored as an 8-bit FALSE/TRUE enum); strings need AddStringField.</summary>
    public void AddField(Type type, string name)
    {
        if (type == typeof(string)) throw new ArgumentException("String fields need a length: use AddStringField.", nameof(type));
        int size = type == typeof(bool) ? 1 : Marshal.SizeOf(type.IsEnum ? Enum.GetUnderlyingType(type) : type);
        Fields.Add(new CompoundFieldDefinition(name, type, Size, size));
    }

    /// <summary>Adds a field like an existing one (name, type and size), placed after the fields already added.</summary>
    public void AddField(CompoundFieldDefinition field)
    {
        Fields.Add(new CompoundFieldDefinition(field.Name, field.Type, Size, field.Size));
    }

    /// <summary>Adds a fixed-length string field of the given length in bytes.</summary>
    public void AddStringField(string name, int length)
    {
        Fields.Add(new CompoundFieldDefinition(name, typeof(string), Size, Math.Max(1, length)));
    }

    /// <summary>The position of the field with this name, or -1.</summary>
    public int ColumnIndex(string name) => Fields.FindIndex(f => f.Name == name);

    /// <summary>Builds the HDF5 compound type of these fields (the caller closes it).</summary>
    internal long CreateType()
    {
        long t = H5.Check(H5.H5Tcreate(H5.T_COMPOUND, (nuint)Math.Max(1, Size)), "create compound type");
        foreach (var f in Fields)
        {
            long ft;
            if (f.Type == typeof(string))
            {
                ft = H5.H5Tcopy(H5.T_C_S1);
                H5.H5Tset_size(ft, (nuint)f.Size);
                H5.H5Tset_strpad(ft, H5.T_STR_NULLPAD);
            }
            else if (f.Type == typeof(bool)) ft = H5.CreateBoolType();
            else ft = H5.H5Tcopy(H5Types.Native(f.Type));
            H5.Check(H5.H5Tinsert(t, f.Name, (nuint)f.Offset, ft), "insert field " + f.Name);
            H5.H5Tclose(ft);
        }
        return t;
    }

    /// <summary>Reads the field layout of an HDF5 compound type.</summary>
    internal static CompoundTypeDefinition FromType(long type)
    {
        var def = new CompoundTypeDefinition();
        int n = H5.H5Tget_nmembers(type);
        for (uint i = 0; i < n; i++)
        {
            nint p = H5.H5Tget_member_name(type, i);
            string name = Marshal.PtrToStringUTF8(p);
            H5.H5free_memory(p);
            long mt = H5.H5Tget_member_type(type, i);
            Type clr = H5Types.ToClr(mt);
            int size = (int)H5.H5Tget_size(mt);
            H5.H5Tclose(mt);
            if (clr == typeof(string)) def.AddStringField(name, size);
            else if (clr != typeof(object) && clr != typeof(CompoundFieldDefinition)) def.AddField(clr, name);
        }
        return def;
    }

    /// <summary>Converts a value to the field's type and stores it in a record buffer.</summary>
    internal static void Put(CompoundFieldDefinition f, byte[] record, int recordOffset, object value)
    {
        var span = record.AsSpan(recordOffset + f.Offset, f.Size);
        span.Clear();
        if (value == null || value is DBNull) return;
        if (f.Type == typeof(string))
        {
            var b = System.Text.Encoding.UTF8.GetBytes(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
            b.AsSpan(0, Math.Min(b.Length, f.Size)).CopyTo(span);
            return;
        }
        object v = H5Types.ConvertTo(value, f.Type);
        switch (v)
        {
            case bool x: span[0] = x ? (byte)1 : (byte)0; break;
            case byte x: span[0] = x; break;
            case sbyte x: span[0] = (byte)x; break;
            case short x: MemoryMarshal.Write(span, in x); break;
            case ushort x: MemoryMarshal.Write(span, in x); break;
            case int x: MemoryMarshal.Write(span, in x); break;
            case uint x: MemoryMarshal.Write(span, in x); break;
            case long x: MemoryMarshal.Write(span, in x); break;
            case ulong x: MemoryMarshal.Write(span, in x); break;
            case float x: MemoryMarshal.Write(span, in x); break;
            case double x: MemoryMarshal.Write(span, in x); break;
            case char x: MemoryMarshal.Write(span, in x); break;
            default:
                if (f.Type.IsEnum) { Put(new CompoundFieldDefinition(f.Name, Enum.GetUnderlyingType(f.Type), f.Offset, f.Size), record, recordOffset, v); break; }
                throw new IncorrectTypeException(f.Name, f.Type);
        }
    }

    /// <summary>Reads one field value from a record buffer.</summary>
    internal static object Get(CompoundFieldDefinition f, byte[] record, int recordOffset)
    {
        var span = record.AsSpan(recordOffset + f.Offset, f.Size);
        Type t = f.Type.IsEnum ? Enum.GetUnderlyingType(f.Type) : f.Type;
        object v;
        if (t == typeof(string)) v = H5Types.DecodeFixed(record, recordOffset + f.Offset, f.Size);
        else if (t == typeof(bool)) v = span[0] != 0;
        else if (t == typeof(byte)) v = span[0];
        else if (t == typeof(sbyte)) v = (sbyte)span[0];
        else if (t == typeof(short)) v = MemoryMarshal.Read<short>(span);
        else if (t == typeof(ushort)) v = MemoryMarshal.Read<ushort>(span);
        else if (t == typeof(int)) v = MemoryMarshal.Read<int>(span);
        else if (t == typeof(uint)) v = MemoryMarshal.Read<uint>(span);
        else if (t == typeof(long)) v = MemoryMarshal.Read<long>(span);
        else if (t == typeof(ulong)) v = MemoryMarshal.Read<ulong>(span);
        else if (t == typeof(float)) v = MemoryMarshal.Read<float>(span);
        else if (t == typeof(double)) v = MemoryMarshal.Read<double>(span);
        else if (t == typeof(char)) v = MemoryMarshal.Read<char>(span);
        else throw new IncorrectTypeException(f.Name, typeof(double));
        return f.Type.IsEnum ? Enum.ToObject(f.Type, v) : v;
    }
}
