using Geospatial.Rasters;
using Geospatial.Vectors;
using Geospatial.Vectors.Meshes;
using Geospatial.Vectors.Rasterizers;
using VectorMeshInputs = Geospatial.Vectors.Rasterizers.VectorMeshInputs;
using WaterSurfaceMeshInputs = Geospatial.Vectors.Meshes.WaterSurfaceMeshInputs;
using UnitSystem = Geospatial.UnitSystem;

namespace CSharpTests.Geospatial;

public class HydraulicMeshTests
{
	// 10 x 10 cells over [0, 10 nx] x [0, 10 ny]; the mesh adds a virtual cell beyond each perimeter face.
	private static Mesh Grid(int nx, int ny)
	{
		var centers = new List<Point>();
		for (int i = 0; i < nx; i++)
			for (int j = 0; j < ny; j++)
				centers.Add(new Point(5 + 10 * i, 5 + 10 * j));
		double w = 10 * nx, h = 10 * ny;
		return MeshFactory.CreateMesh(new Polygon(new[] { new Point(0, 0), new Point(w, 0), new Point(w, h), new Point(0, h) }), centers);
	}

	private static global::Utility.Logging.OperationResult Compute(Mesh mesh, Extent covered, Func<Point, float> ground, out MeshPropertyTables tables) =>
		MeshPropertyTables.ComputeFrom(mesh, new FunctionalResampler<float>(covered, -9999f, ground),
			new FunctionalResampler<float>(covered, -9999f, _ => 0.05f), PropertyTableOptions.Default(UnitSystem.SI), out tables);

	private static MeshPropertyTables Tables(Mesh mesh, Func<Point, float> ground)
	{
		Assert.True(Compute(mesh, new Extent(-1, 41, -1, 41), ground, out var tables).Result);
		return tables;
	}

	private static int FaceOn(Mesh mesh, double x, double y) =>
		Enumerable.Range(0, mesh.FaceCount).Single(f => mesh.FaceSegment(f).Midpoint().DistanceTo(new Point(x, y)) < 1e-9);

	[Fact]
	public void PropertyTablesIntegrateTheTerrainUnderCellsAndFaces()
	{
		var mesh = Grid(2, 1);
		var t = Tables(mesh, p => (float)p.X);

		// Cell [0,10]²: volume below 10 is 10 * ∫(10 - x)dx = 500; above the terrain it grows by the cell area.
		Assert.Equal(0, t.CellMinimumElevations[0]);
		Assert.Equal(500, t.InterpolateCellVolume(0, 10), 500 * 0.01);
		Assert.Equal(1500, t.InterpolateCellVolume(0, 20), 1500 * 0.01);
		// The face at x = 10 lies flat at 10; the top face of cell 0 rises with x.
		Assert.Equal(20, t.InterpolateFaceArea(FaceOn(mesh, 10, 5), 12), 3);
		int top = FaceOn(mesh, 5, 10);
		Assert.Equal(12.5, t.InterpolateFaceArea(top, 5), 1);
		Assert.Equal(50 + 2 * 10, t.InterpolateFaceArea(top, 12), 2);
		// A virtual cell lies at the minimum of its face.
		int virt = mesh.Faces[top].OtherCell(0);
		Assert.True(mesh.CellIsVirtual(virt));
		Assert.Equal(t.FaceMinimumElevations[top], t.CellMinimumElevations[virt]);
	}

	[Fact]
	public void PropertyTablesFailWhereTheTerrainStops()
	{
		var result = Compute(Grid(2, 1), new Extent(-1, 12, -1, 11), p => 1f, out _);

		Assert.False(result.Result);
		Assert.Contains("Missing terrain", result.Messages.Single().ToString());
	}

	[Fact]
	public void FaceDepthIsZeroOnceTheLevelDropsBelowTheFace()
	{
		// The top face of cell 0 rises from 0 to 10; a level of 5 is found, then one below the face.
		var mesh = Grid(2, 1);
		var t = Tables(mesh, p => (float)p.X);
		int top = FaceOn(mesh, 5, 10);
		int n = mesh.FaceCount;
		var found = new int[n];
		var a = new double[8][];
		for (int k = 0; k < a.Length; k++) a[k] = new double[n];
		foreach (double wsel in new[] { 5.0, -1.0 })
			t.UpdateFaceONE(top, found, a[0], a[1], a[2], a[3], a[4], a[5], a[6], a[7], wsel);

		Assert.Equal(0, t.ComputeFaceHydraulicDepth(top, found, -1.0));
	}

