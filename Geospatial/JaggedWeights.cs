using System;
using System.Collections.Generic;
using System.Numerics;

namespace Geospatial;

/// <summary>
/// This stores weights in a jagged array style, which allows storage
/// of varying weights per element.
/// The Info site index array is a number between 0 and the number of (input) elements.
/// The Info array holds the starting index for that elements weights, and the number of weights.
/// The Info.WeightInfo array holds an index into a sites (sensors in one application) values.
/// The site index would correlate with the elements index.
/// The Info.WeightValues are the subset of weights for that site/sensor.
/// Example: 10 raster cells, 20 sensors
/// We iterate the cell indexes 0-9: for (int i = 0; i &lt; 10; i++)
/// Obtain the weight info:
/// We ask the weights object for weights for this element, it returns a Memory&lt;int&gt; of indexes into the sensors, and a Memory&lt;float&gt; of weights, indexed to match the int array.
/// example:
/// weights.GetWeightsForElement(7, out Memory&lt;int&gt; info, out Memory&lt;float&gt; weights);
/// info.Length = 5;
/// weights.Length = 5;
/// This tells us that we are looking at element 7 (raster cell 7), and it is contributed to from 5 sensors
/// The weights array has length 5.
/// The info array (indexes) has length 5.
/// The array of info at position 2 (for example), holds a value that is an index in to the sensor array.
/// (i.e. value may be 14, which says we look at sensor 14).
/// We then get the sensor info from an array of sensors: var sensor = sensors[info.Span[2]];
/// Finally, we obtain the weight value for this element at this position: weights.Span[2] (i.e. weight is not an index)
/// That gives us an understanding of the weight object that is jagged.
///
/// This structure is icky and not particularly elegant. However, I believe it is faster than
/// other mechanisms for the purpose of high-performance. Preferably we would use a structure
/// like jagged arrays or neighbor index cells with weights, but it would slow down the algorithms.
/// It may be slightly cleaner to encapsulate this jagged structure with two classes, moving
/// the Start and Count code to a jagged-class. It is also possible this could be converted
/// into a 2 dimensional weight class. It seems that there is a trade-off for conceptual
/// elegance and high performance. I contend that high performance should be prioritized,
/// and encapsulated so that it is usab.e For now I've improved the naming so it is self explanitory
/// in code-use.
///
/// Other idea: Because of the vast processing requirements (10 seconds processing for very small problems 5000 by 5000 rasters),
/// it could make more sense to match SIMD to the data types. I.e. store weights in struct arrays. Move/copy
/// the sensor information to be stored along with Weight info.
/// Starting info, or restructure to be non-jagged (i.e. have a weight each from each sensor even if default will be applied).
/// If stored in SIMD float4 structs, then we lose the idea of indirect indexing. Hence the need for a direct sensor parameter in the weight
/// struct. Perhaps there is a SIMD data structure for jagged data which could keep weights and velocity together?
/// </summary>
public class JaggedWeights<T> where T : unmanaged, IBinaryFloatingPointIeee754<T>
{
    /// <summary>
    /// StartInfo and CountInfo are indexed by element and must be the same length.
    /// </summary>
    public int Count => StartInfo.Length;
    /// <summary>
    /// Element ranges may overlap, sit anywhere, or be left unused in WeightInfo and WeightValues.
    /// </summary>
    public Memory<int> StartInfo { get; set; } // each cell starts at this index in each of the following Info.
    public Memory<int> CountInfo { get; set; } // each cell has this many box weights.
    public Memory<int> WeightInfo { get; set; } // each weight indicates which box (site/sensor) it is for
    public Memory<T> WeightValues { get; set; } // This is the weights. This is a soooo much more compact way that looping through all sensors, but uses a lot more code.

    public JaggedWeights(Memory<int> startInfo, Memory<int> countInfo, Memory<int> weightInfo, Memory<T> weightValues)
    {
        StartInfo = startInfo;
        CountInfo = countInfo;
        WeightInfo = weightInfo;
        WeightValues = weightValues;
    }

    /// <summary>
    /// The returned slices share memory with this object, so writing through weights changes the
    /// stored values. If start + count runs past the arrays, Slice throws
    /// ArgumentOutOfRangeException.
    /// </summary>
    public void GetWeightsForElement(int elementIndex, out Memory<int> info, out Memory<T> weights)
    {
        var start = StartInfo.Span[elementIndex];
        var subCount = CountInfo.Span[elementIndex];
        info = WeightInfo.Slice(start, subCount);
        weights = WeightValues.Slice(start, subCount);
    }

    /// <summary>
    /// This returns a compacted copy, where the weights of each element are stored
    /// contiguously in element order, and the start indexes are rebuilt accordingly.
    /// </summary>
    public JaggedWeights<T> CopyExpanded()
    {
        var weightValues = new List<T>();
        var weightInfo = new List<int>();
        var countSpan = CountInfo.Span;
        var startSpan = StartInfo.Span;
        var valuesSpan = WeightValues.Span;
        var wSpan = WeightInfo.Span;
        // For example, starts [4,0] with counts [2,1] become [0,2]. The values are copied from
        // positions 4 and 5, then from position 0. An element with count 0 gets the same start as
        // the next element.
        var newStart = StartInfo.ToArray(); // this will be modified in the next loop.
        int start = 0;
        for (int i = 0; i < startSpan.Length; i++)
        {
            newStart[i] = start;
            for (int k = 0; k < countSpan[i]; k++)
            {
                weightInfo.Add(wSpan[startSpan[i] + k]);
                weightValues.Add(valuesSpan[startSpan[i] + k]);
            }
            start += countSpan[i];
        }

        // CountInfo is passed through rather than copied, so the copy and the original share it.
        // Overlapping source ranges are duplicated in the copy.
        return new JaggedWeights<T>(newStart, CountInfo, weightInfo.ToArray(), weightValues.ToArray());
    }

    /// <summary>
    /// Returns false when there are no elements.
    /// </summary>
    public bool HasAnyData()
    {
        var countSpan = CountInfo.Span;
        for (int i = 0; i < countSpan.Length; i++)
        {
            if (countSpan[i] > 0)
            {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// Returns true when there are no elements.
    /// </summary>
    public bool HasDataForAllElements()
    {
        var countSpan = CountInfo.Span;
        for (int i = 0; i < countSpan.Length; i++)
        {
            if (countSpan[i] == 0)
            {
                return false;
            }
        }
        return true;
    }
}
