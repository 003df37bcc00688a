using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.ContextActions;

namespace Geospatial.Rendering.Layers
{
	public abstract partial class VectorRenderLayer
	{
		// This provides a stackable behavior such that a user can add call ctx.AddCommand multiple times
		//   and a context action will show up to handle those behaviors.
		private readonly List<Func<int, IContextBase>> _vectorHitTestActions = new List<Func<int, IContextBase>>();

		/// <summary>
		/// Only the first action registers the map hit test; all actions share the lowest hit fid,
		/// taken in sorted order so the choice is deterministic.
		/// </summary>
		public virtual void AddVectorHitTestAction(Func<int, IContextBase> onHit)
		{
			_vectorHitTestActions.Add(onHit);
			if (_vectorHitTestActions.Count == 1)
			{
				this.AddMapHitTest(args =>
				{
					// Get the fid, if any
					IEnumerable<int> fids = this.HitTest(args, true);
					if (!fids.Any())
					{
						return null;
					}
					int fid = fids.First();

					// Get all context items for this layer
					ContextCollection ctx = new ContextCollection("", true, true);

					foreach (var func in _vectorHitTestActions)
					{
						var ctxItem = func(fid);
						if (ctxItem != null)
						{
							ctx.ContextElements.Add(ctxItem);
						}
					}

					if (ctx.ContextElements.Count == 0)
					{
						return null;
					}

					return ctx;
				});
			}
		}

		/// <summary>
		/// Each call registers a separate hit test that receives every hit fid in index order;
		/// empty hits give null.
		/// </summary>
		public virtual void AddVectorHitTestAction(Func<List<int>, IContextBase> onHit)
		{
			this.AddMapHitTest(args =>
			{
				// Get the fids, if any
				List<int> fids = this.HitTest(args, false).ToList();
				if (fids.Count == 0)
				{
					return null;
				}
				// Provide "exact" count
				return onHit(fids);
			});
		}

		#region Highlight

		// Default highlight is some polygon fill plus a hover with fid

		public void AddDefaultHoverHighlight()
		{
			this.AddVectorHoverAction(fid => new MapHover()
			{
				Label = "FID: " + fid.ToString()
			});
		}

		/// <summary>
		/// The label function is called on each hover that finds a feature.
		/// </summary>
		public void AddHoverHighlight(Func<int, string> label)
		{
			this.AddVectorHoverAction(fid => new MapHover()
			{
				Label = label(fid)
			});
		}

		/// <summary>
		/// Hovering highlights the first hit feature on the plot before building the hover.
		/// </summary>
		public void AddVectorHoverAction(Func<int, IMapHover> onHover)
		{
			this.AddMapHover((args, plot) =>
			{
				IEnumerable<int> fids = this.HitTest(args, false);
				if (fids.Any())
				{
					int fid = fids.First();
					Highlight(fid, plot);
					return onHover(fid);
				}
				else
				{
					return null;
				}
			});
		}

		#endregion
	}
}
