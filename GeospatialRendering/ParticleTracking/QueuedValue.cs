/*
 * Holds a current Value beside a separately queued one; Set only records the queued value and
 * raises the flag, leaving Value unchanged.
 */
namespace Geospatial.Rendering.ParticleTracking
{
    public class QueuedValue<T>
    {
        private bool _isQueued = false;
        private T _queuedValue;

        public T Value { get; set; }
        public bool ValueIsQueued => _isQueued;
        /// <summary>
        /// Queued reads as default(T) until Set has been called at least once.
        /// </summary>
        public T Queued => _isQueued ? _queuedValue : default(T);

        public void Set(T v)
        {
            _isQueued = true;
            _queuedValue = v;
        }
    }
}
