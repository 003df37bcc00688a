/*
 * Turns raw pointer input into tool-level hooks. MouseDown, MouseUp, MouseUpFinalized, MouseMoved
 * and MouseManipulated track press and activity state and feed a DoubleInteractionGesture. They
 * route its results to the click, double-click and hold hooks through HandleRestureResult, then
 * call Update. A press sets IsActive. The action ends only in MouseUpFinalized, which MouseUp
 * calls itself unless inertia is allowed; otherwise a caller or Cancel must finish it.
 * ActionInitiated and ActionFinalized fire after the Update that follows a press and a
 * finalization.
 */
using Geospatial.Core.Primitives;
using Geospatial.Rendering.TiledRenderingSystem;
using Geospatial.Vectors;
using Microsoft.Extensions.Logging;
using Utility.Extensions;
using Utility.Logging;
using Utility.Systems;
using Utility.Systems.Gestures;

namespace Geospatial.Rendering.Systems.Tools;

public abstract class MapTool
{
    protected static readonly ILogger _logger = LogHelper.GetLogger(nameof(MapTool));

    protected static readonly ILogger Logger = LogHelper.GetLogger(nameof(MapTool));

    private const int HoldStartPixelThreshold = 5;

    private const int ClickStallMS = 150;

    /// <summary>
    /// Shared gesture state for this tool; every press, release and interjection is fed to it in
    /// order so it can tell clicks, double clicks and holds apart.
    /// </summary>
    private DoubleInteractionGesture _clickGestures;

    public delegate void ActionInitiatedEvent(MapTool sender);
    public event ActionInitiatedEvent? ActionInitiated;

    public delegate void ActionFinalizedEvent(MapTool sender);
    public event ActionFinalizedEvent? ActionFinalized;

    protected PyramidedTileManager Map { get; }
    public Point MouseDownPoint { get; protected set; }
    public Point MouseUpPoint { get; protected set; }
    public Point CurrentPoint { get; protected set; }

    public bool IsActive { get; private set; }

    public bool IsMouseDown { get; protected set; }

    public bool AllowInertia { get; private set; }

    public bool IsIsolatedAction { get; }

    public Func<KeyCode, bool>? IsKeyPressedFunc { get; private init; }

    public MapTool(PyramidedTileManager map, bool isIsolatedAction, Func<KeyCode, bool>? isKeyPressedFunc, bool allowInertia = false, bool segregatedActions = true)
    {
        Map = map;
        AllowInertia = allowInertia;
        IsIsolatedAction = isIsolatedAction;
        IsKeyPressedFunc = isKeyPressedFunc;

        // The gesture receives the ClickStallMS window and the caller's segregatedActions choice.
        _clickGestures = new DoubleInteractionGesture(ClickStallMS, segregatedActions, 10d);
    }

    protected virtual void MouseClicked(Point screenPosition, bool isRightClick) { }

    /// <summary>
    /// The Force methods call the protected hooks directly, bypassing the gesture object and
    /// leaving IsActive, IsMouseDown and the stored points unchanged.
    /// </summary>
    public void ForceMouseClicked(Point screenPosition, bool isRightClick)
    {
        MouseClicked(screenPosition, isRightClick);
    }

    protected virtual void MouseDoubleClicked(Point screenPosition, bool isRightClick) { }

    public void ForceMouseDoubleClicked(Point screenPosition, bool isRightClick)
    {
        MouseDoubleClicked(screenPosition, isRightClick);
    }

    protected virtual void MouseHoldStarted(Point screenPosition, bool isRightClick) { }

    public void ForceMouseHoldStarted(Point screenPosition, bool isRightClick)
    {
        MouseHoldStarted(screenPosition, isRightClick);
    }
    
    protected virtual void MouseHoldEnded(Point screenPosition, bool isRightClick) { }

    public void ForceMouseHoldEnded(Point screenPosition, bool isRightClick)
    {
        MouseHoldEnded(screenPosition, isRightClick);
    }

    protected virtual void MousePositionChanged(Point screenPosition) { }

    public void ForceMousePositionChanged(Point screenPosition)
    {
        MousePositionChanged(screenPosition);
    }

    protected virtual ValueTask Update()
    {
        return ValueTask.CompletedTask;
    }

    public ValueTask ForceUpdate()
    {
        return Update();
    }

    /// <summary>
    /// Maps a gesture result onto exactly one hook; an ignored interjection and Ignore call nothing.
    /// </summary>
    private void HandleRestureResult(GestureResult result, Point position, bool isRightClick)
    {
        if (result != GestureResult.Ignore)
        {
            _logger.LogDebug("Handled map tool gesture result {res}", result);
        }
        switch (result)
        {
            case GestureResult.Single: MouseClicked(position, isRightClick);
                break;
            case GestureResult.Double: MouseDoubleClicked(position, isRightClick);
                break;
            case GestureResult.HoldStart: MouseHoldStarted(position, isRightClick);
                break;
            case GestureResult.HoldEnd: MouseHoldEnded(position, isRightClick);
                break;
            case GestureResult.InterjectionIgnored:
                break;
            case GestureResult.Ignore:
                break;
        }
    }

