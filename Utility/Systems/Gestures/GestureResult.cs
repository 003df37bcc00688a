namespace Utility.Systems.Gestures;

public enum GestureResult
{
	Ignore,
	HoldStart,
	HoldEnd,
	Single,
	Double,
	InterjectionIgnored,
	InterjectionSucceeded,
	// Names the map tools use for the same results.
	Undetermined = Ignore,
	Clicked = Single,
	DoubleClicked = Double,
	Stalemate = InterjectionIgnored,
	ClickGestureCancelled = InterjectionSucceeded,
}
