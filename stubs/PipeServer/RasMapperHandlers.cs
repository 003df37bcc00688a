// Replacement for the server program that is not in the tree (PipeServer.exe): the commands answered by
// RasMapperLib (meshing, streaming geometry and results, loading a rasmap, importing met rasters).
using Geospatial.GDALAssist;
using RasMapperLib;
using Utility.Extensions;
using Utility.Systems;

namespace PipeServer;

public static partial class Program
{
	static partial void AddRasMapperHandlers(Dictionary<string, Action<BinaryReader, BinaryWriter>> handlers)
	{
		handlers[Pipe.PipeCommands.GenerateMesh] = GenerateMesh;
		handlers[Pipe.PipeCommands.StartRASMapper] = Mapper;
		handlers[Pipe.PipeCommands.StreamGeometry] = StreamGeometry;
		handlers[Pipe.PipeCommands.StreamResult] = StreamResult;
		handlers[Pipe.PipeCommands.ImportMetRasterData] = ImportMetRasterData;
	}

	/// <summary>Reads MeshInputs in the order GenerateMesh.Compute writes them, meshes them with
	/// RasMapperCom.Get2DFlowArea and writes MeshOutputs in the order it reads them.</summary>
	static void GenerateMesh(BinaryReader br, BinaryWriter bw)
	{
		string geomFilename = Pipe.ReadString(br), geomTitle = Pipe.ReadString(br);
		string meshName = Pipe.ReadString(br), meshDate = Pipe.ReadString(br);
		int progX = br.ReadInt32(), progY = br.ReadInt32();
		bool si = br.ReadInt32() != 0;
		double[] perimX = Pipe.ReadArray<double>(br), perimY = Pipe.ReadArray<double>(br);
		int[] breakStart = Pipe.ReadArray<int>(br);
		double[] breakX = Pipe.ReadArray<double>(br), breakY = Pipe.ReadArray<double>(br);
		int cellCount = br.ReadInt32(), perimCount = perimX.Length;
		double[] cellX = Pipe.ReadArray<double>(br), cellY = Pipe.ReadArray<double>(br);

		int[] cellFacesCount = null, cellFacesStart = null, cellFaces = null, fpA = null, fpB = null, cellA = null, cellB = null;
		int[] internalStart = null, internalCount = null, badPoints = null;
		double[] fpX = null, fpY = null, internalX = null, internalY = null;
		bool[] fpIsPerim = null, faceIsPerim = null;
		int fpCount = 0, faceCount = 0, cellMaxIndex = 0, status = 0, badCount = 0;
		float maxSize = 0, minSize = 0, avgSize = 0;
		string message = "";
		RasMapperCom.Get2DFlowArea(progX, progY, geomFilename, geomTitle, meshName, meshDate, ref si, ref perimCount, ref perimX, ref perimY,
			ref breakStart, ref breakX, ref breakY, ref cellCount, ref cellX, ref cellY, ref cellFacesCount, ref cellFacesStart, ref cellFaces,
			ref fpCount, ref fpX, ref fpY, ref fpIsPerim, ref faceCount, ref fpA, ref fpB, ref cellA, ref cellB, ref faceIsPerim,
			ref internalStart, ref internalCount, ref internalX, ref internalY, ref cellMaxIndex, ref maxSize, ref minSize, ref avgSize,
			ref status, ref badCount, ref badPoints, ref message);

		Pipe.WriteArray(bw, cellFacesCount);
		Pipe.WriteArray(bw, cellFacesStart);
		Pipe.WriteArray(bw, cellFaces);
		Pipe.WriteArray(bw, fpX);
		Pipe.WriteArray(bw, fpY);
		Pipe.WriteArrayBool(bw, fpIsPerim);
		Pipe.WriteArray(bw, fpA);
		Pipe.WriteArray(bw, fpB);
		Pipe.WriteArray(bw, cellA);
		Pipe.WriteArray(bw, cellB);
		Pipe.WriteArray(bw, faceIsPerim);
		Pipe.WriteArray(bw, internalStart);
		Pipe.WriteArray(bw, internalCount);
		Pipe.WriteArray(bw, internalX);
		Pipe.WriteArray(bw, internalY);
		bw.Write(cellMaxIndex);
		bw.Write(maxSize);
		bw.Write(minSize);
		bw.Write(avgSize);
		bw.Write(status);
		Pipe.WriteString(bw, message ?? "");
		bw.Write(badCount);
		if (badCount != 0)
			Pipe.WriteArray(bw, badPoints);
	}

