using System;
using System.Threading.Tasks;

namespace Utility {
    /// <summary>
    /// Represents a <see cref="Task"/> that has a weight assigned.  If this task isn't a <see cref="WeightedTask"/>
    /// then the default weight is 1.  If it is, then it's the given integer weight that is > 0.
    /// </summary>
    public class WeightedTask : Task {
        private readonly int _weight;

        public int Weight {
            get { return _weight; }
        }

        /// <summary>
        /// Like any Task built from a constructor, the task is created but not started.
        /// </summary>
        public WeightedTask(Action action, int weight)
            : base(action) {
            // Weights below 1 are rejected, so every WeightedTask has weight at least 1, matching
            // the default weight of plain tasks.
            if (weight < 1) {
                throw new ArgumentOutOfRangeException("weight");
            }

            _weight = weight;
        }
    }
}
