/*
 * Base for processing steps that act on an existing Tin. It is built either from a Tin with
 * optional parameters or from a TinFactory's current Tin, parameters and offset.
 * TrackDiagnosticSteps stores a callback for intermediate Tins in _diagnosticAction.
 */
using System;

namespace Geospatial.Vectors
{
	public abstract class TriangulationStage
    {
        protected Tin _tin;
        protected TriangulationParameters _triParams;
        protected Vector _normalizedOffset;
        protected Action<Tin> _diagnosticAction;


        public TriangulationStage(Tin tin, TriangulationParameters tParams = null)
        {
            _tin = tin;
            if (tParams == null)
            {
                _triParams = new TriangulationParameters();
            }
            else
            {
                _triParams = tParams;
            }

            // A missing NormalizedOffset becomes a default Vector.
            if (_triParams.NormalizedOffset != null)
                _normalizedOffset = _triParams.NormalizedOffset.Value;
            else
                _normalizedOffset = new Vector();
        }
        
        public TriangulationStage(TinFactory tf)
        {
            _tin = tf.Tin;
            _triParams = tf.TriangulationParameters;
            _normalizedOffset = tf.ActualNormalizedOffset;
        }

        /// <summary>
        /// Replaces any earlier callback; a null argument is stored as given.
        /// </summary>
        public void TrackDiagnosticSteps(Action<Tin> newTinAction)
        {
            _diagnosticAction = newTinAction;
        }
    }
}
