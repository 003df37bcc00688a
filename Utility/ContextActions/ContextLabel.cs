
namespace Utility.ContextActions
{
    /// <summary>
    /// A context label is a named set of disposable context states.
    /// A short-hand name of the context, or a semantic description of a context.
    /// </summary>
    public class ContextLabel(string name) : ContextBase(name, false)
    {
    }
}
