' Writes a geometry association's sampled data into an HDF group, checks the geometry for errors,
' and builds a river map under a wait cursor. ProcessPolygonAssociations samples each polygon
' through a ParameterResampler. It writes one array per profile, then a flattened table of class
' values per polygon, and finally the association's own settings into the same group.
' ValidateGeometry rebuilds a RiverMap and copies each feature's errors into the layer's error
' node before redrawing. CreateRiverMapWithWaitCursor wraps the same RiverMap construction for
' interactive callers.
Imports H5Assist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports Utility
Imports Geospatial
Imports Utility.Extensions
Imports Utility.DataTable
Imports Utility.Progress
Imports Utility.Systems
Imports Utility.Systems.Data

Imports RasMapperLib.Utilities
Imports RasMapperLib.Extensions
Imports RasMapperLib.Mapping
Imports Utility.Logging
Imports System.Text
Imports Geospatial.Rasters
Imports Geospatial.Rasters.Classifications
Imports Geospatial.GDALAssist
Imports Geospatial.GDALAssist.Rasters
Imports Utility.Symbols
Imports Geospatial.Features.Collections

Partial Public Class RASGeometry
    Inherits Layer

#Region "Methods"


    ''' <summary>
    ''' Enumerate all zones in the layer
    ''' </summary>
    ''' <param name="hw"></param>
    ''' <param name="hdfBaseGroupName"></param>
    ''' <param name="pgons"></param>
    ''' <param name="association">The geometry association to write.</param>
    ''' <param name="errMessageGenerator">A function that should return an error message.</param>
    ''' <returns></returns>
    Public Shared Function ProcessPolygonAssociations(hw As H5Writer,
                                                      hdfBaseGroupName As String,
                                                      pgons As List(Of Polygon),
                                                      association As GeometryAssociation,
                                                      resampler As ParameterResampler,
                                                      errMessageGenerator As Func(Of Integer, String),
                                                      reporter As ProgressReporter) As Boolean

        ' A missing association or association layer means there is nothing to write, so it counts
        ' as success rather than failure.
        If association Is Nothing Then
            Return True
        End If

        Dim classLayer As Layer = association.Layer

        If classLayer Is Nothing Then
            Return True
        End If

        ' Missing source files or a resampler that failed to load abort with False before any HDF
        ' group is created.
        If Not classLayer.AllSourceFilesExist() Then
            reporter.ReportError($"Associated layer missing necessary files: {association.AbsoluteFilename}")
            Return False
        End If

        If resampler Is Nothing Then
            reporter.ReportError($"Could not load data for associated layer {classLayer.SourceFilename.InDoubleQuotes}. {association.AssociationName} parameters not written.")
            Return False
        End If

        ' Every dataset below, and the association's own saved settings, goes under this group,
        ' which is named after the association.
        Dim gardenGroupName As String = $"{hdfBaseGroupName}/{association.AssociationName}"
        hw.CreateGroup(gardenGroupName)

        ' The jagged array is indexed by profile and then by polygon, so each profile later
        ' becomes one array of length pgons.Count, in polygon order.
        Dim paramVals()() As Single = New Single(resampler.ProfileCount - 1)() {}

        For i = 0 To resampler.ProfileCount - 1
            paramVals(i) = New Single(pgons.Count - 1) {}
        Next

        ' Holds one dictionary per polygon that maps a class ID to the value the resampler reports
        ' for it; these values are written as fractions.
        Dim classValCounts(pgons.Count - 1) As Dictionary(Of Integer, Single)

        For z = 0 To pgons.Count - 1

            Dim pgon As Polygon = pgons(z)
            Dim curValCounts As Dictionary(Of Integer, Single) = Nothing
            Dim zoneVals() As Single = Nothing

            ' SamplePolygon fills both the class dictionary and one value per profile. On failure
            ' the error text is built from the polygon index, and the method returns False,
            ' leaving the group created above without these arrays.
            If Not resampler.SamplePolygon(Converter.Convert(pgon), 10000, curValCounts, zoneVals) Then
                reporter.ReportError(errMessageGenerator(z))
                Return False
            End If

            ' zoneVals must hold at least ProfileCount entries, one per profile.
            For i = 0 To resampler.ProfileCount - 1
                paramVals(i)(z) = zoneVals(i)
            Next
            classValCounts(z) = curValCounts

        Next

        ' Each profile name becomes a dataset path inside the association group.
        For i = 0 To resampler.ProfileCount - 1
            Dim curName As String = resampler.ProfileNames(i)
            Dim ar() As Single = paramVals(i)
            hw.WriteArray(gardenGroupName & "/" & curName, ar)
        Next

        ' Row z stores the start offset and entry count of polygon z within the flattened ID and
        ' fraction lists. For example, a polygon with 2 classes followed by one with 3 gives rows
        ' (0,2) and (2,3), and lists of length 5.
        Dim classInfo(pgons.Count - 1, 1) As Integer
        Dim classValIDs As New List(Of Integer)
        Dim classValFractions As New List(Of Single)
        Dim curIndex As Integer = 0
        For z = 0 To pgons.Count - 1
            Dim curValCounts As Dictionary(Of Integer, Single) = classValCounts(z)
            classInfo(z, 0) = curIndex
            classInfo(z, 1) = curValCounts.Count
            curIndex += curValCounts.Count
            For Each kvp As KeyValuePair(Of Integer, Single) In curValCounts
                classValIDs.Add(kvp.Key)
                classValFractions.Add(kvp.Value)
            Next
        Next

        hw.WriteArray(gardenGroupName & "/Classification Info", classInfo)
        hw.WriteArray(gardenGroupName & "/Classification Value IDs", classValIDs.ToArray())
        hw.WriteArray(gardenGroupName & "/Classification Value Fractions", classValFractions.ToArray())

        ' The association writes its own metadata after the data arrays, into the same group.
        association.SaveAssociation(hw, gardenGroupName)

        Return True

    End Function

    ''' <summary>
    ''' Clears the old errors and rebuilds the river map with spatial intersection data. Each river
    ''' reach, junction, cross section, bankline, flow path, storage area and stationing item that
    ''' has errors is then recorded against its layer and ID.
    ''' </summary>
    Public Sub ValidateGeometry(forceShowErrors As Boolean)
        Me.Errors.ClearErrors()
        Dim riverMap As RiverMap = Me.CreateRiverMap(True)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        For Each riv In riverMap.Rivers
            For Each reach In riv.Reaches
                If reach.Errors.Count > 0 Then
                    Me.Errors.AddError(New GeometryErrorCollection(Me.River, reach.ID, reach.Errors))
                End If
            Next
        Next
        For Each junc In riverMap.Junctions
            If junc.Errors.Count > 0 Then
                Me.Errors.AddError(New GeometryErrorCollection(Me.Junctions, junc.ID, junc.Errors))
            End If
        Next
        For Each crossSection In riverMap.CrossSections
            If crossSection.Errors.Count > 0 Then
                Me.Errors.AddError(New GeometryErrorCollection(Me.XS, crossSection.ID, crossSection.Errors))
            End If
        Next
        For Each bl In riverMap.Banklines
            If bl.Errors.Count > 0 Then
                Me.Errors.AddError(New GeometryErrorCollection(Me.BankLines, bl.ID, bl.Errors))
            End If
        Next
        For Each fpl In riverMap.FlowPathLines
            If fpl.Errors.Count > 0 Then
                Me.Errors.AddError(New GeometryErrorCollection(Me.FlowPathLines, fpl.ID, fpl.Errors))
            End If
        Next
        For Each sa In riverMap.StorageAreas
            If sa.Errors.Count > 0 Then
                Me.Errors.AddError(New GeometryErrorCollection(Me.StorageArea, sa.ID, sa.Errors))
            End If
        Next
        For Each rs In riverMap.RiverStations
            If rs.Errors.Count > 0 Then
                Me.Errors.AddError(New GeometryErrorCollection(Me.RiverStationing, rs.ID, rs.Errors))
            End If
        Next
        ' Intersection errors already form collections, so they are added without wrapping.
        For Each ex As GeometryIntersectionErrorCollection In riverMap.IntersectionErrors
            Me.Errors.AddError(ex)
        Next
        ' This can only switch error display on; it never turns it off when forceShowErrors is
        ' False.
        If forceShowErrors AndAlso Not Me.Errors.Checked Then Me.Errors.Checked = True
        ' The error node is redrawn before the map replot so that the new error set is visible.
        Me.Errors.DrawNode()
        sw.Stop()
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Public Function CreateRiverMapWithWaitCursor(Optional loadSpatialIntersectionData As Boolean = True) As RiverMap
        ' The wait cursor is disposed when the Return leaves the Using block, including when
        ' CreateRiverMap throws.
        Using New WaitCursor(SharedData.RasMapper)
            Return Me.CreateRiverMap(loadSpatialIntersectionData)
        End Using
    End Function

#End Region

End Class
