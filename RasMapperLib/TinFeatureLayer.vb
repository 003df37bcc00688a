' Holds TIN features and fills read-only point, triangle and area columns from each TIN's
' geometry. It also builds a histogram of the Z or M surface across all TINs. A spatial index of
' TIN perimeter edges is built on first request and dropped whenever a feature changes, so the
' next request rebuilds it from the current TINs.
Imports Geospatial.Vectors
Imports Geospatial.Extensions
Imports Geospatial

Public Class TinFeatureLayer
    Inherits FeatureLayer
    Private Const sArea As String = "Area"
    Private Const sPointCount As String = "Points"
    Private Const sTriangleCount As String = "Triangles"

    Private _spatialIndexTinPerimeters As SpatialIndex(Of Tuple(Of Integer, Integer, Integer))

    Private _bitmapRaster As RasterM
    Private _currentValues As Single()

    Public Sub New()
        MyBase.New("TIN Layer")
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(ByVal name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' The three columns are grayed out because ResetFeatureAttributes recomputes them from the
        ' geometry.
        AddAttributeColumn(sPointCount, GetType(Integer), _featureColumnGroup, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sTriangleCount, GetType(Integer), _featureColumnGroup, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sArea, GetType(Double), _featureColumnGroup, DataColumnViewState.GrayedOut)
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim poList = MyBase.GetStaticPlotOptions()
        poList.AddRange(RasMapperLib.Tin.GetAvailablePlotOptions(SharedData.DebugMode))
        Return poList
    End Function

    Public Function Tin(ByVal fid As Integer) As Tin
        ' CType throws InvalidCastException if the feature at fid is not a Tin.
        Return CType(Feature(fid), Tin)
    End Function

    ''' <summary>
    ''' Works in two passes. The first finds the range of the chosen surface, M when "TIN Plot M
    ''' Surface" is selected and Z otherwise, skipping TINs that lack it. The second adds each TIN's
    ''' statistics for that surface.
    ''' </summary>
    Public Function SurfaceHistogram() As Histogram
        If FeatureTable.Rows.Count = 0 Then
            Return Nothing
        End If

        Dim max = [Double].MinValue
        Dim min = [Double].MaxValue
        For Each poly As Tin In Tins()
            If (SelectedPlotOptions("TIN Plot M Surface")) Then
                If (poly.HasM) Then
                    If (poly.MaxM > max) Then
                        max = poly.MaxM
                    End If
                    If (poly.MinM < min) Then
                        min = poly.MinM

                    End If
                End If
            Else
                If (poly.HasZ) Then
                    If (poly.MaxZ > max) Then
                        max = poly.MaxZ
                    End If
                    If (poly.MinZ < min) Then
                        min = poly.MinZ
                    End If
                End If
            End If
        Next

        ' This check covers both a flat range and the case where no TIN carries the surface, which
        ' leaves min at Double.MaxValue and max at Double.MinValue. Example: two TINs whose Z both
        ' span 5 to 5 give min = max = 5, so no histogram is returned.
        If (min >= max) Then
            Return Nothing
        End If

        Dim hist As Histogram = New Histogram(min, max)
        For Each tinItem In Tins()
            If (SelectedPlotOptions("TIN Plot M Surface")) Then
                hist.AddSurfaceStatistics(tinItem.SurfaceStatisticsM)
            Else
                hist.AddSurfaceStatistics(tinItem.SurfaceStatisticsZ)
            End If
        Next

        Return hist
    End Function

    Private Function EnsureTinPerimeterSpatialIndex() As SpatialIndex(Of Tuple(Of Integer, Integer, Integer))
        If _spatialIndexTinPerimeters Is Nothing Then
            ' Built from all current TINs at once; it stays cached until OnFeatureChanged clears
            ' it.
            _spatialIndexTinPerimeters = SpatialIndex.GetPerimeterEdgeSpatialIndex(Tins().ToList())
        End If
        Return _spatialIndexTinPerimeters
    End Function

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        ' Any feature change invalidates the cached perimeter index.
        _spatialIndexTinPerimeters = Nothing
    End Sub

    Public Function GetTinPerimeterSpatialIndex() As SpatialIndex(Of Tuple(Of Integer, Integer, Integer))
        Return EnsureTinPerimeterSpatialIndex()
    End Function

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return {GetType(RasMapperLib.Tin)}.ToList()
    End Function

    Protected Overrides Sub ResetFeatureAttributes(fid As Integer)
        ' These column names match those added in LoadDefaultAttributeColumns.
        FeatureRow(fid)(sArea) = Tin(fid).Area
        FeatureRow(fid)(sPointCount) = Tin(fid).Count
        FeatureRow(fid)(sTriangleCount) = Tin(fid).TriangleCount()
    End Sub

    Public Iterator Function Tins() As IEnumerable(Of RasMapperLib.Tin)
        ' Only features of type Tin are yielded; any others in the table are skipped.
        For Each t In FeaturesOfType(Of RasMapperLib.Tin)()
            Yield t
        Next
    End Function
End Class
