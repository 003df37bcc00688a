namespace Geospatial.Rendering.Editing;

/// <summary>
///		This class encapsulates interaction between the view and the layer with regard to modifier keys
///		and mouse button state.  For example, holding left mouse button down, ctrl, both, etc.
///
///		This class is immutable by design, as a new instance should be constructed with each new command.
/// </summary>
public class EditModifiers
{
	/// <summary>
	/// Assigned only in the constructor, so an instance's state never changes; build a new one per
	/// command.
	/// </summary>
	private bool _isCtrlDown;
	private bool _isShiftDown;
	private bool _isAltDown;
	private bool _isRightClick;

	/// <summary>
	///		Create a new modifier state, immutable.
	/// </summary>
	/// <param name="isCtrlDown">
	///		<see langword="true"/> if the 'Control' key is currently depressed, <see langword="false"/> otherwise.
	/// </param>
	/// <param name="isShiftDown">
	///		<see langword="true"/> if the 'Shift' key is currently depressed, <see langword="false"/> otherwise.
	/// </param>
	/// <param name="isAltDown">
	///		<see langword="true"/> if the 'Alt' key is currently depressed, <see langword="false"/> otherwise.
	/// </param>
	/// <param name="isRightClick">
	///		<see langword="true"/> if the interaction is a right click, <see langword="false"/> otherwise.
	/// </param>
	public EditModifiers(bool isCtrlDown, bool isShiftDown, bool isAltDown, bool isRightClick)
	{
		_isCtrlDown = isCtrlDown;
		_isShiftDown = isShiftDown;
		_isAltDown = isAltDown;
		_isRightClick = isRightClick;
	}

	/// <summary>
	/// Right click is a separate flag, so it combines with any key, e.g. Ctrl plus right click.
	/// </summary>
	public bool IsRightClick() => _isRightClick;
	public bool IsCtrlDown() => _isCtrlDown;
	public bool IsShiftDown() => _isShiftDown;
	public bool IsAltDown() => _isAltDown;
}
