/*
 * Keeps a keyed store of values, each held as a factory that is called on every retrieval.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.Rendering
{
    public class CommonData
    {
        private Dictionary<object, Func<object?>>? _data;

        public bool HasData => _data is not null && _data.Count > 0;

        public CommonData()
        {
        }

        public void RegisterCommonData(object key, object data)
        {
            _data ??= [];
            // A plain value is wrapped in a closure. Registering a key again replaces the earlier
            // entry.
            _data[key] = () => data;
        }

        public void RegisterCommonData(object key, Func<object> data)
        {
            _data ??= [];
            _data[key] = data;
        }

        public bool TryRetrieveCommonData(object key, out object? data)
        {
            if(_data is null || key is null)
            {
                data = null;
                return false;
            }

            bool found = _data.TryGetValue(key, out Func<object?>? func);
            if(found)
            {
                data = func.Invoke();
                // A factory that yields null counts as not found.
                return data is not null;
            }

            data = null;
            return false;
        }

        public void Clear()
        {
            // Dropping the dictionary makes HasData false until the next registration.
            _data = null;
        }
    }
}
