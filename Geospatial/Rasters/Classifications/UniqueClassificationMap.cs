/*
 * Keeps a two-way mapping between integer class codes and unique class names, reading names by
 * code through Map.Forward and codes by name through Map.Backward. AddClassifier and
 * TryAddClassifier reject a name already present and assign the lowest unused code counting from
 * 1. Set stores a caller-chosen code without those checks.
 */
using System;
using System.Collections.Generic;
using Utility.DataStructures;

namespace Geospatial.Rasters.Classifications;

public class UniqueClassificationMap
{
    // Attributes
    public const int DefaultNoDataValue = 0;
    public const int DefaultMissingValue = 9999;

    public Map<int, string> Map { get; }
    public IEnumerable<int> Keys => Map.Forward.Keys;
    public IEnumerable<string> Values => Map.Forward.Values;
    public int Count => Map.Count;

    public UniqueClassificationMap()
    {
        Map = new Map<int, string>();
    }

    public UniqueClassificationMap(Map<int, string> map)
    {        
        Map = map;
    }

    public void Clear()
    {
        Map.Clear();
    }

    public int GetBestID(string className)
    {
        // An unknown name returns DefaultMissingValue (9999) instead of failing.
        return Map.Backward.TryGetValue(className, out var classCode) ? classCode : DefaultMissingValue;
    }

    // Returns false if there is not a valid class ID
    public bool TryGetID(string className, out int value)
    {
        return Map.Backward.TryGetValue(className, out value);
    }

    // Returns false if no string is found by the class ID
    public bool TryGetName(int id, out string className)
    {
        return Map.Forward.TryGetValue(id, out className);
    }

    public int AddClassifier(string name)
    {
        if (Map.ContainsValue(name))
            throw new Exception("Classifier already exists.");

        var nextCode = GetNextAvailableCode();

        if (nextCode == -1)
            throw new Exception("Classifier full!");

        Map.Add(nextCode, name);

        return nextCode;
    }
        
    public void Set(int value, string cls)
    {
        Map.Add(value, cls);
    }
    
    public bool TryAddClassifier(string name, out int code)
    {
        if (Map.ContainsValue(name))
        {
            code = -1;
            return false;
        }
        
        code = GetNextAvailableCode();
        
        if (code == -1)
            return false;

        Map.Add(code, name);
        return true;
    }

    /// <summary>
    /// Linear scan for the first positive code not in use, so 0, the default no-data value, is
    /// never handed out here. With codes {1, 2, 4} in use it returns 3.
    /// </summary>
    private int GetNextAvailableCode()
    {
        for (var i = 1; i <= int.MaxValue; i++)
        {
            if(!Map.ContainsKey(i))
                return i;
        }

        return -1;
    }
}
