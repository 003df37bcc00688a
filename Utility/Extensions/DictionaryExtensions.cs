namespace Utility.Extensions;

public static class DictionaryExtensions
{
	/// <summary>
	/// Disposes every value and empties the dictionary.
	/// </summary>
	public static void DisposeAll<TKey, TValue>(this IDictionary<TKey, TValue> dictionary)
		where TValue : IDisposable
	{
		foreach (var value in dictionary.Values)
		{
			value?.Dispose();
		}
		dictionary.Clear();
	}

	/// <summary>
	/// Removes every entry that <paramref name="predicate"/> matches; returns how many went.
	/// </summary>
	public static int RemoveWhere<TKey, TValue>(this IDictionary<TKey, TValue> dictionary, Func<KeyValuePair<TKey, TValue>, bool> predicate)
	{
		var doomed = dictionary.Where(predicate).Select(kvp => kvp.Key).ToList();
		foreach (var key in doomed)
		{
			dictionary.Remove(key);
		}
		return doomed.Count;
	}
}
