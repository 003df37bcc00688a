namespace Geospatial.Rendering.Layers;

/// <summary>
/// A layer that draws one band (profile) of its data at a time, chosen by its profile state; the
/// tile system gives such a layer a frame of its own.
/// </summary>
public interface IBandedRenderLayer : IRenderLayer, IProfileState
{
}
