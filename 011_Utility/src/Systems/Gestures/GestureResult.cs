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
}
