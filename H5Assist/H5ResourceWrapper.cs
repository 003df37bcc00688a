using Utility;

namespace H5Assist;

/// <summary>
/// Makes the two ways of holding an HDF5 file for repeated reads: one reader kept open until the wrapper is
/// disposed, or a new reader opened and closed for each use.
/// </summary>
public static class H5ResourceWrapper
{
    public static NativeResourceWrapper<H5Reader> KeepOpen(string filename) => NativeResourceWrapper<H5Reader>.Give(new H5Reader(filename));

    public static NativeResourceWrapper<H5Reader> OpenOnDemand(string filename) => new(() => new H5Reader(filename));
}
