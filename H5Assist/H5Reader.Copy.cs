using System.Runtime.InteropServices;
using H5Assist.Native;

namespace H5Assist;

public partial class H5Reader
{
    /// <summary>Names of all direct children (groups, datasets and other links) of a group.</summary>
    internal List<string> ChildNames(string group) => Children(group).Select(c => c.Name).ToList();

    /// <summary>
    /// Copies a direct child of the root to another file as it is linked here: objects are copied, soft and
    /// external links are made again as links (so a link whose target is missing is kept, not followed).
    /// </summary>
    internal unsafe void CopyRootLinkTo(VB.H5Writer destination, string name)
    {
        string path = "/" + name;
        byte* info = stackalloc byte[64];
        H5.Check(H5.H5Lget_info(_fid, path, info, H5.P_DEFAULT), "link " + path);
        int type = *(int*)info;
        if (type == H5.L_TYPE_HARD) { CopyTo(destination, path, path); return; }
        nuint size = *(nuint*)(info + 24);
        var buf = new byte[(int)size + 1];
        fixed (byte* b = buf)
        {
            H5.Check(H5.H5Lget_val(_fid, path, b, size, H5.P_DEFAULT), "link value " + path);
            if (type == H5.L_TYPE_SOFT)
                H5.Check(H5.H5Lcreate_soft(Marshal.PtrToStringUTF8((nint)b), destination._fid, path, H5.P_DEFAULT, H5.P_DEFAULT), "soft link " + path);
            else if (type == H5.L_TYPE_EXTERNAL)
            {
                uint flags; byte* f; byte* o;
                H5.Check(H5.H5Lunpack_elink_val(b, size, &flags, &f, &o), "external link " + path);
                H5.Check(H5.H5Lcreate_external(Marshal.PtrToStringUTF8((nint)f), Marshal.PtrToStringUTF8((nint)o), destination._fid, path, H5.P_DEFAULT, H5.P_DEFAULT), "external link " + path);
            }
        }
    }

    /// <summary>
    /// Copies a group (with everything below it) or a dataset, with its attributes, to a path in another file
    /// (or this one); an object already at the destination is replaced.
    /// </summary>
    public void CopyTo(VB.H5Writer destination, string sourcePath, string destinationPath)
    {
        CheckOpen();
        sourcePath = Norm(sourcePath);
        destinationPath = Norm(destinationPath);
        if (ObjectType(sourcePath) < 0) throw new ObjectNotFoundException(sourcePath);
        destination.Delete(destinationPath);
        int slash = destinationPath.LastIndexOf('/');
        if (slash > 0) destination.CreateGroup(destinationPath.Substring(0, slash));
        H5.Check(H5.H5Ocopy(_fid, sourcePath, destination._fid, destinationPath, H5.P_DEFAULT, H5.P_DEFAULT), "copy " + sourcePath);
    }

    /// <summary>Copies every attribute of one object to an object of another file (or this one), replacing same-named ones.</summary>
    public void CopyAttributesTo(VB.H5Writer destination, string sourceObject, string destinationObject)
    {
        foreach (var (name, v) in ReadAllAttributes(sourceObject))
        {
            if (v is Array arr) destination.WriteAttribute(destinationObject, name, arr.Cast<object>().ToArray(), arr.GetType().GetElementType());
            else destination.WriteAttribute(destinationObject, name, new[] { v }, v.GetType(), true);
        }
    }

    /// <summary>
    /// Copies a rows x columns dataset to destinationName in destination, chunked by columns
    /// (all rows x colsPerChunk columns) so that reading one column touches one chunk.
    /// </summary>
    public void TransposeToColumnChunking<T>(string sourceName, VB.H5Writer destination, string destinationName, int colsPerChunk, IProgress<int> prog = null)
    {
        var dims = GetDatasetDimensions(sourceName);
        if (dims.Length != 2) throw new IncorrectDimensionException(sourceName, 2);
        int rows = (int)dims[0], cols = (int)dims[1];
        colsPerChunk = Math.Max(1, Math.Min(colsPerChunk, Math.Max(1, cols)));
        // Read everything before writing: source and destination may be the same dataset of the same file.
        var blocks = new List<T[,]>();
        for (int c = 0; c < cols; c += colsPerChunk)
        {
            T[,] block = null;
            ReadColumns(sourceName, c, Math.Min(colsPerChunk, cols - c), ref block);
            blocks.Add(block);
            prog?.Report((int)(100L * (c + colsPerChunk) / Math.Max(1, 2 * cols)));
        }
        destination.CreateChunked<T>(destinationName, new[] { (ulong)rows, (ulong)cols }, new[] { (ulong)Math.Max(1, rows), (ulong)colsPerChunk });
        for (int b = 0; b < blocks.Count; b++)
        {
            destination.WriteColumnsAt(destinationName, b * colsPerChunk, blocks[b]);
            prog?.Report((int)(100L * (cols + (b + 1) * colsPerChunk) / Math.Max(1, 2 * cols)));
        }
    }

    public void TransposeToColumnChunkingVB<T>(string sourceName, VB.H5Writer destination, string destinationName, int colsPerChunk, IProgress<int> prog = null) =>
        TransposeToColumnChunking<T>(sourceName, destination, destinationName, colsPerChunk, prog);
}
