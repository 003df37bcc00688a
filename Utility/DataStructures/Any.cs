namespace Utility.DataStructures;

/// <summary>
/// A value that is either given already evaluated (through the conversion from T) or produced
/// on first use by a delegate. The delegate runs at most once, also when several threads ask.
/// </summary>
public class Any<T>
{
	private T _value;
	private Func<T> _creator;
	private readonly object _lock = new object();

	public Any(T value)
	{
		_value = value;
	}

	public Any(Func<T> creator)
	{
		_creator = creator ?? throw new ArgumentNullException(nameof(creator));
	}

	public bool IsEvaluated => Volatile.Read(ref _creator) is null;

	/// <summary>
	/// The value if it is already evaluated, else default; the delegate is not run.
	/// </summary>
	public T ValueIfAlreadyEvaluated => IsEvaluated ? _value : default;

	public T Value
	{
		get
		{
			if ( IsEvaluated ) return _value;
			lock ( _lock )
			{
				var creator = _creator;
				if ( creator is null ) return _value;
				_value = creator.Invoke();
				Volatile.Write(ref _creator, null);
				return _value;
			}
		}
	}

	public static implicit operator Any<T>(T value) => new Any<T>(value);
}
