/*
 * Turns a stream of press, release and interjection calls for one input into Single, Double,
 * HoldStart, HoldEnd and Ignore results, using one stall-time window. Each press and release waits
 * out the window, then checks shared timestamps, flags and a version counter to see whether
 * another call arrived meanwhile. A release within the window of its press arms a double; a press
 * within the window after that release becomes Double if it is close enough. A press held past the
 * window yields HoldStart, and its release yields HoldEnd.
 */
using System;
using System.Drawing;
using System.Threading.Tasks;

namespace Utility.Systems.Gestures;

public class DoubleInteractionGesture
{
    /// <summary>
    /// Bumped by every press and release, so a waiting press can tell whether anything happened
    /// during its delay.
    /// </summary>
    private int _version = 0;

    private long _lastStartTime = 0;
    private long _lastCompleteTime = 0;

    private bool _waitingForInitialGesture = false;

    private bool _waitingForDoubleGesture = false;

    private bool _didDoubleGesture = false;

    private bool _taskInterjected = false;

    private Point _lastStartPoint = new();

    private readonly int _stallTimeMS;

    private readonly bool _segregatedActions;

    private readonly double _maximumDoubleGestureDriftDistance;

    public DoubleInteractionGesture(int stallTimeMS, bool segregatedActions = true, double maximumDoubleGestureDriftDistance = double.MaxValue)
    {
        _stallTimeMS = stallTimeMS;
        _segregatedActions = segregatedActions;
        _maximumDoubleGestureDriftDistance = maximumDoubleGestureDriftDistance;
    }

    private static long GetCurrentTime()
    {
        // Wall-clock milliseconds from UTC ticks; only differences between them are used.
        return DateTime.UtcNow.Ticks / TimeSpan.TicksPerMillisecond;
    }

    public async ValueTask<GestureResult> InteractionStart(Point position = default)
    {
        _version++;
        _lastStartTime = GetCurrentTime();

        // Example with a 300 ms stall: a press at 0 ms, a release at 100 ms and a press at 250 ms
        // give 150 < 300, so this press is the second half of a double.
        if (_waitingForDoubleGesture && _lastStartTime - _lastCompleteTime < _stallTimeMS)
        {
            _waitingForDoubleGesture = false;
            _didDoubleGesture = true;

            // With the default drift of double.MaxValue, any distance counts as a double.
            if (Distance(_lastStartPoint, position) < _maximumDoubleGestureDriftDistance)
            {
                return GestureResult.Double;
            }
            else
            {
                return GestureResult.Single;
            }
        }

        var lastVersion = _version;
        _lastStartPoint = position;
        _taskInterjected = false;
        _waitingForInitialGesture = true;
        await Task.Delay(_stallTimeMS);
        _waitingForInitialGesture = false;

        if (_taskInterjected)
        {
            _taskInterjected = false;
            _waitingForDoubleGesture = false;
            return GestureResult.Ignore;
        }

        // HoldStart only if no release and no other press came during the wait, as with a press at
        // 0 ms still held at 300 ms.
        if (_lastCompleteTime < _lastStartTime && lastVersion == _version)
        {
            return GestureResult.HoldStart;
        }

        return GestureResult.Ignore;
    }

    public GestureResult InteractionInterjection()
    {
        // An interjection only works while a fresh press is still in its window, only once per
        // press, and never for the second press of a double.
        if (_didDoubleGesture || !_waitingForInitialGesture || _taskInterjected)
        {
            return GestureResult.InterjectionIgnored;
        }

        _taskInterjected = true;
        _didDoubleGesture = false;
        _waitingForDoubleGesture = false;
        return GestureResult.InterjectionSucceeded;
    }

    public async ValueTask<GestureResult> InteractionCompleted()
    {
        _version++;
        _lastCompleteTime = GetCurrentTime();
        if (_didDoubleGesture)
        {
            _didDoubleGesture = false;
            return GestureResult.Ignore;
        }

        // A release at or after the stall time counts as the end of a hold.
        if (_lastCompleteTime - _lastStartTime < _stallTimeMS)
        {
            // An interjected press is no longer a tap; its release ends the hold the caller began.
            if (_taskInterjected)
            {
                _taskInterjected = false;
                return GestureResult.HoldEnd;
            }
            _waitingForDoubleGesture = true;

            // Without segregation, a tap reports Single at once, and a following press can still
            // yield Double.
            if (!_segregatedActions)
            {
                return GestureResult.Single;
            }
            await Task.Delay(_stallTimeMS);
            if (_taskInterjected)
            {
                _taskInterjected = false;
                return GestureResult.Ignore;
            }

            // Single only if no new press arrived and the double wait is still armed; otherwise a
            // later press reports for itself.
            if (_lastStartTime < _lastCompleteTime && _waitingForDoubleGesture)
            {
                return GestureResult.Single;
            }
        }
        else
        {
            return GestureResult.HoldEnd;
        }

        return GestureResult.Ignore;
    }

    public double Distance(Point p1, Point p2)
    {
        var a = p2.X - p1.X;
        var b = p2.Y - p1.Y;
        return Math.Sqrt(a * a + b * b);
    }
}
