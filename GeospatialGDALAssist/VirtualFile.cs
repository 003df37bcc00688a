/*
 * Wraps a GDAL in-memory file under a /vsimem path that is opened for writing. CreateInMemory
 * opens the handle, WriteBytes streams buffers into it, and disposal or the finalizer unlinks the
 * path, closes the handle and returns the name to the shared pool.
 */
using System.Buffers;
using OSGeo.GDAL;
using Utility.Memory;

namespace Geospatial.GDALAssist;

public class VirtualFile : IDisposable
{
    public static NoHandlePool<string> VirtualFileNamePool = new(() =>
        $"/vsimem/{Guid.NewGuid().ToString()}"
    );

    private bool _isDisposed = false;

    private VirtualFile(string vfn, nint handle)
    {
        VirtualFilename = vfn;
        NativeHandle = handle;
    }

    public nint NativeHandle;
    public string VirtualFilename;

    public static VirtualFile CreateInMemory()
    {
        var vfn = $"/vsimem/{Guid.NewGuid().ToString()}";
        var handle = Gdal.VSIFOpenExL(vfn, "w", 0, null);
        // VSIFOpenExL signals failure with a zero handle.
        if (handle == 0)
        {
            throw new();
        }

        return new VirtualFile(vfn, handle);
    }

    public void WriteBytes(Memory<byte> data)
    {
        unsafe
        {
            // Pinning stops the buffer from moving while native code reads it. An element size of
            // 1 makes the count equal to the number of bytes.
            using (var h = data.Pin())
            {
                Gdal.VSIFWriteL(((nint)h.Pointer), 1, data.Length, NativeHandle);
            }
        }
    }

    protected virtual void Dispose(bool disposing)
    {
        // This guard makes repeated Dispose calls do nothing.
        if (!_isDisposed)
        {
            Gdal.Unlink(VirtualFilename);
            Gdal.VSIFCloseL(NativeHandle);
            VirtualFileNamePool.Return(VirtualFilename);

            _isDisposed = true;
        }
    }

    ~VirtualFile()
    {
        Dispose(false);
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }
}
