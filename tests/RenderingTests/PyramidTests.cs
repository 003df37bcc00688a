using Geospatial.Rasters;
using Geospatial.Rendering.Systems;
using Geospatial.Rendering.TiledRenderingSystem;
using Geospatial.Vectors;

namespace RenderingTests;

public class PyramidTests
{
    [Fact]
    public void LevelsHalveTheCellSizeAndShiftAsTheTileManagerShiftsThem()
    {
        var canvas = new PyramidedTileCanvas(new MockCanvas(512, 256));
        var extent = new Extent(0, 1024, 0, 512);
        canvas.InitializePyramidLevels(extent); // the base level sees four times the extent over 512 pixels: 8 a pixel
        var levels = canvas.PyramidLevels!;
        Assert.Equal(23, levels.Count);
        Assert.Equal((0, 8.0, 2048.0), (levels[0].Level, levels[0].CellSize, levels[0].TileCellSize));
        Assert.Equal(8 / Math.Pow(2, 22), levels[^1].CellSize);

        // The coarsest level at least as fine as the screen; beyond the stack, its ends.
        Assert.Equal(3, canvas.GetBestPyramidLevel(new RasterDefinition(extent, 1.5)).Level);
        Assert.Equal(0, canvas.GetBestPyramidLevel(new RasterDefinition(extent, 100)).Level);
        Assert.Equal(22, canvas.GetBestPyramidLevel(new RasterDefinition(extent, 1e-9)).Level);

        // Two coarser levels come in at the front; the two finest fall out, invalidated.
        var finest = levels[^1];
        Shift(canvas, 2);
        Assert.Equal(Enumerable.Range(0, 23), canvas.PyramidLevels!.Select(l => l.Level));
        Assert.Equal((32.0, 8.0), (canvas.PyramidLevels![0].CellSize, canvas.PyramidLevels[2].CellSize));
        Assert.True(finest.IsInvalidated);

        Shift(canvas, -2);
        Assert.Equal(Enumerable.Range(0, 23), canvas.PyramidLevels!.Select(l => l.Level));
        Assert.Equal(Enumerable.Range(0, 23).Select(i => 8 / Math.Pow(2, i)), canvas.PyramidLevels!.Select(l => l.CellSize));
    }

    [Fact]
    public void TheCanvasIsNotValidBeforeALevelIsChosen()
    {
        var canvas = new PyramidedTileCanvas(new MockCanvas(512, 256));
        canvas.InitializePyramidLevels(new Extent(0, 1024, 0, 512));
        Assert.False(canvas.IsValid());
    }

    // A tile whose four children are all on screen is covered only once all four are present,
    // whichever way the scheme counts rows.
    [Theory]
    [InlineData(TilingScheme.XYZ)]
    [InlineData(TilingScheme.TMS)]
    public void ATileSpaceIsCoveredOnlyWhenEveryChildOnScreenIsPresent(TilingScheme scheme)
    {
        var parent = new TileKey(0, new Pixel(1, 1));
        var present = new List<TileKey> { new(1, new Pixel(2, 2)), new(1, new Pixel(2, 3)), new(1, new Pixel(3, 2)) };
        var onScreen = new PixelRange(0, 7, 0, 7);
        bool Covered() => TileSystemHelpers.DoesTileSpaceHaveQualityData(0, parent, present, (_, _) => onScreen, 1, scheme);

        Assert.False(Covered());
        present.Add(new(1, new Pixel(3, 3)));
        Assert.True(Covered());
    }

    // The tile manager renumbers the levels it holds, then lets the canvas replace the ends.
    private static void Shift(PyramidedTileCanvas canvas, int shift)
    {
        foreach (var level in canvas.PyramidLevels!)
            level.Shift(shift);
        canvas.ShiftPyramidLevels(shift);
    }
}
