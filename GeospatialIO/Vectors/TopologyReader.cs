/*
 * Stores a Topology in a named HDF5 group and reads it back, so several topologies can share one
 * file. Write deletes and rewrites each dataset under the group and stores row 0 of the global
 * metadata as prefixed group attributes. Read checks whether each dataset exists and rebuilds the
 * topology in the same order. Arcs are added before their internal points and attributes because
 * the points are matched to arcs by position.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using H5Assist;
using Microsoft.Extensions.Logging;
using Utility;
using Utility.Extensions;
using Utility.Logging;
using Utility.Memory;


namespace Geospatial.IO.Vectors
{
	public static class TopologyReader
	{
		/// <summary>
		/// Paths shared by Read and Write; each is a fixed name joined onto the group path, so Read
		/// finds only what Write stored under the same group.
		/// </summary>
		public static string ArcConnectivityPath(string group) => H5Reader.PathCombine(group, "Arc Connectivity");
		public static string ArcInternalPointDataset(string group) => H5Reader.PathCombine(group, "Arc Internal Points");
		public static string ArcAttributeDataset(string group) => H5Reader.PathCombine(group, "Arc Attributes");
		public static string NodeDataset(string group) => H5Reader.PathCombine(group, "Nodes");
		public static string NodeAttributeDataset(string group) => H5Reader.PathCombine(group, "Node Attributes");
		public static string ControlPointDataset(string group) => H5Reader.PathCombine(group, "Control Points");
		public static string ControlPointAttributeDataset(string group) => H5Reader.PathCombine(group, "Control Point Attributes");

		/// <summary>
		/// Marks group attributes that hold global metadata; Read ignores other attributes and
		/// strips the prefix, so TopoGlobal_Units becomes the column Units.
		/// </summary>
		public const string GlobalMetadataPrefix = "TopoGlobal_";


		/// <summary>
		/// Reads a Topology from a Group in an HDF5 file.  This should be the same structure as the Write method.
		/// The group is centric in the sense that you can have multiple distinctly named groups of topologies in a single
		/// file, and even a virtual hierarchy to group them.
		/// </summary>
		public static Topology Read(H5Reader hr, string group)
		{
			var topo = new Topology();

			// Each prefixed attribute becomes a column typed from its stored value and is set in
			// row 0.
			var attrs = hr.ReadAllAttributes(group);
			foreach(var kvp in attrs)
			{
				if (kvp.Key.StartsWith(GlobalMetadataPrefix))
				{
					var k = kvp.Key.Substring(GlobalMetadataPrefix.Length);
					topo.GlobalMetadata.AddColumn(k, kvp.Value.GetType());
					topo.GlobalMetadata[0][k] = kvp.Value;
				}
			}

			var ac = ArcConnectivityPath(group);
			if (hr.ExistsAsDataset(ac))
			{
				hr.ReadDataset(ac, out int[,] conns);

				var rows = conns.GetLength(0);
				var cols = conns.GetLength(1);

				// Connectivity is stored as rows of start and end node indices; any width other
				// than 2 is rejected.
				if (cols != 2) throw new Exception($"Invalid Topology saved - requires 2 columns for {ac}");

				// Arcs start without internal points; their points and attributes are attached
				// afterwards by arc position.
				for (var i = 0; i < rows; i++) topo.AddArc(new Arc(conns[i, 0], conns[i, 1], null));


				var arcPoints = ArcInternalPointDataset(group);
				// The point data is detected through its companion dataset with the " Info"
				// suffix, not through the path itself.
				if (hr.ExistsAsDataset(arcPoints + " Info"))
				{
					var pts = HDF5VectorReader.TryReadPointCollectionSubtype<List<Point>>(hr, arcPoints, (points, zs, ys) => new List<Point>(points.ToArray()));
					// Entry i belongs to arc i, matching the order Write used; null or empty
					// entries leave that arc without internal points.
					for (int i = 0; i < topo.Arcs.Count; i++)
					{
						var p = pts[i];
						if (!p.IsNullOrEmpty())
						{
							topo.Arcs[i].SetPoints(p);
						}
					}
				}

				var attrTablePath = ArcAttributeDataset(group);
				if (hr.ExistsAsDataset(attrTablePath))
				{
					var table = hr.ReadCompoundElementsAsTable(attrTablePath);
					MeshExtensions.HealAssignArcMetadata(topo, table);
				}
			}


			var np = NodeDataset(group);

			// A node dataset that yields no points is logged, and the node attribute table is then
			// skipped as well.
			if (hr.ExistsAsDataset(np))
			{
				var pts = HDF5VectorReader.TryReadPoints(hr, np, out var ys, out var xs);
				if (pts.IsNullOrEmpty()) _logger.LogWarning("{Dataset} exists but could not be read.", np);
				else
				{
					for (var i = 0; i < pts.Length; i++) topo.AddNode(pts[i]);

					var nattrTablePath = NodeAttributeDataset(group);
					if (hr.ExistsAsDataset(nattrTablePath))
					{
						var nodeTable = hr.ReadCompoundElementsAsTable(nattrTablePath);
						topo.SetNodeMetadataTable(nodeTable);
					}
				}
			}

			var cps = ControlPointDataset(group);
			// Control points follow the same pattern: read only if present, logged if unreadable,
			// and attributes only after points.
			if (hr.ExistsAsDataset(cps))
			{
				var pts = HDF5VectorReader.TryReadPoints(hr, cps, out var xs, out var ys);
				if (pts.IsNullOrEmpty()) _logger.LogWarning("{Dataset} exists but could not be read.", cps);
				else
				{
					for (var i = 0; i < pts.Length; i++) topo.AddRegionControlPoint(pts[i]);

					var cpAttrTable = ControlPointAttributeDataset(group);
					if (hr.ExistsAsDataset(cpAttrTable))
					{
						var cpTable = hr.ReadCompoundElementsAsTable(cpAttrTable);
						MeshExtensions.HealAssignControlPointMetadata(topo, cpTable);
					}
				}
			}

			return topo;
		}



		/// <summary>
		/// Writes a Topology into a group in an HDF5 file.  The group is arbitrary, and 
		/// a group node will be created if it doesn't already exist.  It is intended that 
		/// you can have multiple topologies in a single file, and even have the groups
		/// grouped under additional subgroups.
		/// </summary>
		public static void Write(H5Writer hw, string group, Topology topo)
		{
			// Creates the group on first use; every dataset is deleted before it is rewritten, so
			// no dataset from an earlier topology in this group survives.
			if (!hw.ExistsAsGroup(group))
				hw.CreateGroup(group);

			// Row 0 of the global metadata goes into prefixed group attributes, one per non-null
			// value, each of its own type.
			for (int i = 0; i < topo.GlobalMetadata.ColumnCount; i++)
			{
				// The dynamic cast picks the WriteAttribute overload for the value's runtime type;
				// null values are skipped, so Read creates no column for them.
				if (topo.GlobalMetadata[0][i] != null)
					hw.WriteAttribute(group, GlobalMetadataPrefix + topo.GlobalMetadata.Columns[i].Name, (dynamic)topo.GlobalMetadata[0][i]);
			}


			var cpath = TopologyReader.ArcConnectivityPath(@group);
			hw.Delete(cpath);

			// With no arcs, no connectivity dataset is written, and Read then skips the arcs, arc
			// points and arc attributes entirely.
			if (topo.Arcs.Count > 0)
			{
				int[,] connectivity = new int[topo.Arcs.Count, 2];
				for (int i = 0; i < topo.Arcs.Count; i++)
				{
					var a = topo.Arcs[i];
					connectivity[i, 0] = a.StartNode;
					connectivity[i, 1] = a.EndNode;
				}
				hw.WriteDataset(cpath, connectivity);
			}

			var arcPointsPath = ArcInternalPointDataset(group);
			HDF5VectorReader.DeletePolyDataset(hw, arcPointsPath);

			// One entry per arc in arc order, empty ones included, so positions stay aligned with
			// the connectivity rows; nothing is written when no arc has internal points.
			var arcPoints = new List<IList<Point>>();
			arcPoints.AddRange(topo.Arcs.Select(a => a.InternalPoints));
			if (arcPoints.Any(l => l?.Count > 0))
			{
				HDF5VectorReader.Write(hw, arcPoints, arcPointsPath);
			}

			var attrTablePath = ArcAttributeDataset(group);
			hw.Delete(attrTablePath);
			// Written whenever the table has columns, even with zero rows.
			if (topo.ArcMetadata.Columns.Count > 0)
			{
				hw.WriteCompoundTable(attrTablePath, topo.ArcMetadata, true);
			}

			var np = NodeDataset(group);
			hw.Delete(np);
			if (topo.Nodes.Count > 0)
			{
				// Points are stored in node order, which Read reproduces by calling AddNode in
				// sequence.
				HDF5VectorReader.Write(hw, topo.Nodes.Select(n => n.Point).ToList(), np);
			}

			var nattrTablePath = NodeAttributeDataset(group);
			hw.Delete(nattrTablePath);
			if (topo.NodeMetadata.Columns.Count > 0)
			{
				hw.WriteCompoundTable(nattrTablePath, topo.NodeMetadata, true);
			}

			var cps = ControlPointDataset(group);
			hw.Delete(cps);
			if (topo.RegionControlPoints.Count > 0)
			{
				HDF5VectorReader.Write(hw, topo.RegionControlPoints.ToList(), cps);
			}

			var cpAttrTable = ControlPointAttributeDataset(group);
			hw.Delete(cpAttrTable);
			// Unlike the arc and node tables, this table also needs at least one row before it is
			// written.
			if (topo.ControlPointMetadata.Columns.Count > 0 && topo.ControlPointMetadata.Rows.Count > 0)
			{
				hw.WriteCompoundTable(cpAttrTable, topo.ControlPointMetadata, true);
			}
		}

		/// <summary>
		/// Used by Read to warn when a point dataset exists but yields no points.
		/// </summary>
		private static readonly Microsoft.Extensions.Logging.ILogger _logger = LogHelper.GetLogger(nameof(TopologyReader));
	}
}
