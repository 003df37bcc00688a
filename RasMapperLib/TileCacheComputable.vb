' Gathers the settings for building a results or terrain tile cache and supplies the entry point
' that starts a cache build. The options structure accepts desired profiles as names, as indexes
' or as prepared pairs. The first two forms are normalized into (name, index) pairs before a
' shared initializer fills in the naming fields and creates the output folder. TileCacheComputable
' is created through its static Compute overloads, holding either a results map or a terrain
' layer, and its Run step reports progress for the named dataset.
Imports System.IO
Imports RasMapperLib.Render
Imports Geospatial.Core
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Structure TileCacheComputeOptions

	Public DatasetIdentifier As String
	Public MaxZoom As Integer
	Public Filename As String
	Public ProjectName As String
	Public PlanName As String
	Public MapTypeName As String

	Public LegendValuesCSV As String
	Public LegendColorsCSV As String

	''' <summary>
	''' Each entry pairs a profile name with an index. The sentinels are -1 for "None",
	''' Integer.MaxValue for "Max" and Integer.MinValue for "Min".
	''' </summary>
	Public DesiredProfiles As List(Of Tuple(Of String, Integer))

	Public Sub New(map As RASResultsMap, outputFilename As String, maxZoom As Integer, tableIdentifier As String, desiredProfiles As List(Of Tuple(Of String, Integer)))
		ConstructInternal(map, outputFilename, maxZoom, tableIdentifier, desiredProfiles)
	End Sub

	Public Sub New(map As RASResultsMap, outputFilename As String, maxZoom As Integer, tableIdentifier As String, desiredProfiles As List(Of String))
		Dim res As RASResults = map.Results

		Dim dp As List(Of Tuple(Of String, Integer)) = New List(Of Tuple(Of String, Integer))
		For Each p In desiredProfiles
			If p = "None" Then
				dp.Add(New Tuple(Of String, Integer)(p, -1))
			ElseIf p = "Max" Then
				dp.Add(New Tuple(Of String, Integer)(p, Integer.MaxValue))
			ElseIf p = "Min" Then
				dp.Add(New Tuple(Of String, Integer)(p, Integer.MinValue))
			Else
				' Array.IndexOf returns -1 when the name is not in ProfileNames.
				dp.Add(New Tuple(Of String, Integer)(p, Array.IndexOf(res.ProfileNames, p)))
			End If
		Next

		ConstructInternal(map, outputFilename, maxZoom, tableIdentifier, dp)
	End Sub

	''' <summary>
	''' Integers other than the three sentinels are used directly as indexes into ProfileNames, so
	''' they must lie within its bounds or the lookup throws.
	''' </summary>
	Public Sub New(map As RASResultsMap, outputFilename As String, maxZoom As Integer, tableIdentifier As String, desiredProfiles As List(Of Integer))
		Dim res As RASResults = map.Results

		Dim dp As List(Of Tuple(Of String, Integer)) = New List(Of Tuple(Of String, Integer))
		For Each p In desiredProfiles
			If p = -1 Then
				dp.Add(New Tuple(Of String, Integer)("None", p))
			ElseIf p = Integer.MaxValue Then
				dp.Add(New Tuple(Of String, Integer)("Max", p))
			ElseIf p = Integer.MinValue Then
				dp.Add(New Tuple(Of String, Integer)("Min", p))
			Else
				dp.Add(New Tuple(Of String, Integer)(res.ProfileNames(p), p))
			End If
		Next

		ConstructInternal(map, outputFilename, maxZoom, tableIdentifier, dp)
	End Sub

	''' <summary>
	''' Both public constructors that take names or indexes end here, so every instance gets the
	''' same derived names and an existing output directory. LegendValuesCSV and LegendColorsCSV are
	''' not set here.
	''' </summary>
	Private Sub ConstructInternal(map As RASResultsMap, outputFilename As String, maxZoom As Integer, tableIdentifier As String, desiredProfiles As List(Of Tuple(Of String, Integer)))
		' Two extensions are stripped, so a source named "Proj.p01.hdf" gives "Proj".
		Me.ProjectName = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(map.Results.SourceFilename))
		Me.PlanName = map.Results.PlanAttributes.PlanShortID
		Me.MapTypeName = map.MapType.DefaultLayerName
		Me.Filename = outputFilename
		Me.DatasetIdentifier = tableIdentifier

		' Creating the folder here, at option construction, means the output path is ready before
		' any cache is computed.
		Dim basePath As String = Path.GetDirectoryName(outputFilename)
		If Not Directory.Exists(basePath) Then
			Directory.CreateDirectory(basePath)
		End If

		Me.MaxZoom = maxZoom

		Me.DesiredProfiles = desiredProfiles
	End Sub

End Structure

<ComVisible(False)>
Public Class TileCacheComputable

	Private ReadOnly _map As RASResultsMap
	Private ReadOnly _terrain As TerrainLayer
	Private ReadOnly _cacheOptions As TileCacheComputeOptions

	''' <summary>
	''' Builds for a results map, leaving the terrain reference empty. A missing reporter is
	''' replaced by ProgressReporter.None so later calls need no null checks.
	''' </summary>
	Public Shared Sub Compute(map As RASResultsMap, cacheOptions As TileCacheComputeOptions, Optional reporter As Utility.Progress.ProgressReporter = Nothing)
		If reporter Is Nothing Then reporter = Utility.Progress.ProgressReporter.None
		Dim gen As New TileCacheComputable(map, cacheOptions)
		gen.Run(reporter)
	End Sub

	''' <summary>
	''' Terrain counterpart of the map overload; the map reference stays Nothing.
	''' </summary>
	Public Shared Sub Compute(terrain As TerrainLayer, cacheOptions As TileCacheComputeOptions, Optional reporter As Utility.Progress.ProgressReporter = Nothing)
		If reporter Is Nothing Then reporter = Utility.Progress.ProgressReporter.None
		Dim gen As New TileCacheComputable(terrain, cacheOptions)
		gen.Run(reporter)
	End Sub

	Private Sub New(map As RASResultsMap, cacheOptions As TileCacheComputeOptions)
		_cacheOptions = cacheOptions
		_map = map
		_terrain = Nothing
	End Sub

	Private Sub New(terrain As TerrainLayer, cacheOptions As TileCacheComputeOptions)
		_cacheOptions = cacheOptions
		_terrain = terrain
		_map = Nothing
	End Sub

	Private Sub Run(reporter As Utility.Progress.ProgressReporter)
		If reporter Is Nothing Then reporter = Utility.Progress.ProgressReporter.None

		' Reports which dataset the cache is being created for.
		reporter.ReportMessage("Creating RAS Tile Cache '" & _cacheOptions.DatasetIdentifier & "'")
	End Sub

End Class
