/*
 * Attaches one EditLayer at a time to a pyramided tile manager and starts or finishes that layer's
 * edit session through the tile manager's QueueUpdate rather than at once. IsEnabled turns the
 * session on and off, and BeginLayerEditing swaps layers, finishing the old layer's session first.
 * Invalidation and preview rendering are forwarded only while a layer is set and editing is
 * enabled.
 */
using Geospatial.Rendering.Editing;
using Geospatial.Rendering.GraphicsSystem;
using Geospatial.Rendering.Systems.Events;
using Geospatial.Rendering.Systems.Input;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Shapes;


namespace Geospatial.Rendering.TiledRenderingSystem
{
    public class TileManagerEditSystem
    {
        private PyramidedTileManager _tileManager;
        private EditLayer _editContext = null;
        private bool _isEnabled = false;

        public EditLayer EditContext => _editContext;
        public IVectorManager VectorManager => _tileManager.VectorManager;
        public bool IsEnabled
        {
            get => _isEnabled;
            set
            {
                if (value == _isEnabled)
                {
                    return;
                }

                // The session call runs before _isEnabled changes because TryFinishEditSession
                // checks IsEnabled and must still see true while disabling.
                if (_isEnabled)
                {
                    TryFinishEditSession();
                }
                else
                {
                    TryBeginEditSession();
                }

                _isEnabled = value;    
            }
        }

        
        public TileManagerEditSystem(PyramidedTileManager tileManager)
        {
            _tileManager = tileManager;
        }

        public void BeginLayerEditing(EditLayer layer)
        {
            // Passing the current layer again, null included, does nothing, so its session is not
            // restarted.
            if (_editContext == layer)
            {
                return;
            }

            ReleaseEditLayer();

            _editContext = layer;

            // While disabled the layer is only stored; setting IsEnabled to true later starts its
            // session.
            if(!IsEnabled)
            {
                return;
            }

            TryBeginEditSession();
        }
        

        void TryBeginEditSession()
        {
            // Copied to a local so the queued lambda targets this layer even if the field changes
            // before the update runs; ReleaseEditLayer, for example, sets the field to null right
            // after queuing the finish.
            var editContext = EditContext;
            if(editContext == null)
            {
                return;
            }

            _tileManager.QueueUpdate(() =>
            {
                editContext.BeginEditSession(VectorManager, _tileManager.MapSyncContext, _tileManager.UIThreadSynchronizationContext);
            });
        }

        public void ReleaseEditLayer()
        {
            TryFinishEditSession();
            _editContext = null;
        }

        void TryFinishEditSession()
        {
            var editContext = EditContext;
            if (editContext == null)
            {
                return;
            }

            // While disabled, no session was started by this class, so there is nothing to finish.
            if (!IsEnabled)
            {
                return;
            }

            _tileManager.QueueUpdate(() =>
            {
                editContext.FinishEditSession();
            });
        }

        public void InvalidateEditLayer()
        {
            if (_editContext == null)
            {
                return;
            }

            if (!IsEnabled)
            {
                return;
            }

            _editContext.Invalidate();
        }

        public void RenderEditLayerPreview(HitTestArgs args, EditModifiers modifiers)
        {
            if (EditContext == null)
            {
                return;
            }

            if (!IsEnabled)
            {
                return;
            }

            EditContext.PreviewRender(args, modifiers);
        }
    }
}
