/*
 * Extends a time-series layer with a fixed list of timesteps selectable by index.
 */
namespace Geospatial.Rendering.Layers
{
    public interface IDiscreteTimeSeriesRenderLayer : ITimeSeriesRenderLayer
    {
        bool CanInterpolate { get; }

        System.DateTime[] Timesteps { get; }

        bool TrySetTime(int timestep);
    }
}
