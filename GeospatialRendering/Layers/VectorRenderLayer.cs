/*
 * Base for vector layers, holding their symbology and leaving subclasses to highlight a feature by
 * index into a plot request.
 */
using Geospatial.DataStructures;
using Geospatial.Vectors;
using Utility;

namespace Geospatial.Rendering.Layers
{
	public abstract partial class VectorRenderLayer : RenderLayer, IVectorRenderLayer
	{
		#region Properties

		public bool CanFeaturesOverlap { get; } = true;
		public VectorSymbology VectorSymbology { get; set; } = Rendering.VectorSymbology.DefaultSymbology();

		#endregion

		#region Public Methods

		public abstract bool Highlight(int idx, PlotRequest req);
		
		#endregion

	}
}
