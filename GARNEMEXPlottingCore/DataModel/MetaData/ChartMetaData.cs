using System.Collections.Generic;
using System.Linq;
using System.Collections.Specialized;
using GARNEMEX.CS.Collections;

namespace GARNEMEX.Plotting.Core.DataModel.MetaData
{
    /// <summary>
    /// A Generic Implementation of IChartMetaData
    /// </summary>
    /// <typeparam name="Value">The resulting object type whenever someone gets from the collection</typeparam>
    public class ChartMetaData<Value> : AbstractChartMetaData
    {
        /// <summary>
        /// The Values stored in this ChartMetaData Collection
        /// </summary>
        private CustomObservableCollection<Value> _values { get; } = new CustomObservableCollection<Value>();

        /// <summary>
        /// Specifies that there has been changes to this specific MetaData
        /// </summary>
        public override event NotifyCollectionChangedEventHandler CollectionChanged;

        /// <summary>
        /// Convenience Property
        /// </summary>
        public override int Count => _values.Count;

        /// <summary>
        /// Constructor, for convenient initalization
        /// </summary>
        public ChartMetaData(params Value[] initValues)
        {
            // Initial values are loaded before the handler is attached, so the constructor itself
            // never raises CollectionChanged.
            _values.AddRange(initValues, true);
            // Forwards every inner change with this metadata object as the sender, so subscribers
            // see the ChartMetaData instead of the inner collection.
            _values.CollectionChanged += (sender, e) => CollectionChanged?.Invoke(this, e);
        }

        /// <summary>
        /// Removes the first occurrence of the value
        /// </summary>
        /// <param name="param">Value to remove</param>
        public void Remove(Value param)
        {
            _values.Remove(param);
        }
        /// <summary>
        /// Clears the ChartMetaData
        /// </summary>
        public void Clear()
        {
            _values.Clear();
        }

        /// <summary>
        /// Provides a non-generic method of getting generic data
        /// </summary>
        /// <param name="index">An Index into the list of ChartMetaData</param>
        public override object GetValue(int index)
        {
            Value param = default(Value);

            // An index at or beyond Count returns default(Value) instead of throwing; a negative
            // index is not guarded here.
            if (_values.Count > index)
            {
                param = _values[index];
            }

            return param;
        }

        /// <summary>
        /// Adds a value to the underlying collection.
        /// To setup the CollectionChanged Event, the 1st item
        /// required to construct a List, has to be input at the same time.
        /// </summary>
        /// <param name="firstParam">The 1st instance of the ChartMetaData</param>
        /// <param name="values">Any additional values</param>
        public void Add(Value firstParam, params Value[] values)
        {
            // Have to add first param to get the observable collection Change event to fire.
            _values.Add(firstParam);

            // Passing only the first argument gives an empty params array, not null; null arrives
            // only when a caller passes it explicitly.
            if (values != null)
            {
                _values.AddRange(values, true);
            }
        }

        /// <summary>
        /// Adds an enumerable list of values to the underlying collection.
        /// </summary>
        /// <param name="values">The values to add</param>
        public void AddRange(IEnumerable<Value> values)
        {
            _values.AddRange(values, true);
        }

        /// <summary>
        /// Updates the value at the input index, if the index is within the current count.
        /// </summary>
        public void SetValue(Value value, int index)
        {
            // An index at or beyond Count is silently ignored, so SetValue never grows the
            // collection.
            if (_values.Count > index)
            {
                _values[index] = value;
            }
        }
    }
}
