/*
 * Draws a triangulated surface by handing its edges to a polyline layer and its vertices to a
 * point layer, each toggled separately, and answers map clicks on triangles or vertices. Triangle
 * actions share one map hit test, registered when the first action is added; each point action
 * gets its own hit test. Both spatial indexes are built from the surface on first use and then
 * kept.
 */
using Geospatial.DataStructures;
using Geospatial.Rasters;
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.ContextActions;

namespace Geospatial.Rendering.Layers
{
	public class TinRenderLayer : RenderLayer, IVectorRenderLayer
	{
		#region Variables

		private readonly Tin _tin;
		private SpatialIndex<int> _pointSpatialIndex;
		private SpatialIndex<int> _triSpatialIndex;

		private PolylineRenderLayer _segmentRenderer;
		private PointRenderLayer _pointRenderer;

		#endregion

		#region Constructors

		public TinRenderLayer(Tin tin)
		{
			_tin = tin;

			_segmentRenderer = new PolylineRenderLayer(_tin.GetAllSegments());
			_pointRenderer = new VirtualPointRenderLayer(_tin);
			
			// Assigned through the property so both child renderers get the same symbology.
			this.VectorSymbology = Rendering.VectorSymbology.DefaultSymbology();
		}

		#endregion

		#region Properties

		public override Extent ValidExtent => _tin.Extent;
		private VectorSymbology _vectorSymbology;

		public VectorSymbology VectorSymbology
		{
			get { return _vectorSymbology; }
			set
			{
				_vectorSymbology = value;
				_segmentRenderer.VectorSymbology = value;
				_pointRenderer.VectorSymbology = value;
			}
		}

		public bool RenderFill { get; set; }
		
		public bool RenderEdges { get; set; } = true;
		
		public bool RenderPoints { get; set; } = true;

		#endregion

		#region Methods

		protected override bool RenderInternal(PlotRequest request)
		{
			// Skips all drawing and returns false when the surface's extent misses the requested
			// area.
			if (!ValidExtent.Overlaps(request.RasterQuery.Extent))
			{
				return false;
			}

			// True if either child drew; the |= keeps a true from the edges when the points draw
			// nothing.
			bool anyRender = false;

			// Render edges
			if (this.RenderEdges)
			{
				anyRender |= _segmentRenderer.Render(request);
			}

			// Render points
			if (this.RenderPoints)
			{
				anyRender |= _pointRenderer.Render(request);
			}
			return anyRender;
		}

		// Hit tests

		List<Func<int, BarycentricWeights, IContextBase>> _triangleHitTestActions = new List<Func<int, BarycentricWeights, IContextBase>>();

		public void AddTriangleHitTestAction(Func<int, BarycentricWeights, IContextBase> onHit)
		{
			_triangleHitTestActions.Add(onHit);
			// Only the first action registers the hit test; later ones join the list it reads at
			// call time.
			if (_triangleHitTestActions.Count == 1)
			{
				this.AddMapHitTest(args =>
				{
					var tsi = EnsureGetTriangleSpatialIndex();

					// Index candidates pass an exact containment test, and the first containing
					// triangle decides the result.
					foreach (var ti in tsi.GetElements(args.QueryPoint))
					{
						BarycentricWeights weights;
						
						if (this._tin.Triangles[ti].Contains(args.QueryPoint, out weights))
						{
							// Get all context items for this layer
							var ctx = new ContextCollection("", true, true);

							foreach (var func in _triangleHitTestActions)
							{
								var item = func(ti, weights);
								if (item != null)
								{
									ctx.ContextElements.Add(item);
								}
							}

							// Returns null rather than an empty collection when every action
							// returned null.
							if (ctx.ContextElements.Count == 0)
							{
								return null;
							}

							return ctx;
						}
					}

					return null;
				});
			}
		}

		public void AddPointHitTestAction(Func<int, IContextBase> onHit)
		{
			this.AddMapHitTest(args =>
			{
				// The search radius is five cells by default: with a cell size of 2 units, the
				// nearest vertex must lie within 10 units.
				int fid = SpatialIndex.NearestPoint(EnsureGetPointSpatialIndex(), _tin, args.QueryPoint, args.MapWindow.CellSize * VectorRenderLayer.HitTestPixelCount, out _);

				// A -1 result means no vertex was found, so the action is not called.
				if (fid == -1)
				{
					return null;
				}

				return onHit(fid);
			});
		}

		#endregion

		#region Support

		public SpatialIndex<int> EnsureGetTriangleSpatialIndex()
		{
			// Built on the first triangle hit test and reused afterwards, without a lock, unlike
			// the vector layer's index.
			if (_triSpatialIndex == null)
			{
				_triSpatialIndex = _tin.GetTriangleSpatialIndex();
			}
			return _triSpatialIndex;
		}

		public SpatialIndex<int> EnsureGetPointSpatialIndex()
		{
			if (_pointSpatialIndex == null)
			{
				_pointSpatialIndex = SpatialIndex.FromPoints(_tin);
			}
			return _pointSpatialIndex;
		}

		#endregion
	}
}
