/*
 * Groups points into clusters: each added point joins the nearest existing Neighborhood when
 * within the radius, or starts a new one. Distance between clusters is the smallest point-to-point
 * distance between them. Merge repeatedly fuses any two clusters closer than the radius, because a
 * cluster grown by later additions can come within reach of one made earlier. Add alone never
 * joins two existing clusters, so Merge must be called to get that fusion.
 */
namespace Geospatial.DataStructures
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Geospatial.Vectors;

    /// <summary>
    /// Stores point/key pairs in insertion order, and duplicates are kept.
    /// </summary>
    public class Neighborhood<T>
    {
        private List<Tuple<Point, T>> _items;

        public Neighborhood()
        {
            _items = new List<Tuple<Point, T>>();
        }

        public IEnumerable<Point> Points
        {
            get
            {
                foreach (var item in _items)
                {
                    yield return item.Item1;
                }
            }
        }

        public IEnumerable<T> Keys
        {
            get
            {
                foreach (var item in _items)
                {
                    yield return item.Item2;
                }
            }
        }

        public IEnumerable<Tuple<Point, T>> Items
        {
            get
            {
                foreach (var item in _items)
                {
                    yield return item;
                }
            }
        }

        public void Add(Point pt, T key)
        {
            _items.Add(new Tuple<Point, T>(pt, key));
        }

        public void Add(Tuple<Point, T> kvp)
        {
            _items.Add(kvp);
        }

        /// <summary>
        /// Smallest distance between any point here and any point in other; an empty neighborhood
        /// on either side gives double.MaxValue.
        /// </summary>
        public double DistanceTo(Neighborhood<T> other)
        {
            var dist = double.MaxValue;
            foreach (Point pt in this.Points)
            {
                dist = Math.Min(dist, other.DistanceTo(pt));
            }

            return dist;
        }

        public double DistanceTo(Point pt)
        {
            var dist = double.MaxValue;
            foreach (var pt1 in this.Points)
            {
                dist = Math.Min(dist, pt1.DistanceTo(pt));
            }

            return dist;
        }

        public void Import(Neighborhood<T> other)
        {
            foreach (var item in other.Items)
            {
                Add(item);
            }
        }
    }

    public class NeighborhoodSpatialIndex<T>
    {
        private double _radius;
        private List<Neighborhood<T>> _neighborhoods;

        public IEnumerable<Neighborhood<T>> Neighborhoods
        {
            get
            {
                for (var i = 0; i < _neighborhoods.Count; i++)
                {
                    yield return _neighborhoods[i];
                }
            }
        }

        public NeighborhoodSpatialIndex(double radius)
        {
            _radius = radius;
            _neighborhoods = new List<Neighborhood<T>>();
        }

        public void Add(Point pt, T key)
        {
            ClosestNeighborhood(pt, out var nIdx, out var dist);
            // A distance exactly equal to the radius still joins the closest neighborhood here,
            // while Merge needs a strictly smaller distance.
            if (nIdx == -1 || dist > _radius)
            {
                _neighborhoods.Add(new Neighborhood<T>());
                _neighborhoods.Last().Add(pt, key);
            }
            else
            {
                _neighborhoods[nIdx].Add(pt, key);
            }
        }

        /// <summary>
        /// After each merge the scan restarts from the beginning, and the loop ends only after a
        /// full pass finds no pair closer than the radius. Example: radius 1 and points at x = 0,
        /// 1.5, 0.75 give clusters {0, 0.75} and {1.5}, which are 0.75 apart and so become one.
        /// </summary>
        public void Merge()
        {
            bool isMerged;
            do
            {
                isMerged = false;
                for (var i = 0; i < _neighborhoods.Count; i++)
                {
                    var nbgh1 = _neighborhoods[i];
                    for (var j = i + 1; j < _neighborhoods.Count; j++)
                    {
                        var nbgh2 = _neighborhoods[j];
                        if (nbgh1.DistanceTo(nbgh2) < _radius)
                        {
                            nbgh1.Import(nbgh2);
                            // The list being indexed shrinks here, which is why both loops break
                            // at once instead of continuing.
                            _neighborhoods.Remove(nbgh2);
                            isMerged = true;
                            break;
                        }
                    }

                    if (isMerged)
                    {
                        break;
                    }
                }
            } while (isMerged);
        }

        /// <summary>
        /// Leaves nIdx at -1 and dist at double.MaxValue when there are no neighborhoods; on ties
        /// the earlier index is kept.
        /// </summary>
        private void ClosestNeighborhood(Point pt, out int nIdx, out double dist)
        {
            dist = double.MaxValue;
            nIdx = -1;
            for (var i = 0; i < _neighborhoods.Count; i++)
            {
                var currentDist = _neighborhoods[i].DistanceTo(pt);
                if (currentDist < dist)
                {
                    dist = currentDist;
                    nIdx = i;
                }
            }
        }
    }
}
