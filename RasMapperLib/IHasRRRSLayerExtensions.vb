' Reads and writes the river, reach and river station attributes of each feature, plus the
' layer-wide settings for rounding stations. Text columns read back as an empty string when unset,
' and the numeric station reads back as NaN. ClearRRRSColumns writes exactly those fallback
' values, so a cleared feature reads the same as one never set.
Imports System.Runtime.CompilerServices
Imports Utility

Public Module IHasRRRSLayerExtensions

#Region "River Station Control"

    <Extension()>
    Public Function GetRiverName(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T, fid As Integer) As String
        ' Column names are literals repeated in each getter and setter pair, so renaming a column
        ' means changing both.
        Return lyr.FeatureTable.GetString(fid, "River", "")
    End Function

    <Extension()>
    Public Sub SetRiverName(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T, fID As Integer, rivName As String)
        lyr.FeatureRow(fID).Item("River") = rivName
    End Sub

    <Extension()>
    Public Function GetReachName(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T, fid As Integer) As String
        Return lyr.FeatureTable.GetString(fid, "Reach", "")
    End Function

    <Extension()>
    Public Sub SetReachName(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T, fID As Integer, rchName As String)
        lyr.FeatureRow(fID).Item("Reach") = rchName
    End Sub

    <Extension()>
    Public Function GetRiverStationName(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T, fID As Integer) As String
        Return lyr.FeatureTable.GetString(fID, "River Station", "")
    End Function

    <Extension()>
    Public Sub SetRiverStationName(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T, fID As Integer, rsName As String)
        lyr.FeatureRow(fID).Item("River Station") = rsName
    End Sub

    <Extension()>
    Public Function GetRiverStationComputed(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T, fid As Integer) As Double
        ' This double column is separate from the text station name, and setting one does not
        ' update the other.
        Return lyr.FeatureTable.GetDouble(fid, "ComputedUnroundedRS", Double.NaN)
    End Function

    <Extension()>
    Public Sub SetRiverStationComputed(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T, fID As Integer, rs As Double)
        lyr.FeatureRow(fID).Item("ComputedUnroundedRS") = rs
    End Sub

    <Extension()>
    Public Function GetRoundingDecimalPlaces(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T) As Integer
        ' Rounding settings belong to the layer, not to a feature, so no feature id is taken.
        Return lyr.RiverStationDecimalPlaces
    End Function

    <Extension()>
    Public Sub SetRoundingDecimalPlaces(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T, decimalPlaces As Integer)
        lyr.RiverStationDecimalPlaces = decimalPlaces
    End Sub

    <Extension()>
    Public Function GetRoundingUnits(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T) As SharedData.EnumRSUnits
        Return lyr.UnitsRiverStation
    End Function

    <Extension()>
    Public Sub SetRoundingUnits(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T, unit As SharedData.EnumRSUnits)
        lyr.UnitsRiverStation = unit
    End Sub

    <Extension()>
    Public Sub ClearRRRSColumns(Of T As {FeatureLayer, IHasRRRSLayer})(lyr As T, fID As Integer)
        ' Writes "" and NaN, the same values the getters return for empty cells.
        lyr.SetRiverName(fID, "")
        lyr.SetReachName(fID, "")
        lyr.SetRiverStationName(fID, "")
        lyr.SetRiverStationComputed(fID, Double.NaN)
    End Sub
#End Region

End Module
