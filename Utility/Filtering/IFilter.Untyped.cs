using System.Collections;

namespace Utility.Filtering;

/// <summary>
/// A filter over a sequence of any element type.
/// </summary>
public interface IFilter
{
	IEnumerable Filter(IEnumerable source);
}
