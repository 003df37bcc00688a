' Outlet override layer that adds a grayed-out Is Flow flag and loads one rating curve per feature
' from two HDF datasets. An info table gives each feature's start row and row count, and a values
' table holds the curve's point pairs. Curves are cached in memory by feature index and handed out
' through GetRCValues.
Imports System
Imports System.Collections.Generic
Imports H5Assist.VB
''' <summary>
''' A class extending StructureOutletOverrideLayer to address the specific requirements of Rating Curve Outlets.
''' </summary>
Public Class RatingCurveOutlet : Inherits StructureOutletOverrideLayer
  Public Const sIsFlow As String = "Is Flow"
  Public Const sLayerName As String = "Rating Curve Outlets"

  Public Overrides Property SimpleFeatureTypeName As String = "Rating Curve Outlet"

  Public Overrides ReadOnly Property HDFGroupName As String = "Geometry/Structures/Outlet Rating Curves"
  Public Overrides ReadOnly Property CanEdit As Boolean = True

  Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

  Sub New(geom As RASGeometry)
    MyBase.New(geom, sLayerName)

  End Sub

  Protected Overrides Sub LoadDefaultAttributeColumns()
    MyBase.LoadDefaultAttributeColumns()
    AddManagedAttributeColumn(sIsFlow, sIsFlow, GetType(Boolean), Nothing, DataColumnViewState.GrayedOut)
  End Sub

  Protected Overrides Sub HDFLoadFeatureTable(hr As H5Reader)
    MyBase.HDFLoadFeatureTable(hr)

    ' Row i of Rating Curve Info holds the start row and count of feature i's curve in Rating
    ' Curve Values. For example, a row of 12, 4 reads value rows 12 through 15.
    Dim tblPath As String = HDFGroupName & "/Rating Curve Info"
    If hr.ExistsAsDataset(tblPath) Then
      Dim results As Integer(,) = Nothing
      ' One info row is read per feature already loaded by the base class, so the info table must
      ' have at least that many rows.
      hr.ReadRows(tblPath, 0, Me.FeatureCount, results)
      For currRow As Integer = 0 To Me.FeatureCount - 1
        Dim rowStart As Integer = results(currRow, 0)
        Dim rowCount As Integer = results(currRow, 1)
        Dim dataVals As Single(,) = Nothing
        hr.ReadRows(HDFGroupName & "/Rating Curve Values", rowStart, rowCount, dataVals)
        ' Each value row becomes a point from its first two columns. Any entry already cached at
        ' this index is replaced, not appended to.
        _rcValues(currRow) = New List(Of Point2D)
        For cr As Integer = 0 To rowCount - 1
          _rcValues(currRow).Add(New Point2D(dataVals(cr, 0), dataVals(cr, 1)))
        Next
      Next
    End If
  End Sub

  ''' <summary>
  ''' Filled only by HDFLoadFeatureTable and keyed by feature index.
  ''' </summary>
  Private _rcValues As New Dictionary(Of Integer, List(Of Point2D))

  Public Overrides Function AddNewElement(parentIndex As Integer, Optional elementName As String = "") As Integer
    Throw New NotSupportedException()
  End Function

  ''' <summary>
  ''' A feature with no loaded curve gets a new empty list, and that list is not added to the cache.
  ''' </summary>
  Public Function GetRCValues(fid As Integer) As List(Of Point2D)
    If _rcValues.ContainsKey(fid) Then
      Return _rcValues(fid)
    End If
    Return New List(Of Point2D)
  End Function
End Class
