/*
 * Checks the edit stack's undo and redo. Each edit runs when it is executed, and a multi-operation
 * edit is undone as one step. A silent edit is undone and redone together with the edit before it,
 * yet still counts as its own entry, and a new edit clears what could be redone. The second test
 * deletes selected points, then checks the selection and what undo restores.
 */
using Geospatial.Rendering.Editing;
using Geospatial.Rendering.Layers;
using Geospatial.Vectors;

namespace RenderingTests;

public class EditStackTests
{
    // An edit that adds its name to a list and takes it out again on undo.
    private sealed class AddName(List<string> names, string name) : EditOperation(null)
    {
        public override string Description => name;
        protected override bool ApplyInternal() { names.Add(name); return true; }
        /// <summary>
        /// Undo reports success only when the name was in the list.
        /// </summary>
        protected override bool UndoInternal() => names.Remove(name);
    }

    [Fact]
    public void UndoAndRedoReplayEditsAndCarrySilentEditsWithTheirNeighbour()
    {
        var names = new List<string>();
        var stack = new EditStack();
        stack.Execute(new AddName(names, "a"));
        stack.Execute(new AddName(names, "b"), isSilent: true);
        // c and d form one stack entry, so the single undo that follows removes both.
        stack.Execute(new MultiOperationEditOperation(new AddName(names, "c"), new AddName(names, "d")));
        Assert.Equal(["a", "b", "c", "d"], names);

        Assert.True(stack.TryUndo());
        Assert.Equal(["a", "b"], names);
        Assert.True(stack.TryUndo()); // the silent edit goes back together with the one before it
        Assert.Empty(names);
        Assert.True(stack.TryRedo()); // and comes back with it
        Assert.Equal(["a", "b"], names);

        stack.Execute(new AddName(names, "e")); // a new edit drops what was undone
        Assert.False(stack.TryRedo());
        Assert.Equal(["a", "b", "e"], names);
        // a, the silent b and e make three undo entries; the undone multi-operation was dropped,
        // so nothing is left to redo.
        Assert.Equal((3, 0), (stack.UndoStackCount, stack.RedoStackCount));
    }

    [Fact]
    public void DeletingTheLastPointsSelectsOneThatIsLeftAndUndoPutsThemBack()
    {
        var pc = new PointCollection(Enumerable.Range(0, 5).Select(i => new Point(i, 0)));
        var selected = new SelectedSet();
        selected.Add(3);
        selected.Add(4);
        var stack = new EditStack();

        // Deleting indices 3 and 4 leaves points 0 to 2, and the test expects index 1 to be
        // selected afterwards.
        stack.Execute(new DeletePointOperation(() => pc, selected));
        Assert.Equal([0.0, 1, 2], pc.Select(p => p.X));
        Assert.Equal([1], selected.Elements);

        Assert.True(stack.TryUndo());
        Assert.Equal([0.0, 1, 2, 3, 4], pc.Select(p => p.X));
        // Undo restores both points and the old selection; Order keeps the check independent of
        // the selection's internal order.
        Assert.Equal([3, 4], selected.Elements.Order());
    }
}
