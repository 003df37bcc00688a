/*
 * Keeps an ordered list of polyline-and-arc constraints, each with a mode and addressed by the
 * index Add returns. FindOrAdd reuses an entry with a matching arc index, SetMode edits one in
 * place, and SimpleRepr and UpdateFromJson turn the list into JSON-ready pairs and back.
 */
using System.Collections.Generic;
using System.Linq;
using CommunityToolkit.HighPerformance;
using Generic;
using System.Text.Json;
using Utility.Core;
using Geospatial.Core;

namespace Geospatial.Vectors.MeshTopology
{
	// This class stores arcs that will be part of constraint definitions later. 

	public class VirtualConstraints
	{
		public enum ConstraintMode
		{
			FIXED, 
			SLIDE_ADD_REMOVE
		}
		/// <summary>
		/// Value type: a copy read from the list must be written back after a change, as
		/// SetMode(int, mode) does.
		/// </summary>
		public struct Constraint
		{
			public Polyline polyline { get; private set; }
			public int arcIdx { get; private set; }
			public ConstraintMode mode { get; private set; } = ConstraintMode.FIXED;
			public Constraint(Polyline polyline, int arcIdx, ConstraintMode mode = ConstraintMode.FIXED)
			{
				this.polyline = polyline;
				this.arcIdx = arcIdx;
				this.mode = mode;
			}
			public void SetMode(ConstraintMode mode)
			{
				this.mode = mode;
			}
		}
		protected List<Constraint> constraints;
		public VirtualConstraints() 
		{
			constraints = new List<Constraint>();
		}
		public int Count { get { return constraints.Count; } }
		public void Clear() { constraints.Clear(); }

		public int Add(Polyline pline, int arcIdx = -1, ConstraintMode mode = ConstraintMode.FIXED)
		{
			return Add(new Constraint(pline, arcIdx, mode));
		}
		public int Add(Constraint constraint)
		{
			constraints.Add(constraint);
			return constraints.Count - 1; // index of the added constraint
		}
		/// <summary>
		/// Matches on arcIdx alone, so the first hit wins and pline is then ignored; for example,
		/// every lookup with arcIdx -1 returns the first entry stored with -1.
		/// </summary>
		public int FindOrAdd (Polyline pline, int arcIdx)
		{
			for (int a = 0; a < constraints.Count; a++)
			{
				if (arcIdx == constraints[a].arcIdx)
				{
					return a;
				}
			} 
			return Add(pline, arcIdx); // it wasn't there, so add it.
		}
		public void SetMode(int n, ConstraintMode mode)
		{
			// The list indexer returns a copy of the struct, so the changed copy has to be stored
			// back afterwards.
			var constr = constraints[n];
			constr.SetMode(mode);
			constraints[n] = constr;
		}
		public Constraint this[int n]
		{
			get
			{
				return constraints[n];
			}
		}
		/// <summary>
		/// Each entry becomes [serialized polyline, arcIdx], and the mode is not written.
		/// </summary>
		public List<List<object>> SimpleRepr()
		{
			return constraints.Select((con) => new List<object>() { DynamicMesh.SerializePolyline(con.polyline), con.arcIdx }).ToList();
		}
		/// <summary>
		/// Expects an array of such pairs and appends them to the existing list without clearing
		/// it; each restored entry gets mode FIXED.
		/// </summary>
		public void UpdateFromJson(JsonElement elt)
		{
			foreach (var subElt in elt.EnumerateArray())
			{
				Polyline polyline = DynamicMesh.DeserializePolyline(subElt[0]);
				int arcIdx = (int)subElt[1].GetInt64();
				constraints.Add(new Constraint(polyline, arcIdx));
			}
		}
	}
}
