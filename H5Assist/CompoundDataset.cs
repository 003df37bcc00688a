/*
 * Wraps a compound dataset's columns, each an array keyed by its field definition, for lookup by
 * name and element type.
 */
using H5Assist.Identifiers;
using System;
using System.Collections.Generic;

namespace H5Assist;
public class CompoundDataset
{
    Dictionary<CompoundFieldDefinition, Array> _dictionary;

    public CompoundDataset(Dictionary<CompoundFieldDefinition, Array> dic)
    {
        _dictionary = dic;
    }

    /// <summary>
    /// Needs an exact type match on the key; returns null when no field matches.
    /// </summary>
    public T[] GetColumn<T>(string name)
    {
        foreach (var kvp in _dictionary)
        {
            var key = kvp.Key;
            if (key.Name == name && key.Type == typeof(T))
            {
                return kvp.Value as T[];
            }
        }

        return null;
    }
}