	[Fact]
	public void CellAndFaceVelocitiesRebuildUniformFlow()
	{
		var mesh = Grid(2, 2);
		var hmc = mesh.MetadataCache;
		var flow = new Vector(1, 0.5);
		var normal = Enumerable.Range(0, mesh.FaceCount).Select(f => hmc.FaceNormal[f].Dot(flow)).ToArray();

		var perot = new Vector[mesh.CellCount];
		hmc.CellComputes.PerotVelocity(normal, perot);
		var areas = Enumerable.Repeat(1.0, mesh.FaceCount).ToArray();
		for (int c = 0; c < mesh.NonVirtualCellCount; c++)
		{
			Assert.Equal(1, perot[c].X, 9);
			Assert.Equal(0.5, perot[c].Y, 9);
			Assert.Equal(0.5, hmc.CellComputes.VelocityWLS(c, areas, normal).Y, 9);
		}
		// Along each face, normal turned a quarter counter-clockwise, one value on both sides.
		for (int f = 0; f < mesh.FaceCount; f++)
		{
			Vector n = hmc.FaceNormal[f];
			double along = new Vector(-n.Y, n.X).Dot(flow);
			Assert.Equal(along, hmc.FaceComputes.Tangential(f, normal), 9);
			Assert.Equal((along, along), hmc.FaceComputes.TangentialSides(f, 0, normal));
		}
	}

	[Fact]
	public void CellValueFromNodesFitsThePlaneThroughThem()
	{
		var mesh = Grid(2, 2);
		var nodes = mesh.FacePoints.Select(fp => (float)(fp.Point.X + 2 * fp.Point.Y)).ToArray();

		// Cell centre (15, 5) on the plane x + 2y.
		int cell = Enumerable.Range(0, mesh.NonVirtualCellCount).Single(c => mesh.CellCenters[c].DistanceTo(new Point(15, 5)) < 1e-9);
		Assert.Equal(25, mesh.MetadataCache.CellComputes.Scalar_FromNodes_PlanarZ(cell, nodes), 3);
	}

	[Fact]
	public void WaterSurfacesPassFromCellsToFacesAndFacePoints()
	{
		// Beds at x / 10: the left column sits at 0, the right at 1, and the faces at x = 10 at 1.
		var mesh = Grid(2, 2);
		var ws = new WaterSurfaceMeshInputs(mesh, Tables(mesh, p => (float)(p.X / 10)));
		var cells = ws.CellWaterSurfaces.Span;
		for (int c = 0; c < mesh.CellCount; c++)
			cells[c] = mesh.CellCenters[c].X < 10 ? 1.2f : 1.5f;

		ws.Build();

		var faces = ws.FaceWaterSurfaces.Span;
		// Shallow flow downhill over the step: 1.2 + (0.5² - 0.2²) / (2 * 1).
		var step = faces[FaceOn(mesh, 10, 5)];
		Assert.Equal(HydraulicConnection.DownhillShallow, step.HydraulicConnection);
		Assert.Equal(1.305f, step.ValueA, 4);
		Assert.Equal(step.ValueA, step.ValueB);
		var level = faces[FaceOn(mesh, 5, 10)];
		Assert.Equal((1.2f, 1.2f, HydraulicConnection.Backfill), (level.ValueA, level.ValueB, level.HydraulicConnection));
		var edge = faces[FaceOn(mesh, 0, 5)];
		Assert.Equal((1.2f, (float)FaceValues.InvalidValue, HydraulicConnection.None), (edge.ValueA, edge.ValueB, edge.HydraulicConnection));
		// Around the centre node every face is wet and connected: one plane value for all four.
		int centre = mesh.FacePoints.FindIndex(fp => fp.Point.DistanceTo(new Point(10, 10)) < 1e-9);
		var around = ws.FacePointWaterSurfaces[centre].ToArray();
		Assert.Equal(4, around.Length);
		Assert.All(around, v => Assert.Equal(around[0], v));
		Assert.InRange(around[0], 1.2f, 1.5f);

		// The rasterizers' own copy of these inputs derives the same faces.
		var copy = new global::Geospatial.Vectors.Rasterizers.WaterSurfaceMeshInputs(mesh, ws.PropertyTables);
		ws.CellWaterSurfaces.CopyTo(copy.CellWaterSurfaces);
		copy.Build();
		Assert.Equal(faces.ToArray(), copy.FaceWaterSurfaces.ToArray());
	}

