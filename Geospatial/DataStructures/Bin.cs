/*
 * Stores values of type T at 2D points in a quadtree of square bins, each with a center, a full
 * side length, a parent and four child quadrants. A bin whose FirstQuadrant is null is a leaf and
 * keeps parallel Items and itemCoordinates lists plus running X and Y Stats. Inserts and removals
 * route a point down through WhatQuadrant to one leaf. A leaf that overflows splits into four
 * half-size children only when its points are spread widely enough, and a removal that leaves
 * all-leaf siblings at or under the limit folds them back into their parent. Both changes set the
 * RootBinLevel's Dirty flag, and children draw IDs from its shared counter, so inserts and
 * removals take that root. Read methods either descend to one leaf or walk the whole subtree to
 * collect, count, estimate or filter entries by rectangle, circle, segment or exact point.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Utility;

namespace Geospatial.DataStructures
{
    /// <summary>
    /// A square bin whose SideLen is the full edge length, so its edges lie at Center ± SideLen/2,
    /// as the split, neighbor, estimate and rectangle code all compute.
    /// </summary>
    public class Bin<T>
    {
        /// <summary>
        /// Leaves _sizeLimit at 0 and every property at its default, so the first InsertValue on
        /// such a bin already fails the capacity check (0 + 1 &gt; 0) and goes straight to the
        /// spread test.
        /// </summary>
        internal Bin()
        {
        }

        /// <summary>
        /// Builds a bin with no Parent, so the upward merge walk and the flag propagation in the
        /// removal and insert paths stop at it.
        /// </summary>
        internal Bin(int sizeLimit, Vectors.Point center, double sideLen, int id)
        {
            _sizeLimit = sizeLimit;
            Center = center;
            SideLen = sideLen;
            NumItems = 0;
            ID = id;
        }
        /// <summary>
        /// Used by the split in InsertValue; each child receives the parent's _sizeLimit, so every
        /// bin produced by splitting shares one limit, which the merge test relies on when it
        /// compares ancestor child counts against the removing leaf's own limit.
        /// </summary>
        internal Bin(int sizeLimit, Vectors.Point center, double sideLen, Bin<T> parent, int id)
        {
            _sizeLimit = sizeLimit;
            Center = center;
            SideLen = sideLen;
            NumItems = 0;
            Parent = parent;
            ID = id;
        }
        /// <summary>
        /// Fraction of SideLen used in the split spread test; the effective threshold is
        /// min(SDRATIOTHRESHOLD * SideLen, SDABSOLUTETHRESHOLD).
        /// </summary>
        public const double SDRATIOTHRESHOLD = 0.01;
        /// <summary>
        /// Set once at construction; children created by a split take successive values from the
        /// root's NextIDNumber counter.
        /// </summary>
        public int ID { get; private set; }
        /// <summary>
        /// Counts entries held directly by this bin: it tracks Items.Count on a leaf, drops to 0
        /// when the bin splits, and rises by the children's total when it absorbs them in a merge.
        /// </summary>
        public int NumItems { get; internal set; }
        /// <summary>
        /// The split point WhatQuadrant compares against and the middle of the bin's square.
        /// </summary>
        public Vectors.Point Center { get; private set; }
        /// <summary>
        /// How many entries a leaf holds before the next insert triggers the split test; it is also
        /// the starting capacity of the leaf's lists.
        /// </summary>
        private int _sizeLimit;
        /// <summary>
        /// Null for the root; the removal merge walk climbs this chain until it reaches null.
        /// </summary>
        public Bin<T> Parent { get; private set; }
        /// <summary>
        /// The split sets all four children together and the merge clears all four together, which
        /// is why IsLeafNode tests FirstQuadrant alone. Relative to Center, 1 is upper-left, 2
        /// upper-right, 3 lower-left and 4 lower-right.
        /// </summary>
        public Bin<T> FirstQuadrant { get; internal set; }
        public Bin<T> SecondQuadrant { get; internal set; }
        public Bin<T> ThirdQuadrant { get; internal set; }
        public Bin<T> FourthQuadrant { get; internal set; }
        /// <summary>
        /// Running statistics of the X (and, in statsObjY, Y) coordinates held by this leaf: fed on
        /// insert, reduced on removal, replaced by fresh objects on split and by Stats.Combine of
        /// the children on merge.
        /// </summary>
        public Stats statsObjX { get; internal set; }
        public Stats statsObjY { get; internal set; }
        /// <summary>
        /// Full edge length; each split halves it for the children.
        /// </summary>
        public double SideLen { get; internal set; }
        /// <summary>
        /// Parallel to itemCoordinates: index i of each list describes the same entry, so every add
        /// and remove touches both at the same index. Null until an insert reaches this bin as a
        /// leaf; a split replaces it with an empty list rather than null.
        /// </summary>
        public List<T> Items { get; internal set; }
        /// <summary>
        /// Coordinates of the entries in Items, kept at the same indexes.
        /// </summary>
        public List<Vectors.Point> itemCoordinates { get; internal set; }

        /// <summary>
        /// Upper cap on the split spread threshold, so large bins need at most this much standard
        /// deviation on one axis to split.
        /// </summary>
        const double SDABSOLUTETHRESHOLD = 0.1;

        /// <summary>
        /// One flag per quadrant, indexed by quadrant number minus one; set when an item lands in
        /// that child, or when that child reports that all four of its own children are flagged.
        /// </summary>
        public bool[] ChildrenHaveItems = new bool[4];

        /// <summary>
        /// Hands out this bin's own Items list, not a copy: it is null if the bin never received
        /// items and empty if it has split, and changes made through it bypass NumItems, the
        /// coordinate list and the stats.
        /// </summary>
        public static implicit operator List<T>(Bin<T> b)
        {
            return b.Items;
        }

        /// <summary>
        /// Takes a point and determines what quadrant the point falls into.
        /// </summary>
        /// <param name="pt">Coordinate to grade.</param>
        /// <returns>Quadrant Number</returns>
        internal int WhatQuadrant(Vectors.Point pt)
        {
            //First Quadrant
            if (pt.Y > Center.Y)
            {
                // Upper half; a point with X equal to Center.X goes to quadrant 2, so the vertical
                // dividing line belongs to the right-hand quadrants.
                if (pt.X < Center.X)
                {
                    return 1;
                }

                //Second Quadrant
                else
                {
                    return 2;
                }
            }
            //Not First Quadrant
            else if (pt.Y < Center.Y)
            {
                //Done with First

                if (pt.X < Center.X)
                {
                    //Third Quadrant
                    return 3;
                }
                else
                {
                    //Fourth Qudarant
                    return 4;
                }
            }
            //Points fall on the Axis.
            else if (pt.Y == Center.Y)
            {
                //Points fall in First quadrant with y axis
                if (pt.X < Center.X)
                {
                    // On the horizontal line through Center points go to the upper quadrants, so a
                    // point at (Center.X - 1, Center.Y) is placed in quadrant 1.
                    return 1;
                }
                //Points fall on origin
                //Points fall in second Quadrant with Y Axis
                else if (pt.X > Center.X || pt.X == Center.X)
                {
                    // Center itself lands in quadrant 2. A NaN coordinate fails every comparison
                    // above and reaches the final return of 2.
                    return 2;
                }
            }

            //Should not occur, but need to return something.
            //We could do something fancier, but we should not reach this point.
            return 2;
        }

        /// <summary>
        /// Adds value at coord under this bin. An internal bin forwards the entry to the child
        /// chosen by WhatQuadrant. A leaf lazily creates its stats and lists, folds coord into the
        /// stats, and then either appends it or, when the append would exceed _sizeLimit and the
        /// spread test passes, splits into four children and pushes every stored entry plus the new
        /// one down. A full leaf whose points are tightly clustered keeps growing past _sizeLimit
        /// instead of splitting, which stops coincident points from causing endless splits.
        /// </summary>
        internal void InsertValue(RootBinLevel<T> root, Vectors.Point coord, T value)
        {
            // statsObjY is created alongside statsObjX, so testing one covers both; internal bins
            // keep no stats.
            if (statsObjX is null && IsLeafNode)
            {
                //They are null, setup another Stat Objects for Y and X.
                statsObjX = new Stats(double.MinValue);
                statsObjY = new Stats(double.MinValue);
            }

            // Items and itemCoordinates are created together here, which is what lets later code
            // test either one for null and treat both alike.
            if (Items == null && IsLeafNode)
            {
                //There isn't a history of a list being served with sizeLimit.
                //Use the predefined size to reduce Contigious resizing.
                Items = new List<T>(_sizeLimit);
                itemCoordinates = new List<Vectors.Point>(_sizeLimit);
            }

            //Child
            if (!IsLeafNode)
            {
                // ChildInsert also refreshes this bin's report to its parent once all four
                // children are flagged.
                ChildInsert(root, coord, value);
            }
            else
            {
                // The stats are updated before the capacity test, so the spread test below
                // includes the incoming point; if the bin then appends instead of splitting, the
                // point is already counted.
                AddToStatsObj(coord);
                // With a limit of 4 and 4 entries held, 5 > 4 sends the fifth insert to the spread
                // test; with 3 held it just appends.
                if ((NumItems + 1) > _sizeLimit)
                {
                    // Splits when either axis is spread widely enough. For SideLen 4 the threshold
                    // is min(0.04, 0.1) = 0.04; for SideLen 100 it is min(1.0, 0.1) = 0.1. If
                    // neither StdDev exceeds it, control falls through to the append below and the
                    // leaf overflows.
                    if (statsObjX.StdDev > Math.Min(SDRATIOTHRESHOLD * SideLen, SDABSOLUTETHRESHOLD) ||
                           statsObjY.StdDev > Math.Min(SDRATIOTHRESHOLD * SideLen, SDABSOLUTETHRESHOLD))
                    {
                        //A Change is required.
                        root.Dirty = true;

                        // QuadLen is both the children's side length and the offset to this bin's
                        // corners; each child center is the midpoint of Center and a corner, i.e.
                        // Center ± SideLen/4. For Center (0,0) and SideLen 8: QuadLen 4, corner
                        // (-4,4), first child centered at (-2,2) with side 4.
                        double QuadLen = SideLen / 2.0;
                        // Quadrant 1 sits upper-left, matching WhatQuadrant's choice for Y above
                        // and X below Center.
                        Vectors.Point Quad1Location = new Vectors.Point(Center.X - QuadLen, Center.Y + QuadLen);
                        Vectors.Point Quad3Location = new Vectors.Point(Center.X - QuadLen, Center.Y - QuadLen);

                        // Quadrants 2 and 4 lie on the right, matching WhatQuadrant.
                        Vectors.Point Quad2Location = new Vectors.Point(Center.X + QuadLen, Center.Y + QuadLen);
                        Vectors.Point Quad4Location = new Vectors.Point(Center.X + QuadLen, Center.Y - QuadLen);

                        //Splitting.
                        Vectors.Point locdif = new Vectors.Point(((Center.X + Quad1Location.X) / 2),
                                                                 ((Center.Y + Quad1Location.Y) / 2));

                        // Each Interlocked.Increment returns the next value of the root's shared
                        // counter, so a counter at 4 gives the children IDs 5, 6, 7 and 8 in
                        // quadrant order.
                        FirstQuadrant = new Bin<T>(_sizeLimit, locdif, QuadLen, this, Interlocked.Increment(ref root.NextIDNumber));

                        locdif = new Vectors.Point(((Center.X + Quad2Location.X) / 2),
                                                   ((Center.Y + Quad2Location.Y) / 2));

                        SecondQuadrant = new Bin<T>(_sizeLimit, locdif, QuadLen, this, Interlocked.Increment(ref root.NextIDNumber));

                        locdif = new Vectors.Point(((Center.X + Quad3Location.X) / 2),
                                    ((Center.Y + Quad3Location.Y) / 2));

                        ThirdQuadrant = new Bin<T>(_sizeLimit, locdif, QuadLen, this, Interlocked.Increment(ref root.NextIDNumber));

                        locdif = new Vectors.Point(((Center.X + Quad4Location.X) / 2),
                                                   ((Center.Y + Quad4Location.Y) / 2));
                        FourthQuadrant = new Bin<T>(_sizeLimit, locdif, QuadLen, this, Interlocked.Increment(ref root.NextIDNumber));

                        // Fresh flags, since none of the new children holds anything yet.
                        ChildrenHaveItems = new bool[4]; //all children are new, so they have no items.

                        // FirstQuadrant is now set, so this bin already counts as internal; each
                        // stored entry is routed to a child through InsertValue, which can split
                        // that child again if it also overflows and passes its own spread test.
                        for (int i = 0; i < NumItems; i++)
                        {
                            //Insert Items into the child quadrants.
                            ChildInsert(root, itemCoordinates[i], Items[i]);
                        }

                        //Insert the new Item.
                        ChildInsert(root, coord, value);

                        //Kill Items in this bin now that we've moved to child.
                        Items = new List<T>();
                        // Empty lists rather than null keep this now-internal bin visible to the
                        // Items != null filters its parent applies in the walk methods, so its
                        // subtree is still collected and counted.
                        itemCoordinates = new List<Vectors.Point>();
                        // Entries now live in the children; this count stays 0 until a merge
                        // refills the bin.
                        NumItems = 0;

                        // Only leaves keep meaningful stats; fresh objects are ready if a merge
                        // turns this bin back into a leaf.
                        statsObjX = new Stats(double.MinValue);
                        statsObjY = new Stats(double.MinValue);

                        // The new entry has already gone to a child, so the append below must be
                        // skipped.
                        return;
                    }
                }
                // Reached when the leaf has room or when its points are too clustered to split.
                Items.Add(value);
                itemCoordinates.Add(coord);
                NumItems++;

                // coord lies inside this bin, so the parent's WhatQuadrant on it names this bin's
                // slot in the parent's flag array.
                if (Parent != null)
                {
                    Parent.ChildrenHaveItems[Parent.WhatQuadrant(coord) - 1] = true;
                }
            }
        }

        /// <summary>
        /// Removes every entry in the leaf that coord routes to whose coordinate lies strictly
        /// inside the square of half-width error around coord, and returns the removed values, or
        /// null when none matched or the leaf never held items. Only that one leaf is searched, so
        /// entries within error but across a bin edge stay. After a removal it walks up the
        /// ancestors and merges all-leaf children whose running count has fallen to the size limit
        /// or below.
        /// </summary>
        internal List<T> RemoveValueWithCoordinatesWithError(RootBinLevel<T> root, Vectors.Point coord, double error)
        {
            if (!IsLeafNode)
            {
                return ChildRemoveWithError(root, coord, error);
            }
            else
            {
                if (Items == null)
                {
                    // A leaf that never received an entry has no lists to search.
                    return null;
                }

                bool RemoveOccurred = false;

                // Created only on the first match, so a null return means nothing was removed.
                List<T> removedValues = null;

                // Walks backward so RemoveAt at index i shifts only entries that were already
                // checked.
                for (int i = itemCoordinates.Count - 1; i >= 0; i--)
                {
                    // Both bounds are strict: with error 0.5 and coord (1,1) a point at (1.4, 0.6)
                    // matches but one at (1.5, 1) does not, and an error of 0 matches nothing.
                    if (((itemCoordinates[i].X > (coord.X - error)) && (itemCoordinates[i].X < (coord.X + error))) && ((itemCoordinates[i].Y > (coord.Y - error)) && (itemCoordinates[i].Y < (coord.Y + error))))
                    {
                        if (removedValues is null)
                        {
                            removedValues = new List<T>();
                        }

                        // The stats are reduced before RemoveAt, while the coordinate is still at
                        // index i.
                        statsObjX.Remove(itemCoordinates[i].X);
                        statsObjY.Remove(itemCoordinates[i].Y);

                        removedValues.Add(Items[i]);
                        itemCoordinates.RemoveAt(i);
                        Items.RemoveAt(i);

                        NumItems--;

                        RemoveOccurred = true;
                    }
                }

                if (RemoveOccurred)
                {
                    //Check if Parent needs to aggregate its Sibling.
                    var sum = 0;
                    // sum is declared outside this loop, so it accumulates across levels: if the
                    // removing leaf's siblings hold 1, 0, 2 and 0 entries the first test sees 3,
                    // and the next ancestor's test adds its own children's counts to that 3.
                    for (var parent = Parent; parent != null; parent = parent.Parent)
                    {
                        // Children that never received entries have null Items and are skipped;
                        // internal children contribute their NumItems, which is 0 after their
                        // split.
                        if (parent.FirstQuadrant.Items != null)
                        {
                            sum += parent.FirstQuadrant.NumItems;
                        }
                        if (parent.SecondQuadrant.Items != null)
                        {
                            sum += parent.SecondQuadrant.NumItems;
                        }
                        if (parent.ThirdQuadrant.Items != null)
                        {
                            sum += parent.ThirdQuadrant.NumItems;
                        }
                        if (parent.FourthQuadrant.Items != null)
                        {
                            sum += parent.FourthQuadrant.NumItems;
                        }

                        // The comparison uses this leaf's own _sizeLimit, which the split gives to
                        // every descendant.
                        if (sum <= _sizeLimit)
                        {
                            // Merging only when all four children are leaves means there are never
                            // grandchildren whose entries would need collecting.
                            if (parent.AllChildren(x => x.IsLeafNode))
                            {
                                // The tree shape is about to change, so the root is marked.
                                root.Dirty = true;
                                //Bigger has dropped below the size limit.
                                //Aggregate all the Children at this point.

                                if (parent.Items == null)
                                {
                                    // After a split these lists are normally empty rather than
                                    // null; they are created only when missing.
                                    parent.Items = new List<T>();
                                    parent.itemCoordinates = new List<Vectors.Point>();
                                }

                                // Whatever stats the parent holds are replaced by the combined
                                // stats a few lines below.
                                if (parent.statsObjX is null)
                                {
                                    parent.statsObjX = new Stats(double.MinValue);
                                    parent.statsObjY = new Stats(double.MinValue);
                                }

                                // Concatenates in quadrant order 1 to 4; the coordinate list uses
                                // the matching order and the two lists are created together in
                                // InsertValue, so indexes stay aligned.
                                parent.Items.AddRange(parent.AllChildren().Where(child => child.Items != null).SelectMany(child => child.Items));
                                parent.itemCoordinates.AddRange(parent.AllChildren().Where(child => child.itemCoordinates != null).SelectMany(child => child.itemCoordinates));

                                // Adds to the parent's count, which has been 0 since the parent
                                // split.
                                parent.NumItems += parent.AllChildren().Sum(child => child.NumItems);

                                // Children that never received entries have null stats and are
                                // left out of the combination.
                                parent.statsObjX = Stats.Combine(parent.AllChildren().Select(child => child.statsObjX).Where(st => !(st is null)).ToList());
                                parent.statsObjY = Stats.Combine(parent.AllChildren().Select(child => child.statsObjY).Where(st => !(st is null)).ToList());

                                //There are no childen. We are now the aggregation.
                                parent.ThirdQuadrant = null;
                                // With its quadrants null the parent is a leaf again, so later
                                // inserts and searches stop there.
                                parent.FourthQuadrant = null;
                                parent.FirstQuadrant = null;
                                parent.SecondQuadrant = null;
                                // The parent has no children to flag any more.
                                parent.ChildrenHaveItems = new bool[4];

                                // The merged parent still contains coord, so the grandparent's
                                // WhatQuadrant on coord names the parent's slot; the loop then
                                // continues upward and can merge again at the next level.
                                if (parent.Parent != null)
                                {
                                    parent.Parent.ChildrenHaveItems[parent.Parent.WhatQuadrant(coord) - 1] = true;
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Nothing matched: a diagnostic line goes to the console and null is returned.
                    System.Console.WriteLine("Why we here....");
                }
                // Null when nothing matched, otherwise the removed values in reverse order of
                // their positions in the leaf.
                return removedValues;
            }
        }

        /// <summary>
        /// Same search square and merge pass as the list-returning overload, but an entry is
        /// removed only if its stored item also Equals value; every such match in the leaf is
        /// removed, and the result says whether any was.
        /// </summary>
        internal bool RemoveValueWithCoordinatesWithError(RootBinLevel<T> root, Vectors.Point coord, double error, T value)
        {
            if (!IsLeafNode)
            {
                return ChildRemoveWithError(root, coord, error, value);
            }
            else
            {

                if (Items == null)
                {
                    return false;
                }

                bool RemoveOccurred = false;

                for (int i = itemCoordinates.Count - 1; i >= 0; i--)
                {
                    if (((itemCoordinates[i].X > (coord.X - error)) && (itemCoordinates[i].X < (coord.X + error))) && ((itemCoordinates[i].Y > (coord.Y - error)) && (itemCoordinates[i].Y < (coord.Y + error))))
                    {
                        // Calls Equals on the stored item, so T's own override, or reference
                        // equality for classes without one, decides the match.
                        if (Items[i].Equals(value))
                        {

                            statsObjX.Remove(itemCoordinates[i].X);
                            statsObjY.Remove(itemCoordinates[i].Y);

                            itemCoordinates.RemoveAt(i);
                            Items.RemoveAt(i);

                            NumItems--;

                            RemoveOccurred = true;
                        }
                    }
                }

                // Same upward merge walk as in the list-returning overload, with sum accumulating
                // across levels.
                if (RemoveOccurred)
                {
                    //Check if Parent needs to aggregate its Sibling.
                    var sum = 0;
                    for (var parent = Parent; parent != null; parent = parent.Parent)
                    {
                        if (parent.FirstQuadrant.Items != null)
                        {
                            sum += parent.FirstQuadrant.NumItems;
                        }
                        if (parent.SecondQuadrant.Items != null)
                        {
                            sum += parent.SecondQuadrant.NumItems;
                        }
                        if (parent.ThirdQuadrant.Items != null)
                        {
                            sum += parent.ThirdQuadrant.NumItems;
                        }
                        if (parent.FourthQuadrant.Items != null)
                        {
                            sum += parent.FourthQuadrant.NumItems;
                        }

                        if (sum <= _sizeLimit)
                        {
                            if (parent.AllChildren(x => x.IsLeafNode))
                            {
                                root.Dirty = true;
                                //Bigger has dropped below the size limit.
                                //Aggregate all the Children at this point.

                                if (parent.Items == null)
                                {
                                    parent.Items = new List<T>();
                                    parent.itemCoordinates = new List<Vectors.Point>();
                                }

                                if (parent.statsObjX is null)
                                {
                                    parent.statsObjX = new Stats(double.MinValue);
                                    parent.statsObjY = new Stats(double.MinValue);
                                }

                                parent.Items.AddRange(parent.AllChildren().Where(child => child.Items != null).SelectMany(child => child.Items));
                                parent.itemCoordinates.AddRange(parent.AllChildren().Where(child => child.itemCoordinates != null).SelectMany(child => child.itemCoordinates));

                                parent.NumItems += parent.AllChildren().Sum(child => child.NumItems);

                                parent.statsObjX = Stats.Combine(parent.AllChildren().Select(child => child.statsObjX).Where(st => !(st is null)).ToList());
                                parent.statsObjY = Stats.Combine(parent.AllChildren().Select(child => child.statsObjY).Where(st => !(st is null)).ToList());

                                //There are no childen. We are now the aggregation.
                                parent.ThirdQuadrant = null;
                                parent.FourthQuadrant = null;
                                parent.FirstQuadrant = null;
                                parent.SecondQuadrant = null;
                                parent.ChildrenHaveItems = new bool[4];

                                if (parent.Parent != null)
                                {
                                    parent.Parent.ChildrenHaveItems[parent.Parent.WhatQuadrant(coord) - 1] = true;
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Nothing matched: a diagnostic line goes to the console and false is
                    // returned.
                    System.Console.WriteLine("Why we here....");
                }
                return RemoveOccurred;
            }
        }

        /// <summary>
        /// Removes entries whose coordinate equals coord exactly and whose item Equals value, then
        /// runs the same upward merge walk; returns whether any entry was removed.
        /// </summary>
        internal bool RemoveValueWithCoordinates(RootBinLevel<T> root, Vectors.Point coord, T value)
        {
            //Child!
            if (FirstQuadrant != null)
            {
                // FirstQuadrant != null is the same test IsLeafNode makes, negated.
                return ChildRemove(root, coord, value);
            }
            else
            {
                if (Items == null)
                {
                    return false;
                }

                bool RemoveOccurred = false;

                for (int i = itemCoordinates.Count - 1; i >= 0; i--)
                {
                    // Exact double equality: a stored 0.1 + 0.2 does not match a requested 0.3.
                    if (itemCoordinates[i].X == coord.X && itemCoordinates[i].Y == coord.Y)
                    {
                        if (Items[i].Equals(value))
                        {
                            statsObjX.Remove(itemCoordinates[i].X);
                            statsObjY.Remove(itemCoordinates[i].Y);

                            itemCoordinates.RemoveAt(i);
                            Items.RemoveAt(i);

                            NumItems--;

                            RemoveOccurred = true;
                        }
                    }
                }

                // Unlike the other removal overloads, no diagnostic is written when nothing
                // matched.
                if (RemoveOccurred)
                {
                    //Check if Parent needs to aggregate its Sibling.
                    var sum = 0;
                    for (var parent = Parent; parent != null; parent = parent.Parent)
                    {
                        if (parent.FirstQuadrant.Items != null)
                        {
                            sum += parent.FirstQuadrant.NumItems;
                        }
                        if (parent.SecondQuadrant.Items != null)
                        {
                            sum += parent.SecondQuadrant.NumItems;
                        }
                        if (parent.ThirdQuadrant.Items != null)
                        {
                            sum += parent.ThirdQuadrant.NumItems;
                        }
                        if (parent.FourthQuadrant.Items != null)
                        {
                            sum += parent.FourthQuadrant.NumItems;
                        }

                        if (sum <= _sizeLimit)
                        {
                            if (parent.AllChildren(x => x.IsLeafNode))
                            {
                                root.Dirty = true;
                                //Bigger has dropped below the size limit.
                                //Aggregate all the Children at this point.

                                if (parent.Items == null)
                                {
                                    parent.Items = new List<T>();
                                    parent.itemCoordinates = new List<Vectors.Point>();
                                }

                                if (parent.statsObjX is null)
                                {
                                    parent.statsObjX = new Stats(double.MinValue);
                                    parent.statsObjY = new Stats(double.MinValue);
                                }

                                parent.Items.AddRange(parent.AllChildren().Where(child => child.Items != null).SelectMany(child => child.Items));
                                parent.itemCoordinates.AddRange(parent.AllChildren().Where(child => child.itemCoordinates != null).SelectMany(child => child.itemCoordinates));

                                parent.NumItems += parent.AllChildren().Sum(child => child.NumItems);

                                parent.statsObjX = Stats.Combine(parent.AllChildren().Select(child => child.statsObjX).Where(st => !(st is null)).ToList());
                                parent.statsObjY = Stats.Combine(parent.AllChildren().Select(child => child.statsObjY).Where(st => !(st is null)).ToList());

                                //There are no childen. We are now the aggregation.
                                parent.ThirdQuadrant = null;
                                parent.FourthQuadrant = null;
                                parent.FirstQuadrant = null;
                                parent.SecondQuadrant = null;
                                parent.ChildrenHaveItems = new bool[4];

                                if (parent.Parent != null)
                                {
                                    parent.Parent.ChildrenHaveItems[parent.Parent.WhatQuadrant(coord) - 1] = true;
                                }
                            }
                        }
                    }
                }
                return RemoveOccurred;
            }
        }

        /// <summary>
        /// Removes every entry whose coordinate equals coord exactly and returns their values, or
        /// null if none; the merge pass matches the other overloads.
        /// </summary>
        internal List<T> RemoveValueWithCoordinates(RootBinLevel<T> root, Vectors.Point coord)
        {
            if (!IsLeafNode)
            {
                return ChildRemove(root, coord);
            }
            else
            {
                if (Items == null)
                {
                    return null;
                }

                bool RemoveOccurred = false;
                List<T> removedValues = null;

                for (int i = itemCoordinates.Count - 1; i >= 0; i--)
                {
                    if (itemCoordinates[i].X == coord.X && itemCoordinates[i].Y == coord.Y)
                    {
                        if (removedValues is null)
                        {
                            // Created only on the first match, so null still means no removal.
                            removedValues = new List<T>();
                        }

                        statsObjX.Remove(itemCoordinates[i].X);
                        statsObjY.Remove(itemCoordinates[i].Y);

                        removedValues.Add(Items[i]);
                        itemCoordinates.RemoveAt(i);
                        Items.RemoveAt(i);

                        NumItems--;

                        RemoveOccurred = true;
                    }
                }

                if (RemoveOccurred)
                {
                    //Check if Parent needs to aggregate its Sibling.
                    var sum = 0;
                    for (var parent = Parent; parent != null; parent = parent.Parent)
                    {
                        if (parent.FirstQuadrant.Items != null)
                        {
                            sum += parent.FirstQuadrant.NumItems;
                        }
                        if (parent.SecondQuadrant.Items != null)
                        {
                            sum += parent.SecondQuadrant.NumItems;
                        }
                        if (parent.ThirdQuadrant.Items != null)
                        {
                            sum += parent.ThirdQuadrant.NumItems;
                        }
                        if (parent.FourthQuadrant.Items != null)
                        {
                            sum += parent.FourthQuadrant.NumItems;
                        }

                        if (sum <= _sizeLimit)
                        {
                            if (parent.AllChildren(x => x.IsLeafNode))
                            {
                                root.Dirty = true;
                                //Bigger has dropped below the size limit.
                                //Aggregate all the Children at this point.

                                if (parent.Items == null)
                                {
                                    parent.Items = new List<T>();
                                    parent.itemCoordinates = new List<Vectors.Point>();
                                }

                                if (parent.statsObjX is null)
                                {
                                    parent.statsObjX = new Stats(double.MinValue);
                                    parent.statsObjY = new Stats(double.MinValue);
                                }

                                parent.Items.AddRange(parent.AllChildren().Where(child => child.Items != null).SelectMany(child => child.Items));
                                parent.itemCoordinates.AddRange(parent.AllChildren().Where(child => child.itemCoordinates != null).SelectMany(child => child.itemCoordinates));

                                parent.NumItems += parent.AllChildren().Sum(child => child.NumItems);

                                parent.statsObjX = Stats.Combine(parent.AllChildren().Select(child => child.statsObjX).Where(st => !(st is null)).ToList());
                                parent.statsObjY = Stats.Combine(parent.AllChildren().Select(child => child.statsObjY).Where(st => !(st is null)).ToList());

                                //There are no childen. We are now the aggregation.
                                parent.ThirdQuadrant = null;
                                parent.FourthQuadrant = null;
                                parent.FirstQuadrant = null;
                                parent.SecondQuadrant = null;
                                parent.ChildrenHaveItems = new bool[4];

                                if (parent.Parent != null)
                                {
                                    parent.Parent.ChildrenHaveItems[parent.Parent.WhatQuadrant(coord) - 1] = true;
                                }
                            }
                        }
                    }
                }

                return removedValues;
            }
        }

        /// <summary>
        /// Both axes are fed together so the X and Y statistics always describe the same set of
        /// points.
        /// </summary>
        private void AddToStatsObj(Vectors.Point coord)
        {
            //Insert into the stats Obj
            statsObjX.Insert(coord.X);
            statsObjY.Insert(coord.Y);
        }

        /// <summary>
        /// Requires all four children to exist; routes the entry with WhatQuadrant, then reports
        /// upward if all four of this bin's flags are now set.
        /// </summary>
        private void ChildInsert(RootBinLevel<T> root, Vectors.Point coord, T value)
        {
            int quadrant = WhatQuadrant(coord);

            if (quadrant == 1)
            {
                FirstQuadrant.InsertValue(root, coord, value);

            }
            else if (quadrant == 2)
            {
                SecondQuadrant.InsertValue(root, coord, value);

            }
            else if (quadrant == 3)
            {
                ThirdQuadrant.InsertValue(root, coord, value);

            }
            else if (quadrant == 4)
            {
                FourthQuadrant.InsertValue(root, coord, value);
            }

            // Runs after the child insert so the flag set by that insert is already included.
            IfAllChildrenHaveItemsTellParent(coord);
        }

        /// <summary>
        /// Sets the parent's flag for this bin's slot only when all four of this bin's
        /// ChildrenHaveItems entries are true; coord, which lies inside this bin, picks the slot.
        /// </summary>
        private void IfAllChildrenHaveItemsTellParent(Vectors.Point coord)
        {
            //Am I telling my parents I have a child who has items?
            if (Parent != null)
            {
                // Starts true and is cleared by the first unset flag, so it ends true only if all
                // four flags are set.
                bool atLeastOneChildHasOneItem = true;
                for (int i = 0; i < ChildrenHaveItems.Length; i++)
                {
                    if (!ChildrenHaveItems[i])
                    {
                        atLeastOneChildHasOneItem = false;
                        break;
                    }
                }
                if (atLeastOneChildHasOneItem)
                {
                    Parent.ChildrenHaveItems[Parent.WhatQuadrant(coord) - 1] = true;
                }
            }
        }

        /// <summary>
        /// Forwards an error-tolerant removal to the one child coord falls in; the match square is
        /// not checked against neighboring children.
        /// </summary>
        private List<T> ChildRemoveWithError(RootBinLevel<T> root, Vectors.Point coord, double error)
        {
            int quadrant = WhatQuadrant(coord);

            List<T> removedValues = null;

            if (quadrant == 1)
            {
                removedValues = FirstQuadrant.RemoveValueWithCoordinatesWithError(root, coord, error);
            }
            else if (quadrant == 2)
            {
                removedValues = SecondQuadrant.RemoveValueWithCoordinatesWithError(root, coord, error);
            }
            else if (quadrant == 3)
            {
                removedValues = ThirdQuadrant.RemoveValueWithCoordinatesWithError(root, coord, error);
            }
            else
            {
                // WhatQuadrant returns only 1 to 4, so this branch covers quadrant 4.
                removedValues = FourthQuadrant.RemoveValueWithCoordinatesWithError(root, coord, error);
            }

            IfAllChildrenHaveItemsTellParent(coord);

            return removedValues;
        }

        /// <summary>
        /// Value-matching counterpart of the router above; wasRemoved stays false if the chosen
        /// child removes nothing.
        /// </summary>
        private bool ChildRemoveWithError(RootBinLevel<T> root, Vectors.Point coord, double error, T value)
        {
            int quadrant = WhatQuadrant(coord);

            bool wasRemoved = false;

            if (quadrant == 1)
            {
                wasRemoved = FirstQuadrant.RemoveValueWithCoordinatesWithError(root, coord, error, value);

            }
            else if (quadrant == 2)
            {

                wasRemoved = SecondQuadrant.RemoveValueWithCoordinatesWithError(root, coord, error, value);

            }
            else if (quadrant == 3)
            {
                wasRemoved = ThirdQuadrant.RemoveValueWithCoordinatesWithError(root, coord, error, value);

            }
            else if (quadrant == 4)
            {
                wasRemoved = FourthQuadrant.RemoveValueWithCoordinatesWithError(root, coord, error, value);
            }

            // Runs after every routed removal, whether or not anything was removed.
            IfAllChildrenHaveItemsTellParent(coord);

            return wasRemoved;
        }

        /// <summary>
        /// Forwards an exact-coordinate removal to the child coord falls in and passes back its
        /// list, which is null when nothing matched.
        /// </summary>
        private List<T> ChildRemove(RootBinLevel<T> root, Vectors.Point coord)
        {
            int quadrant = WhatQuadrant(coord);

            List<T> removedValues = null;
            if (quadrant == 1)
            {
                removedValues = FirstQuadrant.RemoveValueWithCoordinates(root, coord);

            }
            else if (quadrant == 2)
            {

                removedValues = SecondQuadrant.RemoveValueWithCoordinates(root, coord);

            }
            else if (quadrant == 3)
            {
                removedValues = ThirdQuadrant.RemoveValueWithCoordinates(root, coord);

            }
            else
            {
                removedValues = FourthQuadrant.RemoveValueWithCoordinates(root, coord);
            }

            IfAllChildrenHaveItemsTellParent(coord);
            return removedValues;

        }

        /// <summary>
        /// Exact-coordinate, value-matching router; reports the child's success unchanged.
        /// </summary>
        private bool ChildRemove(RootBinLevel<T> root, Vectors.Point coord, T value)
        {
            int quadrant = WhatQuadrant(coord);

            bool wasRemoved = false;
            if (quadrant == 1)
            {
                wasRemoved = FirstQuadrant.RemoveValueWithCoordinates(root, coord, value);

            }
            else if (quadrant == 2)
            {

                wasRemoved = SecondQuadrant.RemoveValueWithCoordinates(root, coord, value);

            }
            else if (quadrant == 3)
            {
                wasRemoved = ThirdQuadrant.RemoveValueWithCoordinates(root, coord, value);

            }
            else
            {
                wasRemoved = FourthQuadrant.RemoveValueWithCoordinates(root, coord, value);
            }

            IfAllChildrenHaveItemsTellParent(coord);
            return wasRemoved;

        }

        /// <summary>
        /// Returns the items in this bin.
        /// Note: No bin descrepency checks are executed.
        /// </summary>
        public List<T> GetItemsFromBin(double xCart, double yCart)
        {
            // Descends by WhatQuadrant to the single leaf containing the point.
            if (!IsLeafNode)
            {
                /*Tail Recursive Call*/
                Vectors.Point coord = new Vectors.Point(xCart, yCart);
                int quadrant = WhatQuadrant(coord);
                List<T> returnlist;
                if (quadrant == 1)
                {
                    returnlist = FirstQuadrant.GetItemsFromBin(xCart, yCart);
                }
                else if (quadrant == 2)
                {
                    returnlist = SecondQuadrant.GetItemsFromBin(xCart, yCart);
                }
                else if (quadrant == 3)
                {
                    returnlist = ThirdQuadrant.GetItemsFromBin(xCart, yCart);
                }
                else
                {
                    returnlist = FourthQuadrant.GetItemsFromBin(xCart, yCart);
                }

                return returnlist;
            }
            else
            {
                // Returns the leaf's own list, not a copy; it is null if that leaf never received
                // an entry.
                return Items;
            }
        }

        /// <summary>
        /// Builds both bins' corners from Center ± SideLen/2 and reports true when any one edge
        /// coordinate of one bin equals the opposite edge of the other; the other axis is not
        /// compared. For this bin at (0,0) with side 2 (right edge 1) and another at (2,10) with
        /// side 2 (left edge 1), the result is true.
        /// </summary>
        public bool IsNeighborBin(Bin<T> bin)
        {
            Vectors.Point topRightBottomLeft = new Vectors.Point(Center.X + SideLen / 2, Center.Y + SideLen / 2);
            Vectors.Point bottomLeftTopRight = new Vectors.Point(Center.X - SideLen / 2, Center.Y - SideLen / 2);

            Vectors.Point topRightBottomLeft1 = new Vectors.Point(bin.Center.X + bin.SideLen / 2, bin.Center.Y + bin.SideLen / 2);
            Vectors.Point bottomLeftTopRight2 = new Vectors.Point(bin.Center.X - bin.SideLen / 2, bin.Center.Y - bin.SideLen / 2);

            if (topRightBottomLeft.X == bottomLeftTopRight2.X ||
                topRightBottomLeft1.X == bottomLeftTopRight.X ||
                topRightBottomLeft.Y == bottomLeftTopRight2.Y ||
                topRightBottomLeft1.Y == bottomLeftTopRight.Y
                )
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Applies predicate to the four children of Parent, this bin included; needs a non-null
        /// Parent, and stops at the first child that fails.
        /// </summary>
        internal bool AllSiblings(Func<Bin<T>, bool> predicate)
        {
            if (predicate.Invoke(Parent.FirstQuadrant) &&
                predicate.Invoke(Parent.SecondQuadrant) &&
                predicate.Invoke(Parent.ThirdQuadrant) &&
                predicate.Invoke(Parent.FourthQuadrant))
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// On a leaf the predicate receives null children; the merge code calls this only on bins
        /// that have children.
        /// </summary>
        internal bool AllChildren(Func<Bin<T>, bool> predicate)
        {
            if (predicate.Invoke(FirstQuadrant) &&
                predicate.Invoke(SecondQuadrant) &&
                predicate.Invoke(ThirdQuadrant) &&
                predicate.Invoke(FourthQuadrant))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Lazy and in fixed order 1 to 4, which sets the order of every flattened result in this
        /// class.
        /// </summary>
        public IEnumerable<Bin<T>> AllChildren()
        {
            yield return FirstQuadrant;
            yield return SecondQuadrant;
            yield return ThirdQuadrant;
            yield return FourthQuadrant;
        }

        /// <summary>
        /// Yields the four bins passed in, in argument order, without looking at this instance's
        /// children.
        /// </summary>
        public IEnumerable<Bin<T>> AllChildren(Bin<T> firstQuad, Bin<T> secondQuad, Bin<T> thirdQuad, Bin<T> fourthQuad)
        {
            yield return firstQuad;
            yield return secondQuad;
            yield return thirdQuad;
            yield return fourthQuad;
        }

        /// <summary>
        /// Estimates how many entries fall inside the query rectangle by assuming each leaf's
        /// entries are spread evenly over its square, rounding each leaf's share up.
        /// </summary>
        public int GetRoughNumValuesFromBin(double Left, double Bottom, double Right, double Top)
        {
            if (!IsLeafNode)
            {
                // Gives this internal bin a non-null Items, which the Items != null filters used
                // by its parent's walks treat as a bin worth visiting.
                if (Items == null)
                {
                    Items = new List<T>();
                }

                // Children with null Items never received entries and are skipped.
                return AllChildren().Where(bin => bin.Items != null).Sum(bin => bin.GetRoughNumValuesFromBin(Left, Bottom, Right, Top));
            }
            else
            {
                //calc the area of intersection.
                var cornerLeft = Center.X - (SideLen / 2);
                var cornerBottom = Center.Y - (SideLen / 2);
                var cornerRight = Center.X + (SideLen / 2);
                var cornerTop = Center.Y + (SideLen / 2);

                // The leaf's share is its count scaled by the overlap area over its own area: 10
                // entries in a bin of side 4 (area 16) with an overlap of 4 give ceil(10 × 4 / 16)
                // = ceil(2.5) = 3.
                var intersectAmount = GeometryTools.GetAreaOfIntersectingRectangles(cornerLeft, cornerBottom, cornerRight, cornerTop, Left, Bottom, Right, Top);

                //All Items in the bin divided by how much of them are within our bounds.
                return (int)Math.Ceiling(NumItems * intersectAmount / Math.Pow(SideLen, 2));
            }
        }

        /// <summary>
        /// Exact total of entries in this subtree, summed from the leaves' NumItems.
        /// </summary>
        public int GetCountValuesFromBin()
        {
            if (!IsLeafNode)
            {
                if (Items == null)
                {
                    Items = new List<T>();
                }

                // Children with null Items never received entries and are skipped.
                return AllChildren().Where(bin => bin.Items != null).Sum(bin => bin.GetCountValuesFromBin());
            }
            else
            {
                // Entries held by a leaf count here; an internal bin's own NumItems, 0 since its
                // split, is not consulted.
                return NumItems;
            }

        }

        /// <summary>
        /// An internal bin returns a new list flattened from its subtree in quadrant order; a leaf
        /// returns its own Items list, which may be null.
        /// </summary>
        public List<T> GetValues()
        {
            if (!IsLeafNode)
            {
                var returnlist = new List<T>();
                // Only children with non-null Items are visited, so an internal child stays
                // reachable through the empty list its split left behind.
                returnlist.AddRange(AllChildren().Where(bin => bin.Items != null).SelectMany(bin => bin.GetItemsFromBinInternal()));
                return returnlist;
            }
            else
            {
                return Items;
            }
        }

        /// <summary>
        /// Lazy recursive flattening used by GetValues; nothing is enumerated until the caller's
        /// AddRange runs.
        /// </summary>
        private IEnumerable<T> GetItemsFromBinInternal()
        {
            if (!IsLeafNode)
            {
                if (Items == null)
                {
                    Items = new List<T>();
                }

                return AllChildren().Where(bin => bin.Items != null).SelectMany(bin => bin.GetItemsFromBinInternal());
            }
            else
            {
                return Items;
            }
        }

        /// <summary>
        /// Replaces each stored value in place with modification's result; coordinates and stats
        /// are untouched, so an entry keeps its old coordinate and stays in the same bin.
        /// </summary>
        internal void DoModificationOnItemsFromBin(Func<T, T> modification)
        {
            if (!IsLeafNode)
            {
                if (Items == null)
                {
                    Items = new List<T>();
                }

                // An internal bin has all four children, so no null checks are needed before
                // recursing.
                FirstQuadrant.DoModificationOnItemsFromBin(modification);
                SecondQuadrant.DoModificationOnItemsFromBin(modification);
                ThirdQuadrant.DoModificationOnItemsFromBin(modification);
                FourthQuadrant.DoModificationOnItemsFromBin(modification);
            }
            else
            {
                // A leaf that never received entries has nothing to modify.
                if (Items is null)
                {
                    return;
                }

                for (int i = 0; i < Items.Count; i++)
                {
                    Items[i] = modification(Items[i]);
                }
            }
        }

        /// <summary>
        /// Coordinate counterpart of GetValues: an internal bin builds a new flattened list, a leaf
        /// returns its own itemCoordinates, which may be null.
        /// </summary>
        public List<Vectors.Point> GetCoordinatesFromBin()
        {
            if (!IsLeafNode)
            {
                var returnlist = new List<Vectors.Point>();
                // Children are filtered on itemCoordinates here, which InsertValue creates
                // alongside Items, so the same children are visited as in GetValues.
                returnlist.AddRange(AllChildren().Where(bin => bin.itemCoordinates != null).SelectMany(bin => bin.GetCoordinatesFromBinInternal()));
                return returnlist;
            }
            else
            {
                return itemCoordinates;
            }
        }

        /// <summary>
        /// Lazy recursive flattening used by GetCoordinatesFromBin.
        /// </summary>
        private IEnumerable<Vectors.Point> GetCoordinatesFromBinInternal()
        {
            if (!IsLeafNode)
            {
                // Makes this internal bin's coordinate list non-null, matching the filter its
                // parent applies.
                if (itemCoordinates == null)
                {
                    itemCoordinates = new List<Vectors.Point>();
                }

                return AllChildren().Where(bin => bin.itemCoordinates != null).SelectMany(bin => bin.GetCoordinatesFromBinInternal());
            }
            else
            {
                return itemCoordinates;
            }
        }

        /// <summary>
        /// Pairs each value with its coordinate by shared index and returns a new list at every
        /// level, so unlike GetValues the result is never the bin's own storage.
        /// </summary>
        public List<Tuple<T, Vectors.Point>> GetValuesAndCoordinatesFromBin()
        {
            if (!IsLeafNode)
            {
                var returnlist = new List<Tuple<T, Vectors.Point>>();
                returnlist.AddRange(AllChildren().Where(bin => bin.itemCoordinates != null).SelectMany(bin => bin.GetValuesAndCoordinatesFromBinInternal()));
                return returnlist;
            }
            else
            {
                List<Tuple<T, Vectors.Point>> returnList = new List<Tuple<T, Vectors.Point>>();
                // The loop condition checks both lists for null, so a leaf that never received
                // entries yields an empty list rather than throwing.
                for (int i = 0; itemCoordinates != null && Items != null && i < itemCoordinates.Count; i++)
                {
                    Tuple<T, Vectors.Point> pair = new Tuple<T, Vectors.Point>(Items[i], itemCoordinates[i]);
                    returnList.Add(pair);
                }
                return returnList;
            }
        }

        /// <summary>
        /// Lazy recursive pairing used by GetValuesAndCoordinatesFromBin.
        /// </summary>
        private IEnumerable<Tuple<T, Vectors.Point>> GetValuesAndCoordinatesFromBinInternal()
        {
            if (!IsLeafNode)
            {

                // Both lists are made non-null so the parent's itemCoordinates filter keeps
                // visiting this internal bin.
                if (itemCoordinates == null)
                {
                    itemCoordinates = new List<Vectors.Point>();
                }
                if (Items == null)
                {
                    Items = new List<T>();
                }
                return AllChildren().Where(bin => bin.itemCoordinates != null).SelectMany(bin => bin.GetValuesAndCoordinatesFromBinInternal());
            }
            else
            {
                List<Tuple<T, Vectors.Point>> returnList = new List<Tuple<T, Vectors.Point>>();
                for (int i = 0; itemCoordinates != null && Items != null && i < itemCoordinates.Count; i++)
                {
                    Tuple<T, Vectors.Point> pair = new Tuple<T, Vectors.Point>(Items[i], itemCoordinates[i]);
                    returnList.Add(pair);
                }
                return returnList;
            }
        }

        /// <summary>
        /// Swaps in a new value list and resyncs NumItems to its length, or to 0 for null;
        /// coordinates and stats are left as they were.
        /// </summary>
        public void ReplaceExistingItemsWith(List<T> values)
        {
            Items = values;
            // A null list leaves the bin looking like one that never received entries.
            if (Items is null)
            {
                NumItems = 0;
                return;
            }
            // The pairing and filter methods index Items with each coordinate's index, so they
            // expect a coordinate list of the same length, supplied through ReplaceExistingCoord.
            NumItems = Items.Count;
        }

        /// <summary>
        /// Swaps in the coordinate list without touching Items, NumItems or the stats.
        /// </summary>
        public void ReplaceExistingCoord(List<Vectors.Point> coords)
        {
            itemCoordinates = coords;
        }

        /// <summary>
        /// Will traverse down the tree until we reach a final bin and return that bin.
        /// </summary>
        internal Bin<T> GetBinUsingPoint(double xCart, double yCart)
        {
            // Descends by WhatQuadrant, so a point on a dividing line ends in the quadrant
            // WhatQuadrant assigns it, for example the upper one on the horizontal line.
            if (!IsLeafNode)
            {
                /*Tail Recursive Call*/

                Vectors.Point coord = new Vectors.Point(xCart, yCart);
                int quadrant = WhatQuadrant(coord);
                Bin<T> returnbin;
                if (quadrant == 1)
                {
                    returnbin = FirstQuadrant.GetBinUsingPoint(xCart, yCart);
                }
                else if (quadrant == 2)
                {
                    returnbin = SecondQuadrant.GetBinUsingPoint(xCart, yCart);
                }
                else if (quadrant == 3)
                {
                    returnbin = ThirdQuadrant.GetBinUsingPoint(xCart, yCart);
                }
                else
                {
                    returnbin = FourthQuadrant.GetBinUsingPoint(xCart, yCart);
                }

                return returnbin;
            }
            else
            {
                // The leaf that would receive an insert at this point.
                return this;
            }
        }

        /// <summary>
        /// Recurses to every leaf and files it into partialCover when its square straddles an edge
        /// of the query rectangle, or into fullyCovered when the square lies wholly inside; leaves
        /// outside the rectangle are added to neither list. With a query of [0,10] × [0,10], a leaf
        /// centered at (2,2) with side 2 spans 1 to 3 on both axes and is fully covered, while one
        /// at (10,5) with side 2 spans 9 to 11 in X and is partial.
        /// </summary>
        internal void DeterminePartialOrFullChildren(double Left, double Bottom, double Right, double Top, ref List<Bin<T>> partialCover, ref List<Bin<T>> fullyCovered)
        {
            // The split gives an internal bin all four children, so none is null here.
            if (FirstQuadrant != null)
            {
                FirstQuadrant.DeterminePartialOrFullChildren(Left, Bottom, Right, Top, ref partialCover, ref fullyCovered);

                SecondQuadrant.DeterminePartialOrFullChildren(Left, Bottom, Right, Top, ref partialCover, ref fullyCovered);

                ThirdQuadrant.DeterminePartialOrFullChildren(Left, Bottom, Right, Top, ref partialCover, ref fullyCovered);

                FourthQuadrant.DeterminePartialOrFullChildren(Left, Bottom, Right, Top, ref partialCover, ref fullyCovered);
            }
            else
            {
                // The first branch handles squares extending left of the query's Left edge, the
                // next those extending right of Right, and the last those lying within Left to
                // Right.
                if (((Center.X - (SideLen / 2)) < Left))
                {
                    //Left Is in bin.

                    if ((Center.X + (SideLen / 2)) > Left)
                    {
                        //Still within bounds half the bin?
                        //In middle of Width of bin.
                        if (((Center.Y + (SideLen / 2)) > Top) && ((Center.Y - (SideLen / 2)) < Top))
                        {
                            //Top limit in bin between Y.
                            partialCover.Add(this);
                            // The square crosses both Left and Top, so part of it lies inside the
                            // query.
                            return;
                        }
                        else if (((Center.Y - (SideLen / 2)) < Bottom) && ((Center.Y + (SideLen / 2)) > Bottom))
                        {
                            //Bottom limit in bin between Y.
                            partialCover.Add(this);
                            return;
                        }
                        else if (((Center.Y + (SideLen / 2)) <= Top) && ((Center.Y - (SideLen / 2)) >= Bottom))
                        {
                            //Y Limits are encapsulated in our Y limits.
                            partialCover.Add(this);
                            // Even with its Y span inside, a square that crosses Left is only
                            // partly covered.
                            return;
                        }
                    }
                }
                else if ((Center.X + (SideLen / 2)) > Right)
                {
                    //Right is in this bin.

                    //Is this bin entirely bigger than right?
                    if ((Center.X - (SideLen / 2)) >= Right)
                    {
                        //Right Limit falls below this bin.
                        return;
                    }

                    //In middle of Width of bin.
                    if (((Center.Y + (SideLen / 2)) > Top) && ((Center.Y - (SideLen / 2)) < Top))
                    {
                        //Top limit in bin between Y.
                        partialCover.Add(this);
                        // Crosses Right and Top: partial.
                        return;
                    }
                    else if (((Center.Y - (SideLen / 2)) < Bottom) && ((Center.Y + (SideLen / 2)) > Bottom))
                    {
                        //Bottom limit in bin between Y.
                        partialCover.Add(this);
                        return;
                    }
                    else if (((Center.Y + (SideLen / 2)) <= Top) && ((Center.Y - (SideLen / 2)) >= Bottom))
                    {
                        //Y Limits are encapsulated in our Y limits.
                        partialCover.Add(this);
                        // Crosses Right with its Y span inside: still partial.
                        return;
                    }
                }
                else
                {
                    //Left Limit and Right Limit both in bin.
                    //Check TopCover, BottomCover and Full cover.
                    //In middle of Width of bin.
                    if (((Center.Y + (SideLen / 2)) > Top) && ((Center.Y - (SideLen / 2)) < Top))
                    {
                        //Top limit in bin between Y.
                        partialCover.Add(this);
                        // Within Left to Right but crossing Top: partial.
                        return;
                    }
                    else if (((Center.Y - (SideLen / 2)) < Bottom) && ((Center.Y + (SideLen / 2)) > Bottom))
                    {
                        //Bottom limit in bin between Y.
                        partialCover.Add(this);
                        // Within Left to Right but crossing Bottom: partial.
                        return;
                    }
                    else if (((Center.Y + (SideLen / 2)) <= Top) && ((Center.Y - (SideLen / 2)) >= Bottom))
                    {
                        //Y Limits are encapsulated in our Y limits.
                        fullyCovered.Add(this);
                        // Within the query on both axes, so every entry in this leaf is inside the
                        // rectangle.
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Returns the values whose coordinates lie in the closed rectangle; every child is visited
        /// regardless of the rectangle, so every stored coordinate is tested.
        /// </summary>
        internal List<T> GetValuesWithinRectangle(double Left, double Bottom, double Right, double Top)
        {
            if (!IsLeafNode)
            {
                var returnlist = new List<T>();
                // Children are not filtered here; a leaf with null coordinates returns an empty
                // list from its own check.
                returnlist.AddRange(AllChildren().SelectMany(bin => bin.GetValuesWithinRectangle(Left, Bottom, Right, Top)));
                return returnlist;
            }
            else
            {
                List<T> filteredList = new List<T>();

                if (itemCoordinates is null)
                {
                    return filteredList;
                }

                for (int i = 0; i < itemCoordinates.Count; i++)
                {
                    // Bounds are inclusive: with Left 0 and Right 10, points at X = 0 and X = 10
                    // both qualify.
                    if (itemCoordinates[i].X >= Left && itemCoordinates[i].Y >= Bottom && itemCoordinates[i].X <= Right && itemCoordinates[i].Y <= Top)
                    {
                        filteredList.Add(Items[i]);
                    }
                }
                return filteredList;
            }
        }

        /// <summary>
        /// Coordinate counterpart of GetValuesWithinRectangle, with the same inclusive bounds and
        /// full traversal.
        /// </summary>
        internal List<Vectors.Point> GetCoordinatesWithinRectangle(double Left, double Bottom, double Right, double Top)
        {
            if (!IsLeafNode)
            {
                var returnlist = new List<Vectors.Point>();
                returnlist.AddRange(AllChildren().SelectMany(bin => bin.GetCoordinatesWithinRectangle(Left, Bottom, Right, Top)));
                return returnlist;
            }
            else
            {
                List<Vectors.Point> filteredList = new List<Vectors.Point>();

                if (itemCoordinates is null)
                {
                    return filteredList;
                }

                for (int i = 0; i < itemCoordinates.Count; i++)
                {
                    if (itemCoordinates[i].X >= Left && itemCoordinates[i].Y >= Bottom && itemCoordinates[i].X <= Right && itemCoordinates[i].Y <= Top)
                    {
                        filteredList.Add(itemCoordinates[i]);
                    }
                }
                return filteredList;
            }
        }

        /// <summary>
        /// Returns value and coordinate pairs for the same inclusive rectangle test.
        /// </summary>
        internal List<Tuple<T, Vectors.Point>> GetValuesAndCoordinatesWithinRectangle(double Left, double Bottom, double Right, double Top)
        {
            if (!IsLeafNode)
            {
                var returnlist = new List<Tuple<T, Vectors.Point>>();
                returnlist.AddRange(AllChildren().SelectMany(bin => bin.GetValuesAndCoordinatesWithinRectangle(Left, Bottom, Right, Top)));
                return returnlist;
            }
            else
            {
                List<Tuple<T, Vectors.Point>> filteredList = new List<Tuple<T, Vectors.Point>>();

                if (itemCoordinates is null)
                {
                    return filteredList;
                }

                for (int i = 0; i < itemCoordinates.Count; i++)
                {
                    if (itemCoordinates[i].X >= Left && itemCoordinates[i].Y >= Bottom && itemCoordinates[i].X <= Right && itemCoordinates[i].Y <= Top)
                    {
                        var pair = new Tuple<T, Vectors.Point>(Items[i], itemCoordinates[i]);
                        filteredList.Add(pair);
                    }
                }
                return filteredList;
            }
        }

        /// <summary>
        /// Counts entries inside the inclusive rectangle without building lists; total is used only
        /// on the leaf path.
        /// </summary>
        internal int GetNumberOfValuesWithinRectangle(double Left, double Bottom, double Right, double Top)
        {
            int total = 0;
            if (!IsLeafNode)
            {
                // Sums the children's counts recursively.
                return AllChildren().Sum(bin => bin.GetNumberOfValuesWithinRectangle(Left, Bottom, Right, Top));
            }
            else
            {
                if (itemCoordinates is null)
                {
                    return 0;
                }

                for (int i = 0; i < itemCoordinates.Count; i++)
                {
                    if (itemCoordinates[i].X >= Left && itemCoordinates[i].Y >= Bottom && itemCoordinates[i].X <= Right && itemCoordinates[i].Y <= Top)
                    {
                        total++;
                    }
                }
                return total;
            }
        }

        /// <summary>
        /// Returns the values strictly inside the circle; like the rectangle queries it visits
        /// every leaf.
        /// </summary>
        internal List<T> GetValuesWithinCircle(double xCenter, double yCenter, double radius)
        {
            if (!IsLeafNode)
            {
                var returnlist = new List<T>();
                returnlist.AddRange(AllChildren().SelectMany(bin => bin.GetValuesWithinCircle(xCenter, yCenter, radius)));
                return returnlist;
            }
            else
            {
                List<T> filteredList = new List<T>();

                if (itemCoordinates is null)
                {
                    return filteredList;
                }

                // Squared once per leaf so each point is tested by comparing squared distances,
                // without a square root.
                double radiusSquared = Math.Pow(radius, 2);

                for (int i = 0; i < itemCoordinates.Count; i++)
                {
                    // Strict less-than excludes the boundary: with center (0,0) and radius 5,
                    // (3,4) has squared distance 25, which is not below 25.
                    if (Math.Pow(itemCoordinates[i].X - xCenter, 2) + Math.Pow(itemCoordinates[i].Y - yCenter, 2) < radiusSquared)
                    {
                        filteredList.Add(Items[i]);
                    }
                }
                return filteredList;
            }
        }

        /// <summary>
        /// Coordinate counterpart of GetValuesWithinCircle, with the same strict boundary.
        /// </summary>
        internal List<Vectors.Point> GetCoordinatesWithinCircle(double xCenter, double yCenter, double radius)
        {
            if (!IsLeafNode)
            {
                var returnlist = new List<Vectors.Point>();
                returnlist.AddRange(AllChildren().SelectMany(bin => bin.GetCoordinatesWithinCircle(xCenter, yCenter, radius)));
                return returnlist;
            }
            else
            {
                List<Vectors.Point> filteredList = new List<Vectors.Point>();

                if (itemCoordinates is null)
                {
                    return filteredList;
                }

                double radiusSquared = Math.Pow(radius, 2);

                for (int i = 0; i < itemCoordinates.Count; i++)
                {
                    if (Math.Pow(itemCoordinates[i].X - xCenter, 2) + Math.Pow(itemCoordinates[i].Y - yCenter, 2) < radiusSquared)
                    {
                        filteredList.Add(itemCoordinates[i]);
                    }
                }
                return filteredList;
            }
        }

        /// <summary>
        /// Pairs each value with its coordinate for points strictly inside the circle.
        /// </summary>
        internal List<Tuple<T, Vectors.Point>> GetValuesAndCoordinatesWithinCircle(double xCenter, double yCenter, double radius)
        {
            if (!IsLeafNode)
            {
                var returnlist = new List<Tuple<T, Vectors.Point>>();
                returnlist.AddRange(AllChildren().SelectMany(bin => bin.GetValuesAndCoordinatesWithinCircle(xCenter, yCenter, radius)));
                return returnlist;
            }
            else
            {
                List<Tuple<T, Vectors.Point>> filteredList = new List<Tuple<T, Vectors.Point>>();

                if (itemCoordinates is null)
                {
                    return filteredList;
                }

                double radiusSquared = Math.Pow(radius, 2);

                for (int i = 0; i < itemCoordinates.Count; i++)
                {
                    if (Math.Pow(itemCoordinates[i].X - xCenter, 2) + Math.Pow(itemCoordinates[i].Y - yCenter, 2) < radiusSquared)
                    {
                        var pair = new Tuple<T, Vectors.Point>(Items[i], itemCoordinates[i]);
                        filteredList.Add(pair);
                    }
                }
                return filteredList;
            }
        }

        /// <summary>
        /// Keeps a point when its GeometryTools.EuclideanDistance to the first endpoint plus its
        /// distance to the second equals the distance between the endpoints; every leaf is visited.
        /// </summary>
        internal List<T> GetValuesWithinLine(double xCart1, double yCart1, double xCart2, double yCart2)
        {
            if (!IsLeafNode)
            {
                var returnlist = new List<T>();
                returnlist.AddRange(AllChildren().SelectMany(bin => bin.GetValuesWithinLine(xCart1, yCart1, xCart2, yCart2)).ToList());
                return returnlist;
            }
            else
            {
                List<T> filteredList = new List<T>();

                for (int i = 0; itemCoordinates != null && i < itemCoordinates.Count; i++)
                {
                    // The comparison is exact floating-point equality, with no tolerance.
                    if (GeometryTools.EuclideanDistance(new Vectors.Point(xCart1, yCart1), itemCoordinates[i])
                        +
                        GeometryTools.EuclideanDistance(itemCoordinates[i], new Vectors.Point(xCart2, yCart2))
                        ==
                        GeometryTools.EuclideanDistance(new Vectors.Point(xCart1, yCart1), new Vectors.Point(xCart2, yCart2)))
                    {
                        filteredList.Add(Items[i]);
                    }
                }

                return filteredList;
            }

        }

        /// <summary>
        /// Coordinate counterpart of GetValuesWithinLine, using the same exact distance-sum test.
        /// </summary>
        internal List<Vectors.Point> GetCoordinatesWithinLine(double xCart1, double yCart1, double xCart2, double yCart2)
        {
            if (!IsLeafNode)
            {
                var returnlist = new List<Vectors.Point>();
                returnlist.AddRange(AllChildren().SelectMany(bin => bin.GetCoordinatesWithinLine(xCart1, yCart1, xCart2, yCart2)).ToList());
                return returnlist;
            }
            else
            {
                List<Vectors.Point> filteredList = new List<Vectors.Point>();

                for (int i = 0; itemCoordinates != null && i < itemCoordinates.Count; i++)
                {
                    if (GeometryTools.EuclideanDistance(new Vectors.Point(xCart1, yCart1), itemCoordinates[i])
                        +
                        GeometryTools.EuclideanDistance(itemCoordinates[i], new Vectors.Point(xCart2, yCart2))
                        ==
                        GeometryTools.EuclideanDistance(new Vectors.Point(xCart1, yCart1), new Vectors.Point(xCart2, yCart2)))
                    {
                        filteredList.Add(itemCoordinates[i]);
                    }
                }

                return filteredList;
            }

        }

        /// <summary>
        /// Value and coordinate pairs for the same distance-sum test.
        /// </summary>
        internal List<Tuple<T, Vectors.Point>> GetValuesAndCoordinatesWithinLine(double xCart1, double yCart1, double xCart2, double yCart2)
        {
            if (!IsLeafNode)
            {
                var returnlist = new List<Tuple<T, Vectors.Point>>();
                returnlist.AddRange(AllChildren().SelectMany(bin => bin.GetValuesAndCoordinatesWithinLine(xCart1, yCart1, xCart2, yCart2)).ToList());
                return returnlist;
            }
            else
            {
                List<Tuple<T, Vectors.Point>> filteredList = new List<Tuple<T, Vectors.Point>>();

                for (int i = 0; itemCoordinates != null && i < itemCoordinates.Count; i++)
                {
                    if (GeometryTools.EuclideanDistance(new Vectors.Point(xCart1, yCart1), itemCoordinates[i])
                        +
                        GeometryTools.EuclideanDistance(itemCoordinates[i], new Vectors.Point(xCart2, yCart2))
                        ==
                        GeometryTools.EuclideanDistance(new Vectors.Point(xCart1, yCart1), new Vectors.Point(xCart2, yCart2)))
                    {
                        var pair = new Tuple<T, Vectors.Point>(Items[i], itemCoordinates[i]);
                        filteredList.Add(pair);
                    }
                }

                return filteredList;
            }

        }

        /// <summary>
        /// Searches only the leaf the point routes to and keeps the values whose coordinates equal
        /// the point exactly; the result is empty, never null, when nothing matches.
        /// </summary>
        internal List<T> GetValuesInPoint(double xCart, double yCart)
        {
            // The point's own leaf is the only place an exact match can be stored, since inserts
            // route by the same WhatQuadrant rules.
            Bin<T> bin = this.GetBinUsingPoint(xCart, yCart);
            List<T> filteredList = new List<T>();

            for (int i = 0; bin.itemCoordinates != null && i < bin.itemCoordinates.Count; i++)
            {
                if (bin.itemCoordinates[i].X == xCart && bin.itemCoordinates[i].Y == yCart)
                {
                    filteredList.Add(bin.Items[i]);
                }
            }

            return filteredList;
        }

        /// <summary>
        /// Coordinate counterpart of GetValuesInPoint; each returned point is the stored coordinate
        /// equal to the query.
        /// </summary>
        internal List<Vectors.Point> GetCoordinateInPoint(double xCart, double yCart)
        {
            Bin<T> bin = this.GetBinUsingPoint(xCart, yCart);
            List<Vectors.Point> filteredList = new List<Vectors.Point>();

            for (int i = 0; bin.itemCoordinates != null && i < bin.itemCoordinates.Count; i++)
            {
                if (bin.itemCoordinates[i].X == xCart && bin.itemCoordinates[i].Y == yCart)
                {
                    filteredList.Add(bin.itemCoordinates[i]);
                }
            }

            return filteredList;
        }

        /// <summary>
        /// Pairs each exactly matching value with its coordinate from the point's own leaf.
        /// </summary>
        internal List<Tuple<T, Vectors.Point>> GetValueAndCoordinateInPoint(double xCart, double yCart)
        {
            Bin<T> bin = this.GetBinUsingPoint(xCart, yCart);
            List<Tuple<T, Vectors.Point>> filteredList = new List<Tuple<T, Vectors.Point>>();

            for (int i = 0; bin.itemCoordinates != null && i < bin.itemCoordinates.Count; i++)
            {
                if (bin.itemCoordinates[i].X == xCart && bin.itemCoordinates[i].Y == yCart)
                {
                    var pair = new Tuple<T, Vectors.Point>(bin.Items[i], bin.itemCoordinates[i]);
                    filteredList.Add(pair);
                }
            }

            return filteredList;
        }

        /// <summary>
        /// The split sets all four quadrants and the merge clears all four, so FirstQuadrant alone
        /// decides whether this bin is a leaf.
        /// </summary>
        public bool IsLeafNode
        {
            get
            {
                return FirstQuadrant == null ? true : false;
            }

        }

        /// <summary>
        /// Despite its name, yields true only when all four entries of ChildrenHaveItems are set,
        /// the same test IfAllChildrenHaveItemsTellParent makes.
        /// </summary>
        public bool AtleastOneChildHasItems
        {
            get
            {
                var atLeastOneChildHasOneItem = true;
                for (int i = 0; i < ChildrenHaveItems.Length; i++)
                {
                    if (!ChildrenHaveItems[i])
                    {
                        atLeastOneChildHasOneItem = false;
                        break;
                    }
                }
                return atLeastOneChildHasOneItem;
            }
        }
    }
}
