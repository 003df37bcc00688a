using System.Collections;

namespace Utility.DataStructures;

/// <summary>
/// A read-only view that converts each element of a source list when it is read. The source may be
/// given directly or through a function that is called on every access.
/// </summary>
public class TranslatedList<TIn, TOut> : IReadOnlyList<TOut>
{
	private readonly Func<IEnumerable<TIn>> _source;
	private readonly Func<TIn, TOut> _translate;

	public TranslatedList(IEnumerable<TIn> source, Func<TIn, TOut> translate) : this(() => source, translate) { }

	public TranslatedList(Func<IEnumerable<TIn>> source, Func<TIn, TOut> translate)
	{
		_source = source;
		_translate = translate;
	}

	private IEnumerable<TIn> Source => _source();

	public TOut this[int index] => _translate(Source switch
	{
		IReadOnlyList<TIn> r => r[index],
		IList<TIn> l => l[index],
		var s => s.ElementAt(index)
	});

	public int Count => Source switch
	{
		IReadOnlyCollection<TIn> r => r.Count,
		ICollection<TIn> c => c.Count,
		var s => s.Count()
	};

	public IEnumerator<TOut> GetEnumerator() => Source.Select(_translate).GetEnumerator();

	IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
}
