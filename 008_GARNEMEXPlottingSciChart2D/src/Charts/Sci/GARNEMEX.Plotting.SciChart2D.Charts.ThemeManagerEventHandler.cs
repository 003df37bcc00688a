using System;
using System.Collections.Generic;
using SciChart.Charting;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci;
public static class ThemeManagerEventHandler
{
    /// <summary>
    /// Listeners are held weakly, so a subscriber is not kept alive only by this registry.
    /// </summary>
    private static readonly List<WeakReference<Action<object, ThemeAppliedEventArgs>>>
        _listeners = new List<WeakReference<Action<object, ThemeAppliedEventArgs>>>();

    static ThemeManagerEventHandler()
    {
        // Subscribes once for the life of the process; the static handler is never removed.
        ThemeManager.ThemeApplied += ThemeApplied;
    }

    private static void ThemeApplied(object sender, ThemeAppliedEventArgs e)
    {
        var deadListeners = new List<WeakReference<Action<object, ThemeAppliedEventArgs>>>();
        foreach (WeakReference<Action<object, ThemeAppliedEventArgs>> listener in _listeners)
        {
            if (listener.TryGetTarget(out Action<object, ThemeAppliedEventArgs> action))
            {
                // A listener that throws stops the loop, so later listeners miss the event and
                // dead entries are not pruned.
                action.Invoke(sender, e);
            }
            else
            {
                // Dead entries are removed after the loop, since changing the list while
                // enumerating it would throw.
                deadListeners.Add(listener);
            }
        }
        foreach (WeakReference<Action<object, ThemeAppliedEventArgs>> deadListener in deadListeners)
        {
            _listeners.Remove(deadListener);
        }
    }

    /// <summary>
    /// Only the delegate is referenced weakly; a lambda that nothing else holds can be collected at
    /// once and then never fire.
    /// </summary>
    public static void AddWeakListener(Action<object, ThemeAppliedEventArgs> action)
    {
        _listeners.Add(new WeakReference<Action<object, ThemeAppliedEventArgs>>(action));
    }
}
