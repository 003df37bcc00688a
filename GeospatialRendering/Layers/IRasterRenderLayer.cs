namespace Geospatial.Rendering.Layers
{
	/// <summary>
	/// Grid layer whose drawing is set by RasterSymbology.
	/// </summary>
	public interface IRasterRenderLayer : IRenderLayer
    {
        // RenderLayer settings for how to render a grid
        RasterSymbology RasterSymbology { get; set; }
    }
}