	[Fact]
	public void WaterSurfaceTimeSeriesMatchesTheSnapshotAtEachProfile()
	{
		var mesh = Grid(2, 2);
		var tables = Tables(mesh, p => (float)(p.X / 10));
		float Ws(int c, int profile) => (mesh.CellCenters[c].X < 10 ? 1.2f : 1.5f) + 0.1f * profile;
		var series = new WaterSurfaceMeshTimeSeriesInputs(mesh, tables, 2);

		series.Add(new[] { 0 }, (cells, buffers) =>
		{
			for (int i = 0; i < cells.Length; i++)
				for (int p = 0; p < 2; p++)
					buffers[i].Span[p] = Ws(cells.Span[i], p);
		});

		for (int p = 0; p < 2; p++)
		{
			var snapshot = new WaterSurfaceMeshInputs(mesh, tables);
			for (int c = 0; c < mesh.CellCount; c++) snapshot.CellWaterSurfaces.Span[c] = Ws(c, p);
			snapshot.Build();
			foreach (int fp in mesh.CellFacePoints(0))
			{
				int n = mesh.FacePoints[fp].Faces.Count;
				Assert.Equal(snapshot.FacePointWaterSurfaces[fp].ToArray(), series.NodeWaterSurfaces[fp].Slice(n * p, n).ToArray());
			}
		}
	}

	[Fact]
	public void VectorInputsCarryUniformFlowToFacesAndFacePoints()
	{
		var mesh = Grid(2, 2);
		var ws = new global::Geospatial.Vectors.Rasterizers.WaterSurfaceMeshInputs(mesh, MeshPropertyTables.DebugAssignMinElevations(mesh, 0f));
		ws.CellWaterSurfaces.Span.Fill(1f);
		ws.Build();
		var inputs = new VectorMeshInputs(mesh) { WaterSurfaceInputs = ws };
		var flow = new Vector(1, 0.5);
		for (int f = 0; f < mesh.FaceCount; f++)
			inputs.FacePerpendicularValues.Span[f] = (float)inputs.HydraulicMesh.FaceNormal[f].Dot(flow);

		inputs.Build();

		(double, double) Round(Vector v) => (Math.Round(v.X, 5), Math.Round(v.Y, 5));
		Assert.Equal((1, 0.5), Round(inputs.ComputeCellValue_FacePerpLeastSquares(0)));
		// Every wet face is connected, so both sides of a face and every slot at a node carry the flow.
		int centre = mesh.FacePoints.FindIndex(fp => fp.Point.DistanceTo(new Point(10, 10)) < 1e-9);
		Assert.All(inputs.FacepointVectors.Span[centre].Velocity, v => Assert.Equal((1, 0.5), Round(v)));
		var (a, b) = inputs.FaceTrueVectors.Span[FaceOn(mesh, 10, 5)];
		Assert.Equal((1, 0.5), Round(a));
		Assert.Equal((1, 0.5), Round(b));
	}

	[Fact]
	public void WaterSurfaceInputsNeedMinimumElevations()
	{
		var mesh = Grid(2, 1);
		Assert.Throws<ArgumentNullException>(() => new WaterSurfaceMeshInputs(mesh, MeshPropertyTables.CreateEmpty(mesh)));
		Assert.Throws<ArgumentException>(() => mesh.MetadataCache.CellComputes.Scalar_FromFaces(new float[mesh.FaceCount], SpatialAveragingMode.SimpleAverage, new float[1]));
	}

