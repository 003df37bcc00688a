' Stores per-feature breakline spacing settings as attribute columns on layers that are both
' FeatureLayer and IEnforceBreaklineLayer. InitializeBreaklineColumns registers four managed
' columns under one column group. The getters and setters then read and write those columns by
' feature id and column name, so the columns must exist before any setter indexes a row with them.
' Three column names come from the layer itself; the protection flag uses a fixed constant for
' both its column name and its accessors.
Imports System.Runtime.CompilerServices
Imports Utility

''' <summary>
''' These display strings serve as column and group names, so changing one changes the column the
''' accessors look up.
''' </summary>
Public Class EnforceBreaklineConstants
    Public Const sPerimeterSpacing As String = "Perimeter Spacing"
    Public Const sNearSpacing As String = "Near Spacing"
    Public Const sNearRepeats As String = "Near Repeats"
    Public Const sFarSpacing As String = "Far Spacing"

    Public Const sEnforceOneCellProtection = "Enforce 1 Cell Protection Radius"
    Public Const sBreaklineGroup = "Breakline Spacing"
End Class
Friend Module EnforceBreaklineLayerExtensions

    <Extension()>
    Public Sub InitializeBreaklineColumns(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T)
        Dim grpName As New DataColumnGroup(EnforceBreaklineConstants.sBreaklineGroup, True)
        lyr.AddManagedAttributeColumn(lyr.NearSpacingColumnName, lyr.NearSpacingDiskName, GetType(Single), grpName, DataColumnViewState.FreeRange, False)
        lyr.AddManagedAttributeColumn(lyr.NearRepeatsColumnName, lyr.NearRepeatsDiskName, GetType(Integer), grpName, DataColumnViewState.FreeRange, False)
        lyr.AddManagedAttributeColumn(lyr.FarSpacingColumnName, lyr.FarSpacingDiskName, GetType(Single), grpName, DataColumnViewState.FreeRange, False)
        ' The disk name is a literal here, while the other three columns take their disk names
        ' from the layer.
        lyr.AddManagedAttributeColumn(EnforceBreaklineConstants.sEnforceOneCellProtection, "Protection Radius", GetType(Boolean), grpName, DataColumnViewState.FreeRange, False)
    End Sub

    <Extension()>
    Public Function GetNearSpacing(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer) As Single
        ' NaN is passed as the default, so an unset spacing can be told apart from a stored zero.
        Return lyr.FeatureTable.GetSingle(fid, lyr.NearSpacingColumnName, Single.NaN)
    End Function

    <Extension()>
    Public Sub SetNearSpacing(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer, spacing As Single)
        ' Negative spacings are silently ignored. Because NaN < 0 is False, NaN is still written.
        ' For example, -1 is skipped, while 0 and NaN are stored.
        If Not spacing < 0 Then lyr.FeatureRow(fid).Item(lyr.NearSpacingColumnName) = spacing
    End Sub

    <Extension()>
    Public Function GetNearRepeats(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer) As Integer
        ' Falls back to 0 repeats when the row has no value.
        Return lyr.FeatureTable.GetInteger(fid, lyr.NearRepeatsColumnName, 0)
    End Function

    <Extension()>
    Public Sub SetNearRepeats(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer, repeats As Integer)
        ' Unlike the spacing setters, this one writes any value, including negative counts.
        lyr.FeatureRow(fid).Item(lyr.NearRepeatsColumnName) = repeats
    End Sub

    <Extension()>
    Public Function GetFarSpacing(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer) As Single
        Return lyr.FeatureTable.GetSingle(fid, lyr.FarSpacingColumnName, Single.NaN)
    End Function

    <Extension()>
    Public Sub SetFarSpacing(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer, spacing As Single)
        If Not spacing < 0 Then lyr.FeatureRow(fid).Item(lyr.FarSpacingColumnName) = spacing
    End Sub

    <Extension()>
    Public Function GetEnforceOneCellProtectionRadius(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer) As Boolean
        ' No default value is passed here, unlike the other getters.
        Return lyr.FeatureTable.GetBoolean(fid, EnforceBreaklineConstants.sEnforceOneCellProtection)
    End Function

    <Extension()>
    Public Sub SetEnforceOneCellProtectionRadius(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer, value As Boolean)
        lyr.FeatureRow(fid).Item(EnforceBreaklineConstants.sEnforceOneCellProtection) = value
    End Sub
End Module
