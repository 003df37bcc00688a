namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Data;
using GARNEMEX.Plotting.Core;

/// <summary>
/// Class to convert between RenderQuality enumeration and display string along with list of render qualities.
/// </summary>
class RenderQualityToStringConverter : IValueConverter
{
    private Dictionary<RenderQuality, string> _converter = new Dictionary<RenderQuality, string>();

    public RenderQualityToStringConverter()
    {
        _converter.Add(RenderQuality.FAST_QUALITY, "Simple");
    }

    #region IValueConverter Implementation

    /// <summary>
    /// From RenderQuality enumeration to name string or list of names of render qualities
    /// </summary>
    /// <param name="value">RenderQuality enumeration or array of RenderQuality enumerations</param>
    /// <param name="targetType"> Not used </param> 
    /// <param name="parameter"> Not used </param>
    /// <param name="culture"> Not used </param>
    /// <returns>string or list of RenderQualities</returns>
    public object Convert(object? value, Type targetType, object? parameter, System.Globalization.CultureInfo? culture)
    {
        // An array gives a list of display names for filling a selection list. A single value
        // gives one name. Anything else, including null, gives an empty string.
        if (value is RenderQuality[])
        {
            return GetQualityArray((value as RenderQuality[])!);
        }
        else if (value is RenderQuality quality)
        {
            return GetQualityString(quality);
        }
        return "";
    }

    /// <summary>
    /// Helper function converts a RenderQuality to its name string
    /// </summary>
    /// <param name="value">RenderQuality to convert</param>
    /// <returns>string - name of value</returns>
    private string GetQualityString(RenderQuality value)
    {
        RenderQuality state = value;
        // Values not in the dictionary still get a readable label instead of throwing.
        string valueString = "Invalid Quality: " + state.ToString();
        if (_converter.ContainsKey(state))
        {
            valueString = _converter[state];
        }

        return valueString;
    }

    /// <summary>
    /// Coverts an array of RenderQualities to a list of their name strings
    /// </summary>
    /// <param name="renderQuality">List of RenderQuality enumerations</param>
    /// <returns>List of strings</returns>
    private List<string> GetQualityArray(RenderQuality[] renderQuality)
    {
        var strings = new List<string>();
        foreach (RenderQuality quality in renderQuality)
        {
            strings.Add(GetQualityString(quality));
        }

        return strings;
    }

    /// <summary>
    /// Converts a Name string into its corresponding RenderQuality
    /// Current limitation is that this converter only supports two way conversion from RenderQuality to String
    /// </summary>
    /// <param name="value">String to convert</param>
    /// <param name="targetType"> Not used </param>
    /// <param name="parameter"> Not used </param>
    /// <param name="culture"> Not used </param>
    /// <returns>RenderQuality value corresponding to value</returns>
    public object ConvertBack(object? value, Type targetType, object? parameter, System.Globalization.CultureInfo? culture)
    {
        // Null and unknown names both map to FAST_QUALITY, so a binding always gets a valid enum
        // value back.
        if(value == null)
        {
            return RenderQuality.FAST_QUALITY;
        }
        // in order to handle additional render qualities, we would add their names to the
        // dictionary in the constructor
        RenderQuality defaultQuality = RenderQuality.FAST_QUALITY;
        foreach (RenderQuality renderQuality in Enum.GetValues(typeof(RenderQuality)))
        {
            // Equals compares the stored name with the incoming object, so only an exact,
            // case-sensitive string match selects a quality.
            if (_converter.ContainsKey(renderQuality) && Equals(_converter[renderQuality], value))
            {
                defaultQuality = renderQuality;
                break;
            }
        }
        return defaultQuality;
    }

    #endregion
}
