/*
 * Groups render layers so they act as one layer. Rendering, context actions, map actions and
 * hovers each go to the children in the order set by RenderOrder, after the collection's own
 * callbacks. The extent is the union of the children's extents, and the render state adds the
 * children's states to the collection's own, so a change in any child shows up as a change in the
 * collection. The list operations pass straight through to Layers.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Geospatial.DataStructures;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;
using Utility.ContextActions;

namespace Geospatial.Rendering.Layers
{
    public class RenderLayerCollection : RenderLayer, IRenderLayerCollection
    {
        public List<IRenderLayer> Layers { get; }

        /// <summary>
        /// Null entries add NullExtent instead of being dereferenced.
        /// </summary>
        public override Extent ValidExtent => Extent.Union(Layers.Select(l => l?.ValidExtent ?? Extent.NullExtent));

        public RenderOrder RenderOrder { get; set; } = RenderOrder.HighestPriorityLast;

        public RenderLayerCollection()
        {
            // Name keeps the base default, the runtime type name.
            Layers = new List<IRenderLayer>();
        }

        public RenderLayerCollection(IEnumerable<IRenderLayer> layers)
        {
            Layers = layers.ToList();
            Name = "RenderLayerCollection";
        }

        public RenderLayerCollection(params IRenderLayer[] layers)
        {
            Layers = layers.ToList();
            Name = "RenderLayerCollection";
        }

        /// <summary>
        /// The collection draws its children, so a change in any of them changes its state too.
        /// </summary>
        protected override long GetInternalRenderState()
            => base.GetInternalRenderState() + Layers.Sum(l => l?.GetRenderState() ?? 0);

        protected override bool RenderInternal(PlotRequest plot)
        {
            // If the union of child extents misses the plot, no child is asked to render.
            if (!ValidExtent.Overlaps(plot.RasterQuery.Extent))
                return false;

            bool ret = false;
            // Enumerating this, not Layers, applies RenderOrder; each child renders through
            // Render(plot), with its own stages and no cache.
            foreach (IRenderLayer lyr in this)
                ret |= lyr.Render(plot);

            return ret;
        }

        public override List<IContextBase> GetLayerContextActions()
        {
            // The base list is copied so appending children's actions does not grow the base's
            // internal list.
            List<IContextBase> allActions = new List<IContextBase>(base.GetLayerContextActions());
            foreach (IRenderLayer layer in this)
            {
                allActions.AddRange(layer.GetLayerContextActions());
            }

            return allActions;
        }

        public override List<IContextBase> GetMapContextActions(HitTestArgs args)
        {
            // The base returns a fresh list on each call, so appending to it is fine here.
            List<IContextBase> allActions = base.GetMapContextActions(args);
            foreach (IRenderLayer layer in this)
            {
                allActions.AddRange(layer.GetMapContextActions(args));
            }

            return allActions;
        }
        
        public override List<IMapHover> MapHover(HitTestArgs hitTest, PlotRequest plot)
        {
            List<IMapHover> hovers = base.MapHover(hitTest, plot);
            foreach (IRenderLayer layer in this)
                hovers.AddRange(layer.MapHover(hitTest, plot));
            return hovers;
        }

        public void Insert(int idx, IRenderLayer lyr)
        {
            Layers.Insert(idx, lyr);
        }

        public void Add(IRenderLayer lyr)
        {
            Layers.Add(lyr);
        }

        public void AddRange(IList<IRenderLayer> lyrs)
        {
            Layers.AddRange(lyrs);
        }

        public void AddIfNotNull(IRenderLayer lyr)
        {
            if (lyr == null)
                return;
            Layers.Add(lyr);
        }

        public int Count => Layers.Count;

        public bool IsReadOnly => false;

        public int IndexOf(IRenderLayer item) => Layers.IndexOf(item);

        public void RemoveAt(int index) => Layers.RemoveAt(index);

        public IRenderLayer this[int index]
        {
            get => Layers[index];
            set => Layers[index] = value;
        }

        public void Clear() => Layers.Clear();

        public bool Contains(IRenderLayer item) => Layers.Contains(item);

        public void CopyTo(IRenderLayer[] array, int arrayIndex) => Layers.CopyTo(array, arrayIndex);

        public bool Remove(IRenderLayer item) => Layers.Remove(item);

        public IEnumerator<IRenderLayer> GetEnumerator()
        {
            return GetEnumeratorInternal();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumeratorInternal();
        }

        private IEnumerator<IRenderLayer> GetEnumeratorInternal()
        {
            // HighestPriorityLast walks Layers backwards: with [A, B, C] the order is C, B, A, so
            // the layer at index 0 renders last; the same order applies to merged actions and
            // hovers.
            if(RenderOrder == RenderOrder.HighestPriorityLast)
                return Layers.Reverse<IRenderLayer>().GetEnumerator();
            return Layers.GetEnumerator();
        }
    }
}