	/// <summary>The rasmap file and its XML; nothing is written back. The map window is not rebuilt:
	/// the project is loaded and what it holds is printed.</summary>
	static void Mapper(BinaryReader br, BinaryWriter bw)
	{
		string rasmapFile = Pipe.ReadString(br), xml = Pipe.ReadString(br);
		RasMapperCom.LoadRasMap(rasmapFile, xml);
		Console.WriteLine("Loaded " + rasmapFile);
	}

	/// <summary>Each request is a geometry file name, answered with RASGeometry.StreamOut, until the
	/// client closes the pipe.</summary>
	static void StreamGeometry(BinaryReader br, BinaryWriter bw)
	{
		while (true)
		{
			var geometry = new RASGeometry(Pipe.ReadString(br));
			geometry.LoadAll();
			geometry.StreamOut(bw);
			bw.Flush();
		}
	}

	/// <summary>Each request is a result file name, answered with RASResults.StreamOut, until the
	/// client closes the pipe.</summary>
	static void StreamResult(BinaryReader br, BinaryWriter bw)
	{
		while (true)
		{
			new RASResults(br.ReadStringA()).StreamOut(bw);
			bw.Flush();
		}
	}

	/// <summary>Reads MetImporterInputs in the order ImportMetData.Compute writes them, keeps the files
	/// RasMapperCom.ImportRasterFilesAndSubDataSets accepts, writes their bands (or those of the chosen
	/// sub-dataset) as rows of the output dataset, and answers with a success flag and a summary.</summary>
	static void ImportMetRasterData(BinaryReader br, BinaryWriter bw)
	{
		string outputFilename = Pipe.ReadString(br), outputDataset = Pipe.ReadString(br), variable = Pipe.ReadString(br);
		string[] candidates = Pipe.ReadStringArray(br);
		string subDatasetName = Pipe.ReadString(br), title = Pipe.ReadString(br);
		try
		{
			// This program is the host, so it sets GDAL up before the importer opens any raster.
			GDALSetup.InitializeMultiplatform();
			int fileCount = 0, subCount = 0;
			string[] files = null, subDatasets = null;
			bool baseDatasetsExist = false;
			new RasMapperCom().ImportRasterFilesAndSubDataSets(ref candidates, ref fileCount, ref files, ref baseDatasetsExist, ref subCount, ref subDatasets,
				Utility.Progress.ProgressReporter.None());
			if (fileCount == 0)
				throw new Exception("None of the " + candidates.Length + " files is a raster that can be imported.");
			if (string.IsNullOrEmpty(outputDataset))
				outputDataset = RASEventConditions.GetImportedMetRasterDatasetName(variable);

			var rows = new List<float[]>();
			foreach (string file in files)
			{
				string source = file;
				if (!string.IsNullOrEmpty(subDatasetName))
					source = GDALRaster.GetSubDatasets(file).Keys.FirstOrDefault(k => k.Split(':').Last().Equals(subDatasetName, StringComparison.CurrentCultureIgnoreCase)) ?? file;
				using var raster = new GDALRaster(source);
				for (int band = 1; band <= raster.GetBandCount(); band++)
				{
					float[] values = null;
					raster.ReadBand(band, ref values);
					rows.Add(values);
				}
			}
			var data = new float[rows.Count, rows[0].Length];
			for (int i = 0; i < rows.Count; i++)
				Buffer.BlockCopy(rows[i], 0, data, i * rows[0].Length * sizeof(float), rows[0].Length * sizeof(float));
			using (var h5 = new H5Assist.VB.H5Writer(outputFilename))
			{
				h5.WriteArray(outputDataset, data);
				h5.WriteAttribute(outputDataset, "Title", title ?? "");
				h5.WriteAttribute(outputDataset, "Variable", variable ?? "");
			}
			bw.Write(true);
			bw.Write("Imported " + rows.Count + " rasters of " + variable + " from " + fileCount + " files into " + outputDataset + ".");
		}
		catch (Exception ex)
		{
			bw.Write(false);
			bw.Write(ex.Message);
		}
	}
}
