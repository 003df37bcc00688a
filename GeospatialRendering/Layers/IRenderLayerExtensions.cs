/*
 * Helpers for calling render layers without managing a cache. They also render straight from a
 * raster definition and collect a layer's declared plot-option properties by reflection.
 */
using System.Reflection;
using Geospatial.Rasters;
using Geospatial.Rendering.Layers.Attributes;
using Utility;
using Utility.Attributes; 



namespace Geospatial.Rendering.Layers;

/// <summary>
/// Extensions that don't work on plot layers. 
/// </summary>
public static class IRenderLayerExtensions
{
    public static bool Render(this IRenderLayer irl, PlotRequest pr)
    {
        // A fresh null cache each call, so nothing carries over between renders.
        object? _ = null;
        return irl.Render(pr, ref _);
    }

    public static PlotRequest? Render(this IRenderLayer irl, RasterDefinition rdef)
    {
        object? _ = null;
        var pr = new PlotRequest(rdef);
        irl.Render(pr, ref _);
        // The render result is ignored; the filled request is returned either way.
        return pr;
    }

    // declared plot options.
    public static Dictionary<PlotOption, PropertyInfo> GetPlotOptions(this IRenderLayer irl)
    {
        var kvs = new Dictionary<PlotOption, PropertyInfo>();
        foreach (var member in AttributeHelpers.GetMembersWithAttribute(irl.GetType(), typeof(PlotOption),
                     true, typeof(bool), typeof(Enum)))
            if (member is PropertyInfo pi)
            {
                // Keyed by the attribute instance, so a later member with an equal attribute
                // overwrites the earlier entry.
                kvs[member.GetCustomAttribute<PlotOption>()!] = pi;
            }
            else
                throw new InvalidCastException("PlotOption can only be used on properties, not fields.");
        return kvs;
    }
}
