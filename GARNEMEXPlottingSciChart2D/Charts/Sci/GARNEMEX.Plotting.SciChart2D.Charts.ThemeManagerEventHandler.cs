/*
 * Relays SciChart's ThemeApplied event to listeners without keeping their targets alive. Each
 * listener is held through a weak reference. A ConditionalWeakTable keyed by the delegate's target
 * keeps the delegate reachable exactly as long as that target lives. Delegates with no target,
 * such as static methods, are kept in a strong list for good. On each event, live delegates are
 * invoked and collected ones are pruned after the loop.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using SciChart.Charting;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci;
public static class ThemeManagerEventHandler
{
    private static readonly List<WeakReference<Action<object, ThemeAppliedEventArgs>>>
        _listeners = new List<WeakReference<Action<object, ThemeAppliedEventArgs>>>();

    /// <summary>
    /// The table holds the target weakly, but each list strongly holds that target's delegates.
    /// This stops a delegate, often a compiler-created object, from being collected while its
    /// target is still in use.
    /// </summary>
    private static readonly ConditionalWeakTable<object, List<Action<object, ThemeAppliedEventArgs>>>
        _delegatesByTarget = new ConditionalWeakTable<object, List<Action<object, ThemeAppliedEventArgs>>>();

    /// <summary>
    /// Entries are never removed, so static listeners receive every later theme change.
    /// </summary>
    private static readonly List<Action<object, ThemeAppliedEventArgs>>
        _staticDelegates = new List<Action<object, ThemeAppliedEventArgs>>();

    static ThemeManagerEventHandler()
    {
        // The subscription is made on first use of this class, so events raised before any
        // AddWeakListener call are not relayed.
        ThemeManager.ThemeApplied += ThemeApplied;
    }

    private static void ThemeApplied(object sender, ThemeAppliedEventArgs e)
    {
        var deadListeners = new List<WeakReference<Action<object, ThemeAppliedEventArgs>>>();
        foreach (WeakReference<Action<object, ThemeAppliedEventArgs>> listener in _listeners)
        {
            if (listener.TryGetTarget(out Action<object, ThemeAppliedEventArgs> action))
            {
                action.Invoke(sender, e);
            }
            else
            {
                deadListeners.Add(listener);
            }
        }
        // Dead entries are removed after the loop because changing _listeners during the foreach
        // would throw InvalidOperationException.
        foreach (WeakReference<Action<object, ThemeAppliedEventArgs>> deadListener in deadListeners)
        {
            _listeners.Remove(deadListener);
        }
    }

    /// <summary>
    /// The delegate is kept alive for as long as its target object lives; the target itself is
    /// referenced weakly.
    /// </summary>
    public static void AddWeakListener(Action<object, ThemeAppliedEventArgs> action)
    {
        if (action.Target != null)
        {
            _delegatesByTarget.GetOrCreateValue(action.Target).Add(action);
        }
        else
        {
            _staticDelegates.Add(action);
        }
        // Both instance and static delegates get a weak entry. Only their strong holder differs.
        _listeners.Add(new WeakReference<Action<object, ThemeAppliedEventArgs>>(action));
    }
}
