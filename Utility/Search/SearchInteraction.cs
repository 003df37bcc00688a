/*
 * Pairs a resource name with a click callback, either synchronous or asynchronous; each
 * constructor sets only one of the two, and HasInteraction reports whether either is present.
 */
using System;
using System.Threading.Tasks;

namespace Utility.Search;

public class SearchInteraction
{
    public Func<Task>? OnInteractAsync { get; set; } 

    public Action? OnInteract { get; set; }

    public bool HasInteraction => OnInteractAsync != null || OnInteract != null;

    public string Resource { get; set; }

    public SearchInteraction(string resourceName, Action onClick)
    {
        Resource = resourceName;
        OnInteract = onClick;
    }

    public SearchInteraction(string resourceName, Func<Task> onClickAsync)
    {
        Resource = resourceName;
        OnInteractAsync = onClickAsync;
    }
}
