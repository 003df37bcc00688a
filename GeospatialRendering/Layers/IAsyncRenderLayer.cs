/*
 * A render layer that also renders a plot request asynchronously, returning a boolean task.
 */
using System.Threading.Tasks;
using Geospatial.Rendering.Systems.Vector;
using Utility.Interfaces;

namespace Geospatial.Rendering.Layers;

public interface IAsyncRenderLayer : IRenderLayer, IDisplayName
{
	Task<bool> RenderAsync(PlotRequest plot);
}
