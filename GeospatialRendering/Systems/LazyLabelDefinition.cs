/*
 * Label whose text is built on first read by applying a supplied function to a stored value, then
 * cached.
 */
using System.Numerics;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Systems;

public class LazyLabelDefinition<T> : LabelDefinitionBase
{
    private Func<T, string> _getString;
    private T _val;

    private string _cachedStr = string.Empty;

    public override string Text
    {
        get
        {
            // The empty string is the "not computed yet" marker, so an empty result from the
            // function is recomputed on the next read.
            if (_cachedStr == string.Empty)
            {
                _cachedStr = _getString(_val);
            }

            return _cachedStr;
        }
    }

    public LazyLabelDefinition(Func<T, string> getString, T val, Vectors.Point pt)
    {
        this._getString = getString;
        this._val = val;
        this.PointLocation = pt;
    }
}
