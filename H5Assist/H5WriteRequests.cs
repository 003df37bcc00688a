namespace H5Assist;

/// <summary>
/// Holds the requests for writes to HDF5 files; the callers import it statically and use no member of it yet.
/// </summary>
public static class H5WriteRequests
{
}
