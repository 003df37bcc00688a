/*
 * Base class for map layers. A render runs the layer's pre-render stage layers, then its own
 * RenderInternal, then its post-render stage layers, and reports whether any of them painted. A
 * render-state counter lets callers tell when output drawn earlier is out of date. The layer also
 * holds context actions plus hit-test and hover callbacks that the map queries, and each query
 * returns the non-null results of those callbacks.
 */
using System;
using System.Collections.Generic;
using Geospatial.DataStructures;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;
using Utility.ColorModels;
using Utility.ContextActions;

namespace Geospatial.Rendering.Layers
{
    public abstract class RenderLayer : IRenderLayer
    {
        public abstract Extent ValidExtent { get; }

        public string Name { get; set; }

        /// <summary>
        /// Default paints nothing; drawing layers override this or the cache form below.
        /// </summary>
        protected virtual bool RenderInternal(PlotRequest request) => false;

        /// <summary>
        /// Layers that keep something between renders of a frame override this form; the others
        /// draw through RenderInternal(request).
        /// </summary>
        protected virtual bool RenderInternal(PlotRequest request, ref object cache) => RenderInternal(request);

        /// <summary>
        /// Asks the tile system to draw this layer in a frame of its own.
        /// </summary>
        public bool RequestSeparateRenderFrame { get; set; }

        /// <summary>
        /// Read and incremented only through Interlocked, so the 64-bit value is not torn between
        /// threads.
        /// </summary>
        private long _renderState;

        /// <summary>
        /// Marks everything this layer drew before as out of date.
        /// </summary>
        protected void IncrementRenderState() => Interlocked.Increment(ref _renderState);

        public void DebugIncrementRenderState() => IncrementRenderState();

        /// <summary>
        /// Virtual so a layer drawn from other layers can fold their states into its own.
        /// </summary>
        protected virtual long GetInternalRenderState() => Interlocked.Read(ref _renderState);

        public long GetRenderState() => GetInternalRenderState();

        private readonly List<IRenderLayer> _preRenderStage = new List<IRenderLayer>();
        private readonly List<IRenderLayer> _postRenderStage = new List<IRenderLayer>();
        private readonly List<IContextBase> _layerContextElements;
        private readonly List<Func<HitTestArgs, IContextBase>> _hitTestActions;
        private readonly List<Func<HitTestArgs, PlotRequest, IMapHover>> _hoverActions;

        public RenderLayer()
        {
            // Name defaults to the runtime type name; subclasses may set their own after this.
            Name = GetType().Name;
            _layerContextElements = new List<IContextBase>();
            _hitTestActions = new List<Func<HitTestArgs, IContextBase>>();
            _hoverActions = new List<Func<HitTestArgs, PlotRequest, IMapHover>>();
        }


        /// <summary>
        /// Renders with no cache kept between renders.
        /// </summary>
        public virtual bool Render(PlotRequest request)
        {
            // A fresh null cache on each call, so nothing is kept between renders on this path.
            object cache = null;
            return Render(request, ref cache);
        }

        /// <summary>
        /// The non-short-circuit | runs all three stages in order even after one has painted; the
        /// result is true if any stage painted.
        /// </summary>
        public virtual bool Render(PlotRequest request, ref object cache) => PreRender(request) | RenderInternal(request, ref cache) | PostRender(request);

        protected virtual bool PreRender(PlotRequest request)
        {
            bool any = false;
            // Each stage is a full layer, so its Render runs that layer's own pre and post stages
            // as well.
            for (int i = 0; i < _preRenderStage.Count; ++i)
                any |= _preRenderStage[i].Render(request);
            return any;
        }

        protected virtual bool PostRender(PlotRequest request)
        {
            bool any = false;
            for (int i = 0; i < _postRenderStage.Count; ++i)
                any |= _postRenderStage[i].Render(request);
            return any;
        }

        public void AddPreRenderStage(IRenderLayer lyr)
        {
            _preRenderStage.Add(lyr);
        }

        public void AddPostRenderStage(IRenderLayer lyr)
        {
            _postRenderStage.Add(lyr);
        }

        public void AddContextAction(IContextBase contextAction)
        {
            _layerContextElements.Add(contextAction);
        }

        public void AddMapHitTest(Func<HitTestArgs, IContextBase> hitTestAction)
        {
            _hitTestActions.Add(hitTestAction);
        }
        
        /// <summary>
        /// The internal list itself is returned, so changes a caller makes to it change this layer.
        /// </summary>
        public virtual List<IContextBase> GetLayerContextActions() => _layerContextElements;

        public virtual List<IContextBase> GetMapContextActions(HitTestArgs args)
        {
            var ret = new List<IContextBase>();
            foreach (var action in _hitTestActions)
            {
                // Every registered callback is called; null means it has no action for this hit
                // and is dropped.
                var l = action(args);
                if (l != null)
                    ret.Add(l);
            }

            return ret;
        }

        public void AddMapHover(Func<HitTestArgs, PlotRequest, IMapHover> mapHover)
        {
            _hoverActions.Add(mapHover);
        }
        
        public virtual List<IMapHover> MapHover(HitTestArgs hitTest, PlotRequest plot)
        {
            var ret = new List<IMapHover>();
            foreach (var action in _hoverActions)
            {
                // Same pattern as map context actions: each hover callback runs and only non-null
                // hovers are kept.
                var o = action(hitTest, plot);
                if (o != null)
                    ret.Add(o);
            }

            return ret;
        }
    }
}
