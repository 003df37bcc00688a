using Geospatial.Transformers;
using System;
using System.Collections.Generic;
using System.Linq;


namespace Geospatial.Vectors
{
	/// <summary>
	/// This type was designed to be flexible with infinite extents and effectively infinite extents
	/// This would not work as well if extent was a class, but as a 'struct' it is wonderful and lightweight.
	/// </summary>
	[System.Diagnostics.DebuggerDisplay("X:({Left} to {Right}) Y:({Bot} to {Top})")]
	public readonly struct Extent : IExtent
	{
		/// <summary>
		/// IsFinite is false for this one, and Center is NaN because -infinity plus +infinity is
		/// NaN.
		/// </summary>
		public static readonly Extent Infinite = new Extent(double.NegativeInfinity, double.PositiveInfinity, double.NegativeInfinity, double.PositiveInfinity);
		private const double EffectiveMaxDouble = 1e256;
		/// <summary>
		/// All bounds are finite numbers, so Width and Center stay finite. IsFinite still reports
		/// false because it compares against this limit strictly.
		/// </summary>
		public static readonly Extent EffectivelyInfinite = new Extent(-EffectiveMaxDouble, EffectiveMaxDouble, -EffectiveMaxDouble, EffectiveMaxDouble);
		/// <summary>
		/// All bounds are NaN. Any single NaN bound is enough for IsNull.
		/// </summary>
		public static readonly Extent NullExtent = new Extent(double.NaN, double.NaN, double.NaN, double.NaN);

		public bool IsNull()
		{
			if (double.IsNaN(MinX) || double.IsNaN(MinY) || double.IsNaN(MaxX) || double.IsNaN(MaxY))
				return true;
			return false;
		}

		public bool IsValid()
		{
			// Width and height must both be strictly positive, so a point-sized or inverted extent
			// is not valid.
			return !IsNull() && MinX < MaxX && MinY < MaxY;
		}

		public bool IsFinite()
		{
			return IsValid() && MinX > -EffectiveMaxDouble && MaxX < EffectiveMaxDouble && MinY > -EffectiveMaxDouble && MaxY < EffectiveMaxDouble;
		}

		/// <summary>
		/// True when any bound is an infinity, as in Infinite, which a selection takes for "everything".
		/// </summary>
		public bool IsInfinite()
		{
			return double.IsInfinity(MinX) || double.IsInfinity(MaxX) || double.IsInfinity(MinY) || double.IsInfinity(MaxY);
		}

		/// <summary>
		/// The MinX bound of this Extent.
		/// </summary>
		public readonly double MinX;

		/// <summary>
		/// The MaxX bound of this Extent.
		/// </summary>
		public readonly double MaxX;

		/// <summary>
		/// The MinY bound of this Extent.
		/// </summary>
		public readonly double MinY;

		/// <summary>
		/// The MaxY bound of this Extent.
		/// </summary>
		public readonly double MaxY;

		/// <summary>
		/// Returns the width of the extent. This is equal to the DeltaX.
		/// </summary>
		public double Width => DeltaX;

		/// <summary>
		/// Returns the difference between the right and left of the extent, this
		/// can return a negative whenever the bounds are wrong.
		/// </summary>
		public double DeltaX
		{
			get
			{
				// A NaN bound yields 0 rather than NaN, so the Area of NullExtent is 0.
				if (double.IsNaN(MaxX) || double.IsNaN(MinX)) return 0.0;
				else return (MaxX - MinX);
			}
		}

		/// <summary>
		/// Returns the height of the extent. This is equal to the DeltaY.
		/// </summary>
		public double Height => DeltaY;

		/// <summary>
		/// Returns the difference between the top and bottom of the extent, this
		/// can return a negative whenever the bounds are wrong.
		/// </summary>
		public double DeltaY
		{
			get
			{
				if (double.IsNaN(MaxY) || double.IsNaN(MinY)) return 0.0;
				else return (MaxY - MinY);
			}
		}

		public double Area => Width * Height;

		/// <summary>
		/// Returns the difference between corners
		/// </summary>
		public double DeltaXY => Math.Sqrt(DeltaX * DeltaX + DeltaY * DeltaY);

		/// <summary>
		/// Returns the position of the upper left point on this Extent.
		/// </summary>
		public Point UpperLeft => new Point(MinX, MaxY);
		/// <summary>
		/// Returns the position of the upper right point on this Extent.
		/// </summary>
		public Point UpperRight => new Point(MaxX, MaxY);
		/// <summary>
		/// Returns the position of the lower left point on this Extent.
		/// </summary>
		public Point LowerLeft => new Point(MinX, MinY);
		/// <summary>
		/// Returns the position of the lower right point on this Extent.
		/// </summary>
		public Point LowerRight => new Point(MaxX, MinY);

		public Point Center => new Point((MaxX + MinX) / 2.0, (MaxY + MinY) / 2.0);
		/// <summary>
		/// Returns the position of the midpoint on the left side of this Extent.
		/// </summary>
		public Point LeftMidside => new Point(MinX, (MaxY + MinY) / 2.0);
		/// <summary>
		/// Returns the position of the midpoint on the right side of this Extent.
		/// </summary>
		public Point RightMidside => new Point(MaxX, (MaxY + MinY) / 2.0);
		/// <summary>
		/// Returns the position of the midpoint on the top side of this Extent.
		/// </summary>
		public Point UpperMidside => new Point((MaxX + MinX) / 2.0, MaxY);
		/// <summary>
		/// Returns the position of the midpoint on the bot side of this Extent.
		/// </summary>
		public Point LowerMidside => new Point((MaxX + MinX) / 2.0, MinY);

		/// <summary>
		/// Returns a segment from the upper left to the upper right of this extent.
		/// </summary>
		public Segment TopWall => new Segment(UpperLeft, UpperRight);
		/// <summary>
		/// Returns a segment from the lower right to the lower left of this extent.
		/// </summary>
		public Segment BottomWall => new Segment(LowerRight, LowerLeft);
		/// <summary>
		/// Returns a segment from the lower left to the upper left of this extent.
		/// </summary>
		public Segment LeftWall => new Segment(LowerLeft, UpperLeft);
		/// <summary>
		/// Returns a segment from the upper right to the lower right of this extent.
		/// </summary>
		public Segment RightWall => new Segment(UpperRight, LowerRight);

		/// <summary>
		/// Convenience alias for the MaxY value of this Extent.
		/// </summary>
		public double Top => MaxY;
		/// <summary>
		/// Convenience alias for the MinY value of this Extent.
		/// </summary>
		public double Bot => MinY;
		/// <summary>
		/// Convenience alias for the MinY value of this Extent.
		/// </summary>
		public double Bottom => MinY;
		/// <summary>
		/// Convenience alias for the MinX value of this Extent.
		/// </summary>
		public double Left => MinX;
		/// <summary>
		/// Convenience alias for the MaxX value of this Extent.
		/// </summary>
		public double Right => MaxX;

		/// <summary>
		/// Explicit implementation, so it is reached only through IExtent, as in Union&lt;T&gt; and
		/// MBROverlaps.
		/// </summary>
		Extent IExtent.Extent => this;

		/// <summary>
		/// Constructor producing an immutable Extent from four doubles.
		/// </summary>
		/// <param name="minX">The MinX value of the produced Extent.</param>
		/// <param name="maxX">The MaxX value of the produced Extent.</param>
		/// <param name="minY">The MinY value of the produced Extent.</param>
		/// <param name="maxY">The MaxY value of the produced Extent.</param>
		public Extent(double minX, double maxX, double minY, double maxY)
		{
			// Bounds are stored as given, with no reordering. A swapped min and max is kept and
			// makes IsValid false.
			this.MinX = minX;
			this.MaxX = maxX;
			this.MinY = minY;
			this.MaxY = maxY;
		}

		/// <summary>
		/// Constructor producing an immutable Extent from an upper-left point and a width and height
		/// </summary>
		/// <param name="upperLeft">The upper left Point</param>
		/// <param name="width">The width of the desired extent (horizontal measure)</param>
		/// <param name="height">The height of the desired extent (vertical measure)</param>
		public Extent(Point upperLeft, double width, double height) :
			this(upperLeft.X, upperLeft.X + width, upperLeft.Y - height, upperLeft.Y)
		{ }

		/// <summary>
		/// Constructor producing an immutable Extent from two points
		/// </summary>
		/// <param name="upperLeft">The upper left Point used to construct the extent.</param>
		/// <param name="lowerRight">The lower right Point used to construct the extent.</param>
		public Extent(Point upperLeft, Point lowerRight)
			: this(upperLeft.X, lowerRight.X, lowerRight.Y, upperLeft.Y) { }

		/// <summary>
		/// The extent spanned by two opposite corners given in any order (a dragged rectangle).
		/// </summary>
		public static Extent FromUnsortedPoints(Point a, Point b)
		{
			return new Extent(Math.Min(a.X, b.X), Math.Max(a.X, b.X), Math.Min(a.Y, b.Y), Math.Max(a.Y, b.Y));
		}

		/// <summary>
		/// Extent with Left = 0, Right = 1, Bot = 0, Top = 1
		/// </summary>
		public static Extent UnitExtent()
		{
			return new Extent(0, 1, 0, 1);
		}

		/// <summary>
		/// Union on a collection of anything with the IExtent interface, null values are ignored and treated as having no extent.
		/// </summary>
		/// <param name="iexts">Any collection of items that provide the IExtent interface.</param>
		public static Extent Union<T>(IEnumerable<T> iexts) where T : IExtent
		{
			// A null value for an IExtent was found to throw an exception on the Union(params Extent[] extents) for some strange reason.
			return Union(iexts.Select(ie => ie == null ? Extent.NullExtent : ie.Extent).ToArray());
		}

		/// <summary>
		/// Creates the union of any given set of extents.
		/// </summary>
		/// <param name="extents">A set of zero or more extents.</param>
		public static Extent Union(IEnumerable<Extent> extents)
		{
			// The sentinels are replaced by the first non-null extent. If the input is empty or
			// every entry is null, left stays above right and the result is NullExtent. Infinite
			// bounds still win Math.Min and Math.Max against these seeds.
			double left = double.MaxValue;
			double right = double.MinValue;
			double bot = double.MaxValue;
			double top = double.MinValue;

			foreach (Extent ext in extents)
			{
				if (!ext.IsNull())
				{
					left = Math.Min(left, ext.MinX);
					right = Math.Max(right, ext.MaxX);
					bot = Math.Min(bot, ext.MinY);
					top = Math.Max(top, ext.MaxY);
				}
			}
			if (left > right || bot > top)
			{
				return Extent.NullExtent;
			}
			return new Extent(left, right, bot, top);
		}

		public static Extent Union(IEnumerable<Point> points)
		{
			// Each point becomes a zero-size extent. A single point therefore gives a degenerate
			// extent, not NullExtent, and IsValid reports it false.
			return Union(points.Select(p => new Extent(p, 0, 0)).ToArray());
		}

		/// <summary>
		/// Creates the union of any given set of extents.
		/// </summary>
		/// <param name="extents">A set of zero or more extents.</param>
		public static Extent Union(params Extent[] extents)
		{
			return Union((IEnumerable<Extent>)extents);
		}

		/// <summary>
		/// Returns an extent of the union of the given segments. (i.e. the extent containing all the points on all the segments)
		/// </summary>
		public static Extent Union(IReadOnlyList<Segment> segs)
		{
			// A null or empty list gives NullExtent. A NaN coordinate never wins a comparison, so
			// it is passed over.
			if (segs == null || segs.Count == 0)
			{
				return Extent.NullExtent;
			}

			double left = double.MaxValue;
			double right = double.MinValue;
			double bot = double.MaxValue;
			double top = double.MinValue;

			for (int i = 0; i < segs.Count; i++)
			{
				Segment seg = segs[i];
				if (seg.A.X < left) left = seg.A.X;
				if (seg.A.X > right) right = seg.A.X;
				if (seg.B.X < left) left = seg.B.X;
				if (seg.B.X > right) right = seg.B.X;
				if (seg.A.Y < bot) bot = seg.A.Y;
				if (seg.A.Y > top) top = seg.A.Y;
				if (seg.B.Y < bot) bot = seg.B.Y;
				if (seg.B.Y > top) top = seg.B.Y;
			}
			return new Extent(left, right, bot, top);
		}

		/// <summary>
		/// Constructs a new Extent encompassing the desired area centered around the given Point.
		/// </summary>
		/// <param name="pt">This is the point we will center this Extent on.</param>
		/// <param name="width">This is the horizontal measure of our new Extent.</param>
		/// <param name="height">This is the vertical measure of our new Extent.</param>
		/// <returns>A new extent of the desired dimensions centered on the given point.</returns>
		public static Extent CenteredOn(Point pt, double width, double height)
		{
			// The constructor takes the upper-left corner and extends right by width and down by
			// height. Offsetting the point half the width left and half the height up centers the
			// result.
			return new Extent(pt.Translate(-width / 2.0, height / 2.0), width, height);
		}

		public static Extent CenteredOn(Point pt, double width)
		{
			return CenteredOn(pt, width, width);
		}

		/// <summary>
		/// Determines whether this Extent contains another Extent, this does not count overlapping extents
		/// unless one is entirely contained within the bounds of the other.
		/// </summary>
		public bool Contains(Extent other)
		{
			if (other.MinX < this.MinX) return false;
			if (other.MaxX > this.MaxX) return false;
			if (other.MinY < this.MinY) return false;
			if (other.MaxY > this.MaxY) return false;
			return true;
		}

		/// <summary>
		/// True when other lies within this extent (edges may touch) or is the same extent.
		/// </summary>
		public bool ContainsOrEquals(Extent other)
		{
			return this == other || Contains(other);
		}

		public bool Contains(Point pt)
		{
			// Half-open test: a point on the right or bottom edge is not contained. Use
			// ContainsOrTouches for all four edges inclusive.
			return Contains(pt.X, pt.Y);
		}

		/// <summary>
		/// Determines whether a point is contained inside this extent.
		/// </summary>
		public bool Contains(double x, double y)
		{
			// Self inclusion: left-top included, right-bottom excluded
			return x >= MinX && x < MaxX && y > MinY && y <= MaxY;
		}

		public bool ContainsOrTouches(Point pt)
		{
			return pt.X >= MinX && pt.X <= MaxX && pt.Y >= MinY && pt.Y <= MaxY;
		}

		public bool Overlaps(Extent other)
		{
			return Overlaps(other.MinX, other.MaxX, other.MinY, other.MaxY);
		}

		/// <summary>
		/// True when some part of the segment lies inside or on this extent; a segment whose box
		/// overlaps but which passes by a corner is false. The segment is not changed.
		/// </summary>
		public bool Overlaps(ref Segment segment)
		{
			return segment.Intersects(this);
		}

		public bool MBROverlaps(IExtent other)
		{
			return this.Overlaps(other.Extent);
		}

		/// <summary>
		/// Checks whether this extent overlaps another, and will also return true if they share an edge.
		/// </summary>
		public bool Overlaps(double minX, double maxX, double minY, double maxY)
		{
			// Note: this intentionally returns true for edge sharing cases
			if (minX > MaxX)
				return false;

			if (maxX < MinX)
				return false;

			if (minY > MaxY)
				return false;

			if (maxY < MinY)
				return false;

			return true;
		}

		public bool Overlaps_EdgePedantic(double minX, double maxX, double minY, double maxY)
		{
			// Note: this intentionally returns false when only the right or bottom edge is shared
			if (minX >= MaxX)
				return false;

			// Touching this extent's left or top edge still counts, which matches the edges that
			// Contains includes.
			if (maxX < MinX)
				return false;

			if (minY > MaxY)
				return false;

			if (maxY <= MinY)
				return false;

			return true;
		}

		public bool Overlaps_EdgePedantic(Extent other)
		{
			return Overlaps_EdgePedantic(other.MinX, other.MaxX, other.MinY, other.MaxY);
		}

		public bool StrictlyOverlaps(double minX, double maxX, double minY, double maxY)
		{
			// Note: this intentionally returns false for edge sharing cases
			if (minX >= MaxX)
				return false;

			if (maxX <= MinX)
				return false;

			if (minY >= MaxY)
				return false;

			if (maxY <= MinY)
				return false;

			return true;
		}

		/// <summary>
		/// Returns an extent moved by the dimensions of the vector.
		/// </summary>
		public Extent Translate(Vector v)
		{
			return Translate(v.DeltaX, v.DeltaY);
		}

		/// <summary>
		/// Returns an extent moved by the offsets provided.
		/// </summary>
		public Extent Translate(double xOffset, double yOffset)
		{
			return new Extent(MinX + xOffset, MaxX + xOffset, MinY + yOffset, MaxY + yOffset);
		}

		/// <summary>
		/// Moves this extent in the left direction
		/// </summary>
		public Extent MoveLeft(double dist)
		{
			return Translate(-dist, 0);
		}

		/// <summary>
		/// Moves this extent in the right direction
		/// </summary>
		public Extent MoveRight(double dist)
		{
			return Translate(dist, 0);
		}

		/// <summary>
		/// Move this extent in the 'up' direction
		/// </summary>
		public Extent MoveUp(double dist)
		{
			return Translate(0, dist);
		}

		/// <summary>
		/// Move this extent in the 'down' direction
		/// </summary>
		public Extent MoveDown(double dist)
		{
			return Translate(0, -dist);
		}

		/// <summary>
		/// Translates an extent to be centered on a given point
		/// </summary>
		public Extent CenterOn(Point pt)
		{
			return Translate(Center.To(pt));
		}

		/// <summary>
		/// Extends this Extent in each direction by the given amount.
		/// </summary>
		public Extent Extend(double delta)
		{
			// A negative delta shrinks the extent. Past half the width or height, the bounds cross
			// and IsValid turns false.
			return new Extent(MinX - delta, MaxX + delta, MinY - delta, MaxY + delta);
		}

		/// <summary>
		/// Extends this Extent in either direction by the given amount.
		/// </summary>
		public Extent Extend(double dx, double dy)
		{
			return new Extent(MinX - dx, MaxX + dx, MinY - dy, MaxY + dy);
		}

		/// <summary>
		/// Extends this Extent to the left by dist.
		/// </summary>
		public Extent ExtendLeft(double dist)
		{
			return new Extent(MinX - dist, MaxX, MinY, MaxY);
		}

		/// <summary>
		/// Extends this Extent to the Right by dist.
		/// </summary>
		public Extent ExtendRight(double dist)
		{
			return new Extent(MinX, MaxX + dist, MinY, MaxY);
		}

		/// <summary>
		/// Extends this Extent to the up (positive Y) direction by dist.
		/// </summary>
		public Extent ExtendUp(double dist)
		{
			return new Extent(MinX, MaxX, MinY, MaxY + dist);
		}

		/// <summary>
		/// Extends this Extent to the down (negative Y) direction by dist.
		/// </summary>
		public Extent ExtendDown(double dist)
		{
			return new Extent(MinX, MaxX, MinY - dist, MaxY);
		}

		/// <summary>
		/// Returns a new Rect as a ratio of the other one (scale). 
		/// </summary>
		/// <param name="ratio">Ratio for new Rect.</param>
		/// <param name="origin">Point the scaling is performed around.</param>
		public Extent Ratio(double ratio, Point origin)
		{
			// Any extent that is not valid, including a zero-size one, returns NullExtent. The
			// origin keeps its relative position. Example: X 0..10, origin x 2, ratio 0.5 gives
			// 1..6.
			if (!IsValid()) return NullExtent;
			double right = origin.X + (MaxX - origin.X) * ratio;
			double left = origin.X - (origin.X - MinX) * ratio;
			double top = origin.Y + (MaxY - origin.Y) * ratio;
			double bot = origin.Y - (origin.Y - MinY) * ratio;
			return new Extent(left, right, bot, top);
		}

		/// <summary>
		/// Returns a Rect that shares the same center point as this Extent but is a percentage (ratio) of the size.
		/// </summary>
		public Extent RatioAroundCenter(double ratio)
		{
			// Example: X 0..10 with ratio 2 has center 5 and width 20, giving -5..15.
			if (!IsValid()) return NullExtent;
			Point center = Center;

			double width = DeltaX * ratio;
			double right = center.X + width * 0.5;
			double left = center.X - width * 0.5;

			double height = DeltaY * ratio;
			double top = center.Y + height * 0.5;
			double bot = center.Y - height * 0.5;

			return new Extent(left, right, bot, top);
		}

		/// <summary>
		/// Produces an Extent that has the desired hw ratio, expands but keeps the desired ratio.
		/// </summary>
		public Extent EnforceAspectRatio(double width, double height)
		{
			// ratio is height over width. The result only grows along one axis about the center,
			// never shrinks. Example: 10x10 with width 2 and height 1 gives ratio 0.5 < 1, so X
			// becomes -5..15 and Y stays 0..10, a 20x10 result.
			double newRight, newLeft, newTop, newBot;
			double ratio = (double)height / width;
			double dx = this.DeltaX;
			double dy = this.DeltaY;
			if (dx != 0.0)
			{
				double extRatio = dy / dx;
				Point UR;
				if (ratio < extRatio)
				{
					//ratio is wider than extent, preserve top and bottom
					double newHeight = dy / ratio;
					UR = this.Center;
					newRight = UR.X + newHeight * 0.5;
					newLeft = UR.X - newHeight * 0.5;
					newTop = this.MaxY;
					newBot = this.MinY;
				}
				else
				{
					//ratio is taller, preserve left and right.
					newRight = this.MaxX;
					newLeft = this.MinX;
					double newWidth = dx * ratio;
					UR = this.Center;
					newTop = UR.Y + newWidth * 0.5;
					newBot = UR.Y - newWidth * 0.5;
				}
			}
			else
			{
				// A zero-width extent lands here, and so does a null one, since DeltaX reports 0
				// for NaN. It is widened around MinX, and NaN bounds carry through.
				double newHeight = dy / ratio;
				// need to expand width to set new ratio
				newRight = this.MinX + newHeight * 0.5;
				newLeft = this.MinX - newHeight * 0.5;
				newTop = this.MaxY;
				newBot = this.MinY;

			}
			return new Extent(newLeft, newRight, newBot, newTop);
		}

		/// <summary>
		/// Produces an extent containing both the given extent, and this extent.
		/// </summary>
		public Extent Union(Extent other)
		{
			// Like the static Union, a null extent is skipped, so a union grown from NullExtent
			// holds what was added to it.
			if (IsNull()) return other;
			if (other.IsNull()) return this;
			return new Extent(Math.Min(MinX, other.MinX), Math.Max(MaxX, other.MaxX),
				Math.Min(MinY, other.MinY), Math.Max(MaxY, other.MaxY));
		}

		/// <summary>
		/// Produces an extent containing both the given extent, and this extent.
		/// </summary>
		public Extent Union(Extent? other)
		{
			// A missing value returns this extent unchanged.
			if (other == null) return this;
			return Union(other.Value);
		}

		/// <summary>
		/// Returns an extent containing both this extent and the given point,
		/// expanding the bounds where needed.
		/// </summary>
		/// <param name="point">The point the returned extent must contain.</param>
		public Extent Update(Point point)
		{
			// Same NaN propagation: updating NullExtent leaves it null rather than growing it to
			// the point.
			double top = Math.Max(point.Y, this.Top);
			double bot = Math.Min(point.Y, this.Bot);
			double left = Math.Min(point.X, this.Left);
			double right = Math.Max(point.X, this.Right);

			return new Extent(left, right, bot, top);
		}

		/// <summary>
		/// Produces and extent describing the area of overlap between the given extent and this extent
		/// if they overlap at all.
		/// </summary>
		public Extent Intersection(Extent other)
		{
			// Overlaps counts shared edges, so two extents that only touch yield a zero-width or
			// zero-height extent here, not NullExtent.
			if (IsNull() || other.IsNull() || !Overlaps(other))
			{
				// No overlap at all
				return NullExtent;
			}
			else
			{
				return new Extent(Math.Max(this.MinX, other.MinX), Math.Min(this.MaxX, other.MaxX), Math.Max(this.MinY, other.MinY), Math.Min(this.MaxY, other.MaxY));
			}
		}

		/// <summary>
		/// A width or height of zero or less leaves that axis alone. Growth is symmetric about the
		/// original center. Example: X 0..2 with width 6 becomes -2..4.
		/// </summary>
		public Extent EnforceMinDimensions(double width, double height)
		{
			Extent result = this.Clone();
			Point center = this.Center;
			if (width > 0 && this.DeltaX < width)
			{
				result = new Extent(center.X - (width / 2.0), center.X + (width / 2.0), result.Bot, result.Top);
			}
			if (height > 0 && this.DeltaY < height)
			{
				result = new Extent(result.Left, result.Right, center.Y - (height / 2.0), center.Y + (height / 2.0));
			}
			return result;
		}

		public Extent EnforceMinWidth(double width)
		{
			return this.EnforceMinDimensions(width, 0);
		}

		public Extent EnforceMinHeight(double height)
		{
			return this.EnforceMinDimensions(0, height);
		}

		public Extent EnforceMinDXDYRatio(double ratio)
		{
			// The ratio applies to the longer side. Equal sides take the else branch. Example: 10
			// wide by 2 high with ratio 0.5 needs height 5, so Y grows about the center.
			if (this.DeltaX > this.DeltaY)
			{
				double minHeight = this.DeltaX * ratio;
				if (this.DeltaY < minHeight)
				{
					return this.EnforceMinHeight(minHeight);
				}
			}
			else
			{
				double minWidth = this.DeltaY * ratio;
				if (this.DeltaX < minWidth)
				{
					return this.EnforceMinWidth(minWidth);
				}
			}
			return this.Clone();
		}

		/// <summary>
		/// Transform the Extent (can be used to re-project the extent)
		/// Edge divisor reflects the detail level used when converting the Extent to its transformed bounds.
		/// Increase the edge divisor if the transformed extent is not covering the bounds of the extent.
		/// Please make sure to test! Sufficient test infrastructure is in place. Due to the mechanics
		/// of computing projections, it is possible that you'll have errors if the transformer is corrupted.
		/// It is also possible there will be errors in counter-intuitive places, this extent may not be at fault.
		/// </summary>
		public Extent Transform(ISpatialTransformer transformer)
		{
			// Samples 24 perimeter points and takes the bounds of their projections. A projected
			// edge that bends outward between two samples can extend past those bounds, so the
			// result may be smaller than the true reprojected area.
			Point[] vertices = GetEdgeDivisorPoints(this, 6);

			vertices = transformer.Transform(vertices).ToArray();

			return PointCollection.ComputeExtent(vertices);
		}

		/// <summary>
		/// Transforms an extent, but firsts outs the points that perimeter the extent into transformedEdgeDivisorPoints.
		/// The points can be used to see if the extent will fully perimeter the desired bounds.
		/// The transformedEdgeDivisorPoints are the projected coordinates of the original perimeter.
		/// Use this for debugging. The returned extent boundaries are only ideal when the perimeter points are artfully dispersed.
		/// </summary>
		public Extent Transform(ISpatialTransformer transformer, out Point[] transformedEdgeDivisorPoints)
		{
			Point[] vertices = GetEdgeDivisorPoints(this, 6);
			transformedEdgeDivisorPoints = transformer.Transform(vertices).ToArray();

			return PointCollection.ComputeExtent(transformedEdgeDivisorPoints);
		}

		/// <summary>
		/// Samples each edge clockwise from the upper-left corner: top, right, bottom, then left.
		/// Step runs from 0 to edgeDivisor - 1, so every corner is sampled once, as the start of
		/// its edge. The array holds edgeDivisor * 4 points, so edgeDivisor must be positive.
		/// </summary>
		private static Point[] GetEdgeDivisorPoints(Extent ext, int edgeDivisor)
		{
			Point[] vertices = new Point[edgeDivisor * 4];

			for (int i = 0; i < edgeDivisor; i++)
			{
				vertices[i] = DividePoint(ext.UpperLeft, ext.UpperRight, i, edgeDivisor);

				vertices[edgeDivisor + i] = DividePoint(ext.UpperRight, ext.LowerRight, i, edgeDivisor);

				vertices[2 * edgeDivisor + i] = DividePoint(ext.LowerRight, ext.LowerLeft, i, edgeDivisor);

				vertices[3 * edgeDivisor + i] = DividePoint(ext.LowerLeft, ext.UpperLeft, i, edgeDivisor);
			}
			return vertices;
		}

		private static Point DividePoint(Point from, Point to, int step, int edgeDivisor)
		{
			// Linear interpolation between the two corners. Each double coordinate is multiplied
			// by the int weight before dividing, so no integer division happens. Example with
			// edgeDivisor 6 and step 2: from * 4/6 + to * 2/6.
			return new Point(from.X * (edgeDivisor - step) / edgeDivisor + to.X * step / edgeDivisor,
				from.Y * (edgeDivisor - step) / edgeDivisor + to.Y * step / edgeDivisor);
		}

		public Extent Clone()
		{
			return new Extent(MinX, MaxX, MinY, MaxY);
		}

		public static bool operator ==(Extent e1, Extent e2)
		{
			// Exact comparison. NaN never equals NaN, so NullExtent == NullExtent is false; test
			// with IsNull() instead.
			if (e1.MinX == e2.MinX && e1.MaxX == e2.MaxX && e1.MinY == e2.MinY && e1.MaxY == e2.MaxY)
				return true;
			return false;
		}

		public static bool operator !=(Extent e1, Extent e2)
		{
			return !(e1 == e2);
		}

		/// <summary>
		/// Absolute, not relative, tolerance, and the comparison is strict. A NaN bound fails every
		/// comparison, so null extents are never tolerance-equal.
		/// </summary>
		public bool ToleranceEquals(Extent other, double tol = 0.001)
		{
			double left = Math.Abs(other.Left - Left);
			double right = Math.Abs(other.Right - Right);
			double top = Math.Abs(other.Top - Top);
			double bot = Math.Abs(other.Bot - Bot);

			if (left < tol && right < tol && top < tol && bot < tol)
				return true;
			return false;
		}

		public override bool Equals(object obj)
		{
			return base.Equals(obj);
		}

		public override int GetHashCode()
		{
			return base.GetHashCode();
		}

		public Point PointAtFraction(double xFrac, double yFrac)
		{
			// (0,0) maps to the lower-left corner and (1,1) to the upper-right. Fractions outside
			// 0..1 extrapolate. Example: X 0..10 with xFrac 0.25 gives 2.5.
			double scaledX = this.Left + this.Width * xFrac;
			double scaledY = this.Bot + this.Height * yFrac;
			return new Point(scaledX, scaledY);
		}

		/// <summary>
		/// Follows the half-open Contains rule, so a point on the right or bottom edge counts as
		/// out of bounds.
		/// </summary>
		public bool IsOOB(Point point)
		{
			return !this.Contains(point);
		}

		public List<Point> GetBorderPoints()
		{
			// Eight points counterclockwise from the lower-left corner with Y up. This is the
			// opposite winding and start from the edge samples used by Transform.
			var midx = (this.MinX + this.MaxX) / 2.0;
			var midy = (this.MinY + this.MaxY) / 2.0;
			return new List<Point>
			{
				new Geospatial.Vectors.Point(this.MinX, this.MinY),
				new Geospatial.Vectors.Point(midx, this.MinY),
				new Geospatial.Vectors.Point(this.MaxX, this.MinY),
				new Geospatial.Vectors.Point(this.MaxX, midy),
				new Geospatial.Vectors.Point(this.MaxX, this.MaxY),
				new Geospatial.Vectors.Point(midx, this.MaxY),
				new Geospatial.Vectors.Point(this.MinX, this.MaxY),
				new Geospatial.Vectors.Point(this.MinX, midy),
			};
		}

		public override string ToString()
		{
			// Prints the upper-left corner, then the lower-right.
			return "(" + this.UpperLeft.ToString() + " -> " + this.LowerRight.ToString() + ")";
		}

	} // End struct Extent
} // End namespace Geospatial.Vectors
