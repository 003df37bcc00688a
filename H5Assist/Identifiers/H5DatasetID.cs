/*
 * Holds an open dataset identifier and its path. Dispose closes it once and sets ID to -1, which
 * IsDisposed reports.
 */
using H5Assist.Native;

namespace H5Assist.Identifiers;

/// <summary>
/// An open HDF5 dataset, closed when disposed.
/// </summary>
public class H5DatasetID : IDisposable
{
    public long ID { get; private set; }
    public string DatasetName { get; }

    internal H5DatasetID(long id, string datasetName)
    {
        ID = id;
        DatasetName = datasetName;
    }

    public bool IsDisposed => ID < 0;

    public void Dispose()
    {
        if (ID >= 0) H5.H5Dclose(ID);
        ID = -1;
    }
}
