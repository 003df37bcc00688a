using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Rasters that need tile barriers must implement this interface
    /// </summary>
    public interface ITileCache
    {
        // Get a disposable object that will pin tiles in memory for the given extent until the object's Dispose() method is called
        System.IDisposable Pin(Extent ext);
    }
}
