/*
 * Lets typed filters also act as a non-generic IFilter: the untyped Filter casts each element to T
 * and delegates.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Filtering;

public interface IFilter<T> : IFilter
{
    IEnumerable<T> Filter(IEnumerable<T> source);

    IEnumerable IFilter.Filter(IEnumerable source)
    {
        return Filter(source.Cast<T>());
    }
}
