using Geospatial.Vectors;

namespace Geospatial.Rendering.Layers
{
	/// <summary>
	/// Layer drawn with a vector symbology.
	/// </summary>
	public interface IVectorRenderLayer : IRenderLayer
	{
		VectorSymbology VectorSymbology { get; set; }

		/// <summary>
		/// The selected features; a layer that selects nothing gives an empty set.
		/// </summary>
		SelectedSet SelectedSet => new SelectedSet();

		/// <summary>
		/// The select forms the map tools call. A layer without selection changes nothing and
		/// returns false.
		/// </summary>
		bool Select(Extent selectExt, SelectMode mode) => false;

		bool Select(Polyline intersectionLine, SelectMode mode) => false;

		bool Select(HitTestArgs selectArgs, SelectMode mode) => false;

		/// <summary>
		/// The geometry version that the tile system freezes while it renders; null when the layer
		/// has none.
		/// </summary>
		ISpatialVersion GetSpatialVersionContext() => null;
	}
}
