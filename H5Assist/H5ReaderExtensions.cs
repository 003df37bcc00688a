using H5Assist.Identifiers;

namespace H5Assist;

/// <summary>
/// The out-parameter forms of reads whose instance methods take ref parameters (C# cannot overload on ref and out).
/// </summary>
public static class H5ReaderExtensions
{
    public static bool TryReadAttributeScalar<T>(this H5Reader hr, string objectName, string attributeName, out T value)
    {
        value = default;
        return hr.TryReadAttributeScalar(objectName, attributeName, ref value);
    }

    public static void ReadDataset<T>(this H5Reader hr, string name, out T[] data)
    {
        data = null;
        hr.ReadDataset(name, ref data);
    }

    public static void ReadDataset<T>(this H5Reader hr, string name, out T[,] data)
    {
        data = null;
        hr.ReadDataset(name, ref data);
    }
}
