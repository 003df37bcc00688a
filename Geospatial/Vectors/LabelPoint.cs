namespace Geospatial.Vectors
{
    /// <summary>
    /// Label placement: the point inside a polygon farthest from its edges (pole of
    /// inaccessibility), found by splitting square cells that could still hold a farther point.
    /// </summary>
    public static class LabelPoint
    {
        public static Point BestLabelPoint(this Polygon polygon, double minimumWidth = 0, double precision = 0.01,
            double maxDistance = double.MaxValue, int maxIterations = 20)
        {
            return Find(new[] { polygon }, polygon.Segments, minimumWidth, precision, maxDistance, maxIterations);
        }

        public static Point BestLabelPoint(this ComplexPolygon polygon, double minimumWidth = 0, double precision = 0.01,
            double maxDistance = double.MaxValue, int maxIterations = 20)
        {
            return Find(polygon.Rings, polygon.Segments, minimumWidth, precision, maxDistance, maxIterations);
        }

        /// <summary>
        /// rings are taken even-odd (holes inside the outer ring). Cells narrower than
        /// minimumWidth are not split, nor cells that can't beat the best distance by more than
        /// precision, nor cells maxIterations halvings deep. The search stops early once a point
        /// maxDistance from the edges is found.
        /// </summary>
        static Point Find(IReadOnlyList<Polygon> rings, IReadOnlyList<Segment> segments, double minimumWidth,
            double precision, double maxDistance, int maxIterations)
        {
            Extent ext = Extent.Union(rings.Select(r => r.Extent));
            double size = Math.Min(ext.Width, ext.Height);
            if (rings.Count == 0 || segments.Count == 0) return Point.NullPoint;
            if (size <= 0) return rings[0][0];

            double Distance(Point p)
            {
                double d = double.MaxValue;
                foreach (var s in segments) d = Math.Min(d, s.DistanceToPointSquared(p.X, p.Y, out _));
                bool inside = rings.Count(r => r.Contains(p)) % 2 == 1;
                return (inside ? 1 : -1) * Math.Sqrt(d);
            }

            var queue = new PriorityQueue<(Point c, double h, double d, int depth), double>();
            void Enqueue(Point c, double h, int depth)
            {
                double d = Distance(c);
                // h·√2 bounds how much farther any point of the cell can be.
                queue.Enqueue((c, h, d, depth), -(d + h * Math.Sqrt(2)));
            }

            double h0 = size / 2;
            for (double x = ext.MinX; x < ext.MaxX; x += size)
                for (double y = ext.MinY; y < ext.MaxY; y += size)
                    Enqueue(new Point(x + h0, y + h0), h0, 0);

            Point best = ext.Center;
            double bestD = Distance(best);
            while (queue.TryDequeue(out var cell, out _))
            {
                if (cell.d > bestD)
                {
                    best = cell.c;
                    bestD = cell.d;
                    if (bestD >= maxDistance) break;
                }
                if (cell.d + cell.h * Math.Sqrt(2) - bestD <= precision ||
                    cell.h * 2 < minimumWidth || cell.depth >= maxIterations) continue;

                double h = cell.h / 2;
                Enqueue(new Point(cell.c.X - h, cell.c.Y - h), h, cell.depth + 1);
                Enqueue(new Point(cell.c.X + h, cell.c.Y - h), h, cell.depth + 1);
                Enqueue(new Point(cell.c.X - h, cell.c.Y + h), h, cell.depth + 1);
                Enqueue(new Point(cell.c.X + h, cell.c.Y + h), h, cell.depth + 1);
            }
            return best;
        }
    }
}
