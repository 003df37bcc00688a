' Loads levee feature layers for a list of tables and merges each kind into one shapefile that is
' added to the map. Initialize must be called first, since Run and Complete write to the display
' it stores. Run walks the tables and turns each table's centerline, floodwall and leveed-area
' file lists into layers. It appends the kept layers to three instance lists, the only state
' passed from Run to Complete. Complete combines each list into a shapefile in the download
' directory, shows it on the map and deletes the per-table files.
Imports System.Drawing
Imports RasMapperLib.Progress
Imports Utility.Progress

Public Class NLDComputable
    Implements IAmComputable

    Private _cw As IDisplayProgress
    Private _tableNames As List(Of String)
    Private _downloadDir As String
    Private _layerNamePrefix As String
    Private _clineLayers As New List(Of PolylineFeatureLayer)
    Private _fwallLayers As New List(Of PolylineFeatureLayer)
    Private _leveeAreaLayers As New List(Of PolygonFeatureLayer)

    Public Sub New(tablenames As List(Of String), downloadDirectory As String, layerNamePrefix As String)
        _tableNames = tablenames
        _downloadDir = downloadDirectory
        _layerNamePrefix = layerNamePrefix
    End Sub

    Public Sub Initialize(cw As IDisplayProgress) Implements IAmComputable.Initialize
        _cw = cw
        _cw.SetHeaderText("Compute Window - Downloading NLD Data")
    End Sub

    Public Sub Run(reporter As ProgressReporter) Implements IAmComputable.Run
        ' A missing reporter becomes ProgressReporter.None so the progress and cancellation calls
        ' below need no null checks.
        If reporter Is Nothing Then reporter = ProgressReporter.None
        Dim downloadedTables As New List(Of String)
        Dim sw As New Stopwatch


        _cw.AddLine("Querying " & _tableNames.Count.ToString & " tables...", )
        _cw.AddBarrier()
        For i = 0 To _tableNames.Count - 1
            ' Progress is the share of tables already started: with 4 tables, index 1 reports
            ' 100*1/4 = 25 before its work begins.
            reporter.ReportProgress(100 * i / _tableNames.Count)
            Dim tableName = _tableNames(i)

            Try

                ' Counts the layers kept for this table; it is reset for each table and
                ' incremented inside the closure below, so "No data found" refers to this table
                ' only.
                Dim cpt As Integer = 0
                ' Tables are numbered from 1 in the label, so the second of 5 shows as "name (2 of
                ' 5)...".
                _cw.StepStart(sw, tableName & " (" & (i + 1).ToString & " of " & _tableNames.Count.ToString & ")...")
                Dim cline() As String = Nothing
                Dim fwall() As String = Nothing
                Dim larea() As String = Nothing

                ' Cancelling returns at once, leaving the step open and skipping the final 100
                ' percent report; layers gathered from earlier tables stay in the lists.
                If reporter.CancelRequested Then
                    Return
                End If

                _cw.StepStop(sw)

                ' A table is used only when all three file lists exist and are nonempty; otherwise
                ' it is logged as an error and skipped.
                If cline Is Nothing OrElse cline.Count = 0 OrElse
                fwall Is Nothing OrElse fwall.Count = 0 OrElse
                larea Is Nothing OrElse larea.Count = 0 Then
                    _cw.AddLine(vbTab & "--Unknown Error--", Color.Red)
                    Continue For
                End If


                'make shapefile layers out of the data

                Dim layerCreate As Func(Of String(), List(Of FeatureLayer)) = Function(filenames As String())
                                                                                  ' A file that fails to load or has no features is
                                                                                  ' deleted; every other layer is named after its
                                                                                  ' file, so "dir\abc.shp" becomes "abc", and is then
                                                                                  ' logged, counted and returned.
                                                                                  Dim layers As New List(Of FeatureLayer)
                                                                                  For Each filename As String In filenames
                                                                                      Dim fn As String = IO.Path.GetFileNameWithoutExtension(filename)
                                                                                      Dim layer As FeatureLayer = ShapefileStorage.LoadFeatureLayerShell(filename)
                                                                                      If layer Is Nothing OrElse layer.FeatureCount = 0 Then
                                                                                          ShapefileStorage.Delete(filename)   'delete empty layer
                                                                                      Else
                                                                                          layer.Name = fn
                                                                                          _cw.AddLine(vbTab & "Table found: " & fn, Color.ForestGreen)
                                                                                          layers.Add(layer)
                                                                                          cpt += 1
                                                                                      End If
                                                                                  Next
                                                                                  Return layers
                                                                              End Function

                ' A layer is kept only if its type matches the category, so centerlines and
                ' floodwalls must load as polylines and leveed areas as polygons; mismatches are
                ' dropped silently but were already counted as found.
                Dim cline2 As List(Of FeatureLayer) = layerCreate(cline)

                For x = 0 To cline2.Count - 1
                    If TypeOf cline2(x) Is PolylineFeatureLayer Then
                        _clineLayers.Add(cline2(x))
                    End If
                Next

                Dim fwall2 As List(Of FeatureLayer) = layerCreate(fwall)
                For x = 0 To fwall2.Count - 1
                    If TypeOf fwall2(x) Is PolylineFeatureLayer Then
                        _fwallLayers.Add(fwall2(x))
                    End If
                Next

                Dim larea2 As List(Of FeatureLayer) = layerCreate(larea)
                For x = 0 To larea2.Count - 1
                    If TypeOf larea2(x) Is PolygonFeatureLayer Then
                        _leveeAreaLayers.Add(larea2(x))
                    End If
                Next

                If cpt = 0 Then _cw.AddLine(vbTab & "No data found.", Color.Red)
            Catch ex As Exception
                ' An exception ends only this table's work; the loop goes on with the next table.
                _cw.AddLine("Error during download:" & vbCr & ex.Message, Color.Red)
            End Try
        Next

        reporter.ReportProgress(100)
    End Sub

    Public Sub Complete() Implements IAmComputable.Complete

        ' Each output path is the download directory, a separator and the prefixed name, so
        ' directory "D" and prefix "P" give "D\P_Centerlines", which CombineSaveLayers ends with
        ' ".shp".
        Dim name As String = _layerNamePrefix & "_Centerlines"
        Dim combineClineLayers As FeatureLayer = CombineSaveLayers(_clineLayers, name, _downloadDir & IO.Path.DirectorySeparatorChar & name)
        ' The combined layer is saved and added to the map even when nothing was gathered, in
        ' which case it holds no features.
        SharedData.RasMapper.MapLayersGroup.Nodes.Add(combineClineLayers)
        combineClineLayers.Checked = True

        ' The per-table files are deleted only after the combined layer has been saved.
        For Each v In _clineLayers
            v.DeleteSourceFiles()
        Next

        name = _layerNamePrefix & "_Floodwalls"
        Dim combineFwallLayers As FeatureLayer = CombineSaveLayers(_fwallLayers, name, _downloadDir & IO.Path.DirectorySeparatorChar & name)
        SharedData.RasMapper.MapLayersGroup.Nodes.Add(combineFwallLayers)
        combineFwallLayers.Checked = True
        For Each v In _fwallLayers
            v.DeleteSourceFiles()
        Next

        name = _layerNamePrefix & "_LeveedAreas"
        Dim combineLeveedAreaLayers As FeatureLayer = CombineSaveLayers(_leveeAreaLayers, name, _downloadDir & IO.Path.DirectorySeparatorChar & name)
        SharedData.RasMapper.MapLayersGroup.Nodes.Add(combineLeveedAreaLayers)
        combineLeveedAreaLayers.Checked = True
        For Each v In _leveeAreaLayers
            v.DeleteSourceFiles()
        Next

        _cw.AddBarrier()
        _cw.AddLine("NLD Download complete.", Color.ForestGreen)
        ' Replotting comes last, once all three layers are on the map.
        SharedData.RASMapperReplot(Nothing)

    End Sub

    ''' <summary>
    ''' The element type of the list picks this overload or the polygon one, and each creates an
    ''' empty layer of the matching kind for the generic method to fill and save.
    ''' </summary>
    Private Function CombineSaveLayers(inputLayers As List(Of PolylineFeatureLayer), layerName As String, outputFilenamePrefix As String) As PolylineFeatureLayer
        Dim combined As New PolylineFeatureLayer(layerName)
        Return CombineSaveLayers(combined, inputLayers, outputFilenamePrefix)
    End Function

    Private Function CombineSaveLayers(inputLayers As List(Of PolygonFeatureLayer), layerName As String, outputFilenamePrefix As String) As PolygonFeatureLayer
        Dim combined As New PolygonFeatureLayer(layerName)
        Return CombineSaveLayers(combined, inputLayers, outputFilenamePrefix)
    End Function

    ''' <summary>
    ''' combines the information from a list of layers and saves it to a shapefile
    ''' </summary>
    ''' <param name="combined"></param>
    ''' <param name="inputLayers"></param>
    ''' <param name="outputFilenamePrefix">just the file name without extension for all shapefile components to be saved as</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CombineSaveLayers(Of T As FeatureLayer)(combined As T, inputLayers As List(Of T), outputFilenamePrefix As String) As T


        ' Features and attributes of each input are appended in list order to the one combined
        ' layer.
        For Each layer As FeatureLayer In inputLayers
            combined.CopyFeaturesAndAttributes(layer)
        Next

        ' The extension is appended, so a dot in the last path segment is kept. For example,
        ' "a.b_Floodwalls" becomes "a.b_Floodwalls.shp".
        Dim fn As String = outputFilenamePrefix & ".shp"
        combined.SourceFilename = fn

        ' Save runs only after SourceFilename is set, so the file is written to the path built
        ' above.
        combined.Save()

        Return combined
    End Function

End Class
