/*
 * Whether a render plotted anything, plus a continuation render that is null by default.
 */
using System;
using System.Threading.Tasks;
using Geospatial.Rendering.Systems.Vector;
using Utility.Interfaces;

namespace Geospatial.Rendering.Layers;

public struct AsyncRenderResult
{
	public bool AnythingPlotted;
	public Func<PlotRequest, Task<AsyncRenderResult>> ContinuationRender;
}
