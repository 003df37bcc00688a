' Immutable record of one cross section near a junction, with a bearing from the junction point
' that CompareBearing uses to order such records around the junction.
Imports Geospatial.Core
Imports System.Runtime.InteropServices
<ComVisible(False)>
Public Structure XStoJunction
    Public ReadOnly RiverID As Integer
    Public ReadOnly Intersection As PolylineIntersection
    Public ReadOnly XSID As Integer
    Public ReadOnly XSPolyline As Polyline
    Public ReadOnly XSupstreamOfJunction As Boolean
    Public ReadOnly XStoJunction As PointMs
    Public ReadOnly Bearing As Double
    Public Sub New(riverID As Integer, intersection As PolylineIntersection, xsID As Integer, XSPolyline As Polyline, XSupstreamOfJunction As Boolean, XStoJunction As PointMs, junctionPoint As PointM)
        Me.RiverID = riverID
        Me.Intersection = intersection
        Me.XSID = xsID
        Me.XSupstreamOfJunction = XSupstreamOfJunction
        Me.XStoJunction = New PointMs
        ' The points are copied into a new collection, so later changes to the caller's collection
        ' do not reach this record.
        Me.XStoJunction.AddRange(XStoJunction)
        Me.XSPolyline = XSPolyline
        ' The bearing runs from the junction point toward the point three quarters of the way
        ' along the XS-to-junction path, not toward its end.
        Dim seg = New SegmentM(junctionPoint, XStoJunction.PointAtFraction(0.75).PointM)
        Bearing = seg.Bearing
    End Sub
    ''' <summary>
    ''' Orders ascending by bearing, in the form List.Sort expects for a Comparison.
    ''' </summary>
    Public Shared Function CompareBearing(a As XStoJunction, b As XStoJunction) As Integer
        If a.Bearing < b.Bearing Then
            Return -1
        ElseIf a.Bearing = b.Bearing Then
            Return 0
        Else
            Return 1
        End If
    End Function
End Structure