	[Fact]
	public void FlatMeshMapPaintsWetCellsWithTheirValue()
	{
		var mesh = Grid(2, 1);
		var grid = new RasterDefinition(new Extent(0, 20, 0, 10), 1.0);
		var rasterizer = new PolygonRasterizer(grid);
		var cells = Enumerable.Range(0, mesh.NonVirtualCellCount).Select(c =>
		{
			var px = new List<int>();
			rasterizer.Rasterize(mesh.CellPolygon(c), px.Add);
			return new FlatCellMap(c, px);
		}).ToList();
		var map = new FlatMeshMap(mesh, 0, MeshPropertyTables.DebugAssignMinElevations(mesh, 1f), cells);
		var output = Enumerable.Repeat(-1f, grid.CellCount).ToArray();
		// Cell 1 stands at its minimum elevation, so it is dry and left unpainted.
		var clip = new MeshClip { CellWaterSurfaces = Enumerable.Range(0, mesh.CellCount).Select(c => c == 1 ? 1f : 2f).ToArray() };

		map.ComputeCellValuesFlat(new float[] { 3, 7 }.Concat(new float[mesh.CellCount]).ToArray(), output, clip, new RenderOptions());

		Assert.Equal(3, output[grid.CellIndex(new Point(4.5, 5.5))]);
		Assert.Equal(-1, output[grid.CellIndex(new Point(14.5, 5.5))]);
		Assert.Equal(100, output.Count(v => v == 3));
	}

	[Fact]
	public void SlopingMeshMapPaintsFacePointValuesThroughTheStencil()
	{
		var mesh = Grid(2, 1);
		var fpValues = mesh.FacePoints.Select(fp => (float)(fp.Point.X + 2 * fp.Point.Y)).ToArray();
		// Pixel 0 takes all of the first facepoint's weight, pixel 1 all of the first face's.
		var weights = new float[16];
		weights[0] = 1;
		weights[8 + 4] = 1;
		var cell = new SlopingCellMap(0, new[] { new PointRange(0, 1, 0) }, weights);
		var map = new SlopingMeshMap(mesh, 0, MeshPropertyTables.DebugAssignMinElevations(mesh, 0f), new List<SlopingCellMap> { cell });
		var output = new float[2];

		map.ComputeFromFacepointValues(fpValues, output, MeshClip.Empty, new RenderOptions());

		int face0 = mesh.Cells[0].Faces[0];
		Point corner = mesh.FacePoints[mesh.Faces[face0].GetFPPrev(0)].Point;
		Point middle = mesh.FaceSegment(face0).Midpoint();
		Assert.Equal(corner.X + 2 * corner.Y, output[0], 4);
		Assert.Equal(middle.X + 2 * middle.Y, output[1], 4);
	}

	[Fact]
	public void FacePerimeterInterpolatesBetweenTableRows()
	{
		// Perimeter 10 at elevation 100 and 20 at 102.
		var table = new PointCollection(new[] { new Point(10, 100), new Point(20, 102) });
		Assert.Equal(10, Mesh.ComputeFacePerimeter(100f, table), 6);
		Assert.Equal(12.5, Mesh.ComputeFacePerimeter(100.5f, table), 6);
	}

	[Fact]
	public void FacePointPlaneFitsUseTheirOwnArcAndEndWhenEveryFaceIsConnected()
	{
		var mesh = Grid(2, 2);
		var hmc = new global::Geospatial.Vectors.HydraulicMeshComputer(mesh);
		hmc.EnsureVelocityComputesReady();
		int centre = mesh.FacePoints.FindIndex(fp => fp.Point.DistanceTo(new Point(10, 10)) < 1e-9);
		Func<int, Point> at = f => mesh.FaceSegment(f).Midpoint();
		var ws = new FaceValues[mesh.FaceCount];
		var dv = new float[mesh.FaceCount];

		// Only the faces above and below the node connect, so the left and right faces split it
		// into two arcs; each plane through its arc's three faces is 0 at the node.
		int up = FaceOn(mesh, 10, 15), down = FaceOn(mesh, 10, 5);
		ws[up].HydraulicConnection = ws[down].HydraulicConnection = HydraulicConnection.Backfill;
		dv[up] = 10;
		Assert.All(hmc.ComputeFacePointDV_FacePerpLeastSquares_Weighted(centre, dv, ws, at), v => Assert.Equal(0, v, 3));

		// With every face connected each fit takes all four faces of the plane z = x.
		foreach (int f in mesh.FacePoints[centre].Faces)
		{
			ws[f].HydraulicConnection = HydraulicConnection.Backfill;
			dv[f] = (float)at(f).X;
		}
		var run = Task.Run(() => hmc.ComputeFacePointDV_FacePerpLeastSquares_Weighted(centre, dv, ws, at));
		Assert.True(run.Wait(TimeSpan.FromSeconds(10)));
		Assert.All(run.Result, v => Assert.Equal(10, v, 3));
	}
}
