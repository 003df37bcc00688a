/*
 * Reads compound datasets. GetCompoundType checks that the type is compound and builds its field
 * layout. ReadCompoundRecords reads every record into a byte buffer laid out by that definition,
 * through a memory type made from it. ReadCompoundElements then splits the buffer into one typed
 * array per field, and ReadCompoundDataset wraps those arrays.
 */
using H5Assist.Identifiers;
using H5Assist.Native;

namespace H5Assist;

public partial class H5Reader
{
    /// <summary>The field layout of a compound dataset.</summary>
    public CompoundTypeDefinition GetCompoundType(string name)
    {
        long d = OpenDatasetId(name);
        long t = H5.H5Dget_type(d);
        try
        {
            // A dataset of any other type class throws IncorrectTypeException.
            if (H5.H5Tget_class(t) != H5.T_COMPOUND) throw new IncorrectTypeException(name, typeof(CompoundFieldDefinition));
            return CompoundTypeDefinition.FromType(t);
        }
        finally { H5.H5Tclose(t); H5.H5Dclose(d); }
    }

    /// <summary>Reads every record of a compound dataset as raw records laid out by def.</summary>
    internal unsafe byte[] ReadCompoundRecords(string name, CompoundTypeDefinition def, out int count)
    {
        long d = OpenDatasetId(name);
        long mt = def.CreateType();
        try
        {
            // The record count is the product of the dimensions. For example, dims [10,3] give 30
            // records, and a scalar dataset with no dimensions gives 1.
            count = (int)DatasetDims(d).Aggregate(1UL, (a, b) => a * b);
            // The buffer is at least one byte long, and the read is skipped when there are no
            // records.
            var buf = new byte[Math.Max(1, count * def.Size)];
            if (count > 0)
                fixed (byte* p = buf) H5.Check(H5.H5Dread(d, mt, H5.S_ALL, H5.S_ALL, H5.P_DEFAULT, p), "read " + name);
            return buf;
        }
        finally { H5.H5Tclose(mt); H5.H5Dclose(d); }
    }

    /// <summary>Reads a compound dataset column by column: one array per field, in field order.</summary>
    public Dictionary<CompoundFieldDefinition, Array> ReadCompoundElements(string name)
    {
        var def = GetCompoundType(name);
        var buf = ReadCompoundRecords(name, def, out int count);
        var result = new Dictionary<CompoundFieldDefinition, Array>();
        foreach (var f in def.Fields)
        {
            var arr = Array.CreateInstance(f.Type, count);
            // Record i starts at byte i times def.Size, and Get takes field f from that offset.
            for (int i = 0; i < count; i++) arr.SetValue(CompoundTypeDefinition.Get(f, buf, i * def.Size), i);
            result.Add(f, arr);
        }
        return result;
    }

    public CompoundDataset ReadCompoundDataset(string name) => new CompoundDataset(ReadCompoundElements(name));
}