    public async ValueTask MouseDown(Point mouseDown, bool isRightClick)
    {
        // A second press before a release is ignored, so the gesture sees only one start per
        // release.
        if (IsMouseDown)
        {
            return;
        }

        // If an action is still active, for example after an inertial release not yet finalized,
        // the new press keeps the earlier MouseDownPoint and CurrentPoint.
        if (!IsActive)
        {
            IsActive = true;
            MouseDownPoint = mouseDown;
            CurrentPoint = mouseDown;
        }

        IsMouseDown = true;

        // Coordinates are truncated to whole pixels for the gesture; for example (12.7, 4.2)
        // becomes (12, 4).
        var res = await _clickGestures.InteractionStart(new System.Drawing.Point((int)mouseDown.X, (int)mouseDown.Y));
        HandleRestureResult(res, mouseDown, isRightClick);

        await Update();

        // Raised only after the hooks and Update have run for this press.
        ActionInitiated?.Invoke(this);

    }

    public async ValueTask MouseUp(Point position, bool isRightClick)
    {
        if (!IsMouseDown)
        {
            return;
        }

        IsMouseDown = false;
        MouseUpPoint = position;

        // With inertia allowed the action stays active after release, and MouseUpFinalized or
        // Cancel must end it.
        if (!AllowInertia)
        {
            await MouseUpFinalized(position, isRightClick);
        }
    }

    public async ValueTask MouseUpFinalized(Point position, bool isRightClick)
    {
        // Guards against finishing twice, for example MouseUp followed by Cancel.
        if(!IsActive)
        {
            return;
        }

        IsActive = false;

        // Completing the interaction yields the gesture result for the release, which can fire a
        // click, a double click or a hold end.
        var res = await _clickGestures.InteractionCompleted();
        HandleRestureResult(res, position, isRightClick);

        await Update();

        ActionFinalized?.Invoke(this);
    }

    public async ValueTask MouseMoved(Point position)
    {
        // Moves while the button is down are ignored here; drag positions arrive through
        // MouseManipulated instead.
        if (IsMouseDown)
        {
            return;
        }

        // CurrentPoint follows the pointer only while idle; during an active action it keeps its
        // last value.
        if (!IsActive)
        {
            CurrentPoint = position;
            await TryInterjectAndBeginDrag(position);
        }

        MousePositionChanged(position);
        await Update();
    }

    public async ValueTask MouseManipulated(Point position)
    {
        // Not sure if this is desired. In theory you would always want to update your point when you're dragging.
        // Furthermore, the withholding of dragging updates until the start drag operation can lead to some incongruity
        // since the first manipulatedEvent is an unhandled move with larger delta X and Y values.
        CurrentPoint = position;
        // Unlike MouseMoved, this runs whether or not the button is down, and it always updates
        // CurrentPoint first.
        await TryInterjectAndBeginDrag(position);
        MousePositionChanged(position);
        await Update();
    }

    private async ValueTask TryInterjectAndBeginDrag(Point position)
    {
        // Too much action has passed without a mouse up/down, switch out of click mode.
        GestureResult interject = _clickGestures.InteractionInterjection();
        // A successful interjection turns the pending click into a drag: a held button starts a
        // hold, otherwise a hold end is reported, and the button is always reported as left.
        if (interject == GestureResult.InterjectionSucceeded)
        {
            // This lets the tool know that the click is no longer occurring, and the user is now in drag mode.
            HandleRestureResult(IsMouseDown ? GestureResult.HoldStart : GestureResult.HoldEnd, position, false);
            await Update();
        }
    }

    public async ValueTask MouseManipulated(double lastMoveDeltaX, double lastMoveDeltaY)
    {
        // Deltas are added to CurrentPoint; for example (100, 50) with deltas (3, -2) gives (103,
        // 48).
        await MouseManipulated(new Point(CurrentPoint.X + lastMoveDeltaX, CurrentPoint.Y + lastMoveDeltaY));
    }

    public async ValueTask Cancel()
    {
        if(!IsActive)
        {
            return;
        }

        // Cancelling finishes the action at the last known point as a left-button release.
        await MouseUpFinalized(CurrentPoint, false);
    }

    public virtual async ValueTask Invalidate()
    {
        await Update();
    }

    protected bool IsMouseDownValid()
    {
        // NaN coordinates mark MouseDownPoint as unset; PanMapTool writes that value after
        // finishing a pan.
        return !double.IsNaN(MouseDownPoint.X) && !double.IsNaN(MouseDownPoint.Y);
    }

    protected bool IsMapValid()
    {
        // A null Map fails this check before IsValid is called.
        return Map != null && Map.IsValid();
    }

    protected void QueueRender()
    {
        if(!IsMapValid())
        {
            return;
        }

        Map.QueueRenderTiles();
    }

    /// <exception cref="System.InvalidOperationException">System hasn't initialized <see cref="IsKeyPressedFunc"/>.</exception>
    public bool IsKeyPressed(KeyCode code)
    {
        // A null callback is logged and throws instead of reporting the key as released.
        if (IsKeyPressedFunc == null)
        {
            Logger.LogError("Tried to check 'key pressed' status, but no IsKeyPressedFunc was attached.");
            throw new InvalidOperationException("No IsKeyPressedFunc was attached.");
        }
        
        return IsKeyPressedFunc?.Invoke(code) ?? false;
    }
}
