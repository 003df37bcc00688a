' Feature layer of multipoint features that keeps an integer Count column with the number of
' points in each feature. Points(fid) and the indexer fall back to ResolveNullFeature for any
' feature that is not a MultiPoint, and the Points() iterator walks every index through that same
' lookup. Copying to the shared clipboard copies single selected points when a selected feature is
' open (IsOpen), otherwise whole features.
Imports Geospatial.Core

Public Class MultiPointFeatureLayer
    Inherits FeatureLayer

    Private Const sCount As String = "Count"

    Public Sub New()
        MyBase.New("MultiPoint Layer")
    End Sub

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Me.AddAttributeColumn(sCount, GetType(Integer), _featureColumnGroup, DataColumnViewState.GrayedOut)
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim list = MyBase.GetStaticPlotOptions()
        list.AddRange(MultiPoint.GetAvailablePlotOptions(SharedData.DebugMode))
        Return list
    End Function

    Default Public Overloads ReadOnly Property Item(index As Integer) As MultiPoint
        Get
            Return Points(index)
        End Get
    End Property

    Public Function Points(fid As Integer) As MultiPoint
        Dim pnt = TryCast(Feature(fid), MultiPoint)
        ' Features that are Nothing or of another type resolve to MultiPoint.NullPoints().
        If pnt Is Nothing Then Return CType(ResolveNullFeature(), MultiPoint)
        Return pnt
    End Function

    Public Overrides Function ResolveNullFeature() As Feature
        Return MultiPoint.NullPoints()
    End Function

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return (New Type() {GetType(MultiPoint)}).ToList
    End Function

    Protected Overrides Sub ResetFeatureAttributes(fid As Integer)
        If Me.Points(fid) Is Nothing Then
            FeatureRow(fid)(sCount) = 0
        Else
            FeatureRow(fid)(sCount) = Me.Points(fid).Count
        End If
    End Sub

    Public Overrides Sub CopySelectedFeaturesToSharedDataClipboard()
        ' The clipboard is emptied before either copy path runs.
        SharedData.CopiedFeatures.Clear()
        Dim valueFound As Boolean = False
        For Each sfeat In Me.SelectedFeatures
            ' Only the first open selected feature is used: each of its selected vertices is
            ' copied as a standalone Point, and the loop exits after it.
            If sfeat.IsOpen Then
                For Each ptIdx In sfeat.SelectedPoints
                    Dim pt = CType(Me.Feature(sfeat.FID), MultiPoint).PointM(ptIdx)
                    SharedData.CopiedFeatures.Add(New Point(pt))
                Next
                valueFound = True
                Exit For
            End If
        Next
        If Not valueFound Then
            ' No open feature was found, so whole selected features are copied by the base layer.
            MyBase.CopySelectedFeaturesToSharedDataClipboard()
        End If
    End Sub

    Public Iterator Function Points() As IEnumerable(Of MultiPoint)
        ' Yields one entry per index, including null points for non-MultiPoint features, rather
        ' than filtering by type.
        For idx = 0 To Me.FeatureCount - 1
            Yield Points(idx)
        Next
    End Function

End Class
