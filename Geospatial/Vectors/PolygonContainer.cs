/*
 * Holds polygons in a tree where each node owns one polygon and a list of child nodes. AddChild
 * returns the new node so callers can nest further below it, and both recursive methods walk the
 * tree depth-first.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Vectors
{
    public class PolygonContainer
    {
        public readonly Polygon Polygon;
        public readonly List<PolygonContainer> Children;

        public PolygonContainer(Polygon pgon)
        {
            this.Polygon = pgon;
            this.Children = new List<PolygonContainer>();
        }

        public PolygonContainer AddChild(Polygon pgon)
        {
            var container = new PolygonContainer(pgon);
            this.Children.Add(container);
            return container;
        }

        public bool RecurseEnsureAreaInverts()
        {
            var areaSign = Math.Sign(this.Polygon.Area);

            foreach (var child in this.Children)
            {
                // Signs compare as -1, 0 or 1, so a zero-area child under a positive parent
                // passes, but a zero-area child under a zero-area parent fails.
                if (Math.Sign(child.Polygon.Area) == areaSign)
                {
                    return false;
                }

                if (!child.RecurseEnsureAreaInverts())
                {
                    return false;
                }
            }

            return true;
        }

        public List<Polygon> RecurseGetAllPolygons()
        {
            var pgons = new List<Polygon> { this.Polygon };

            pgons.AddRange(this.Children.SelectMany(c => c.RecurseGetAllPolygons()));

            return pgons;
        }
    }
}
