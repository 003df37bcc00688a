''' <summary>
''' Builds an elevation–volume table for a polygon from a terrain layer the first time GetTable is
''' called, then returns the cached table. Without a terrain layer, GetTable returns Nothing.
''' </summary>
Public Class TerrainQueryVolumeElevationInfo
    Implements IVolumeElevationInfo
    Dim _trLayer As TerrainLayer
    Dim _polygon As Polygon
    Dim _table As Point2DCollection
    Dim _tol As Double

    Public Sub New(ByVal polygon As Polygon, ByVal tlayer As TerrainLayer, Optional filterTolerance As Double = 0.01)
        _polygon = polygon
        _trLayer = tlayer
        _tol = filterTolerance
    End Sub

    Public Function GetTable() As Point2DCollection Implements IVolumeElevationInfo.GetTable
        ComputeTableIfNecessary()
        Return _table
    End Function

    Private Sub ComputeTableIfNecessary()
        Dim toAreaUnits As Double = 1000
        ' The area conversion factor depends on the current unit system and is passed straight to
        ' the terrain computation.
        If SharedData.UnitsSystem = SharedData.sUSCustomaryUnits Then toAreaUnits = 43560
        ' Only a computed table is cached; if it is still Nothing, the next call tries again.
        If _table Is Nothing AndAlso _trLayer IsNot Nothing Then
            _table = _trLayer.ComputeElevationVolumeTable(_polygon, _tol, toAreaUnits, 65536)
        End If
    End Sub
End Class
