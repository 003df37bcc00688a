/*
 * Process-wide static switches for debug action logging and vector pooling.
 */
namespace Geospatial.Rendering.Systems.Vector;

public class VectorManagerOptions
{
    public static bool DebugEnableGroupLogging { get; set; } = false;
    public static bool USE_VECTOR_POOLING { get; set; } = true;
}
