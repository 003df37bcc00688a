' Builds a 2D mesh from a perimeter shapefile and stores it in an existing geometry file.
' ExecuteWith fills the settings from key/value arguments through ParseImportArgs. Both entry
' points then require ValidateArguments to pass before ExecuteInternal seeds cell centres inside
' the perimeter, meshes them, and writes the new perimeter and 2D flow area rows. Only ExecuteWith
' catches and reports failures; through Execute they reach the caller.
Imports System.Xml.Linq
Imports Utility.Extensions
Imports Utility.Progress

Namespace Scripting
Public Class GenerateMeshCommand
    Inherits Command

    'Imports Perimeter shapefiles to generate a mesh and association .hdf file from
    Public Const sPerimeterShpfile As String = "PerimeterFilename"
    ''' <summary>
    ''' These keys, together with sPerimeterShpfile, are matched by ParseImportArgs and quoted in
    ''' validation errors.
    ''' </summary>
    Public Const sGeometryFile As String = "GeometryFilename"
    Public Const sCellSize As String = "CellSize"
    Public Const sName As String = "Name"

    Public Property PerimeterFilename As String
    Public Property GeometryFilename As String
    Public Property CellSize As Single
    Public Property MeshName As String

    Private _CommandName As String = "GenerateMesh"

    Public Overrides ReadOnly Property CommandName As String
        Get
            Return _CommandName
        End Get
    End Property

    Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then prog = ProgressReporter.None

        If ValidateArguments(prog) Then ExecuteInternal(prog)
    End Sub

    Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then prog = ProgressReporter.None

        ParseImportArgs(kvpArgs)

        If ValidateArguments(prog) Then
            Try
                ExecuteInternal(prog)
            Catch ex As Exception
                prog.ReportError(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Meshes the first polygon of the perimeter shapefile with cell centres on a regular grid of
    ''' CellSize and saves the mesh in the geometry file as the 2D flow area MeshName.
    ''' </summary>
    Private Function ExecuteInternal(ByVal prog As ProgressReporter) As Boolean
        ' Only the first polygon in the shapefile is meshed.
        Dim perim As Polygon = New PolygonFeatureLayer(MeshName, PerimeterFilename).Polygon(0)
        Dim cells As New PointMs()
        ' Centres start half a cell in from the bounding-box minimum and step by CellSize up to
        ' the maximum, and only points inside the polygon are kept. Example: MinX 0, MaxX 100 and
        ' CellSize 20 give x = 10, 30, 50, 70, 90.
        For x = perim.MinX + CellSize / 2 To perim.MaxX Step CellSize
            For y = perim.MinY + CellSize / 2 To perim.MaxY Step CellSize
                If perim.Contains(x, y) Then cells.Add(New PointM(x, y))
            Next
        Next
        Dim m As New MeshFV2D(perim, cells, Nothing, prog)
        ' An incomplete mesh stops here, before the geometry file is opened, so nothing is written
        ' for a failed mesh.
        If m.MeshCompletionState <> Mesh.MeshStatus.Complete Then Throw New Exception("Mesh " + MeshName.InSingleQuotes + " could not be completed: " + m.MeshCompletionState.ToString())
        ' The perimeter row is shared with the 2D flow area layer, which then holds the mesh and writes it.
        Dim geo As New RASGeometry(GeometryFilename)
        ' The count is read before AddFeature and is then used as the new perimeter's id, so the
        ' perimeter row and the 2D flow area row share this id.
        Dim fid = geo.MeshPerimeters.FeatureCount()
        geo.MeshPerimeters.AddFeature(perim)
        geo.MeshPerimeters.SetFeatureName(fid, MeshName)
        geo.MeshPerimeters.SetCellSize(fid, CellSize)
        geo.D2FlowArea.SetFeature(fid, m)
        geo.D2FlowArea.SetMeshUpToDate(fid, True)
        ' Both layers are saved inside one suppressor scope. The Using block disposes the
        ' suppressor after the saves, even if one of them throws.
        Using New MultiLayerReloadSuppressor(New List(Of FeatureLayer) From {geo.D2FlowArea, geo.MeshPerimeters})
            geo.D2FlowArea.Save()
            geo.MeshPerimeters.Save()
        End Using
        Return True
    End Function

    Protected Overrides Sub XMLSaveTags(ele As XElement)
        Throw New NotImplementedException()
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        Throw New NotImplementedException()
    End Sub

    Private Sub ParseImportArgs(ByVal kvpArgs As Dictionary(Of String, String))

        ' Unrecognised keys are ignored, and a repeated key keeps its last value.
        For Each item In kvpArgs
            If item.Key.RoughlyEquals(sGeometryFile) Then
                GeometryFilename = item.Value
            ElseIf item.Key.RoughlyEquals(sPerimeterShpfile) Then
                PerimeterFilename = item.Value
            ElseIf item.Key.RoughlyEquals(sCellSize) Then
                ' Single.TryParse sets its output to 0 when parsing fails, so text such as abc
                ' gives CellSize 0, which ValidateArguments rejects.
                Dim cSize As Single = CellSize
                Single.TryParse(item.Value, cSize)
                CellSize = cSize
            ElseIf item.Key.RoughlyEquals(sName) Then
                MeshName = item.Value
            End If
        Next

    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure, which is reported as an error. The order
    ''' is: perimeter given and present, geometry given and present, cell size positive and not NaN,
    ''' and name given.
    ''' </summary>
    Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None

        If String.IsNullOrEmpty(PerimeterFilename) Then
            prog.ReportError(sPerimeterShpfile.InSingleQuotes + " not defined.")
            Return False
        End If
        If Not IO.File.Exists(PerimeterFilename) Then
            prog.ReportError(PerimeterFilename.InSingleQuotes + " does not exist.")
            Return False
        End If

        If String.IsNullOrEmpty(GeometryFilename) Then
            prog.ReportError(sGeometryFile.InSingleQuotes + " not defined.")
            Return False
        End If
        If Not IO.File.Exists(GeometryFilename) Then
            prog.ReportError(GeometryFilename.InSingleQuotes + " does not exist - please create one with the 'CreateGeometry' command.")
            Return False

        End If

        ' NaN fails every comparison, so it needs its own test alongside the <= 0 check.
        If CellSize <= 0 OrElse Single.IsNaN(CellSize) Then
            prog.ReportError("Inappropriate Cell Size: " + CellSize.ToString())
            Return False

        End If

        If String.IsNullOrEmpty(MeshName) Then
            prog.ReportError(sName.InSingleQuotes + " not provided.")
            Return False
        End If

        Return True
    End Function

End Class
End Namespace
