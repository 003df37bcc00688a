namespace Geospatial.Rendering.Layers
{
	/// <summary>
	/// Layer drawn with a vector symbology.
	/// </summary>
	public interface IVectorRenderLayer : IRenderLayer
	{
		VectorSymbology VectorSymbology { get; set; }
	}
}
