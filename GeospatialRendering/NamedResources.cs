/*
 * Provides named resource keys for rendering.
 */
using Utility.Resources;

namespace Geospatial.Rendering
{
    public class NamedResources
    {
        public static class Layer
        {
            public static readonly NamedResource Default = "Layer";
        }
    }
}
