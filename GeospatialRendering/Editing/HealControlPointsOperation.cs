/*
 * Applies a batch of heal commands as one undoable edit. Each command moves a control point to a
 * new location and moves its index from one completed region's control-point list to another's.
 * Apply walks the commands in queue order. Undo walks them in reverse, putting each point back at
 * its FromPoint and reversing both list changes. A region index of -1 on either side means that
 * side's list is left alone.
 */
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using Utility.DataStructures;
using Utility.Memory;

namespace Geospatial.Rendering.Editing
{
    public class HealControlPointsOperation : TopologyEditOperation
    {
        private Queue<Topology.HealCommand> _healCommands;
        public override string Description => "Heal Control Points";

        public HealControlPointsOperation(TopologyEditLayer layer, Queue<Topology.HealCommand> healCommands) : base(layer, null)
        {
            // The commands are copied into a new queue, so later changes to the caller's queue do
            // not change what apply or undo replay.
            _healCommands = new Queue<Topology.HealCommand>(healCommands);
        }

        protected override bool ApplyInternal()
        {
            foreach (var healCommand in _healCommands)
            {
                _topo.UpdateControlPointPoint(healCommand.ControlPointIndex, healCommand.ToPoint);
                // ToRegionIndex -1 means the point joins no region list.
                if (healCommand.ToRegionIndex != -1)
                {
                    var region = _topo.CompletedRegions[healCommand.ToRegionIndex];
                    region.ControlPointIndices.Add(healCommand.ControlPointIndex);
                }
                if (healCommand.FromRegionIndex != -1)
                {
                    var region = _topo.CompletedRegions[healCommand.FromRegionIndex];
                    region.ControlPointIndices.Remove(healCommand.ControlPointIndex);
                }
            }
            return true;
        }

        protected override bool UndoInternal()
        {
            // Reverse order matters when one control point appears in several commands. The last
            // move is undone first, so the point ends at the FromPoint of its earliest command.
            foreach (var healCommand in _healCommands.Reverse())
            {
                _topo.UpdateControlPointPoint(healCommand.ControlPointIndex, healCommand.FromPoint);
                if (healCommand.ToRegionIndex != -1)
                {
                    var region = _topo.CompletedRegions[healCommand.ToRegionIndex];
                    region.ControlPointIndices.Remove(healCommand.ControlPointIndex);
                }
                if (healCommand.FromRegionIndex != -1)
                {
                    var region = _topo.CompletedRegions[healCommand.FromRegionIndex];
                    region.ControlPointIndices.Add(healCommand.ControlPointIndex);
                }
            }
            return true;
        }
    }
}
