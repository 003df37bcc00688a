Imports System.Collections.Generic
Imports CL = ClipperLib

#Region "Polygon Clipping"
''' <summary>
''' Integer polygon clipping, handed on to the Clipper library (ClipperLib). Paths are kept until
''' Clear; Execute writes the result rings into mergedClip.
''' </summary>
Public Class Clipper
    Private ReadOnly _c As New CL.Clipper()

    Friend Shared Function ToCL(path As List(Of IntPoint)) As List(Of CL.IntPoint)
        Return path.ConvertAll(Function(p) New CL.IntPoint(p.X, p.Y))
    End Function

    Friend Shared Sub FromCL(paths As List(Of List(Of CL.IntPoint)), result As List(Of List(Of IntPoint)))
        result.Clear()
        For Each path In paths
            result.Add(path.ConvertAll(Function(p) New IntPoint(p.X, p.Y)))
        Next
    End Sub

    Public Sub Execute(ct As ClipType, mergedClip As List(Of List(Of IntPoint)), pft As PolyFillType, pft2 As PolyFillType)
        Dim solution As New List(Of List(Of CL.IntPoint))
        _c.Execute([Enum].Parse(Of CL.ClipType)(ct.ToString()), solution,
                   [Enum].Parse(Of CL.PolyFillType)(pft.ToString()), [Enum].Parse(Of CL.PolyFillType)(pft2.ToString()))
        FromCL(solution, mergedClip)
    End Sub

    Public Sub AddPath(ByVal intPolygon As List(Of IntPoint), ByVal pt As PolyType, ByVal x As Boolean)
        _c.AddPath(ToCL(intPolygon), [Enum].Parse(Of CL.PolyType)(pt.ToString()), x)
    End Sub

    Public Sub AddPaths(ByVal intPolygon As List(Of IntPoint), ByVal pt As PolyType, ByVal x As Boolean)
        AddPath(intPolygon, pt, x)
    End Sub

    Public Sub AddPaths(ByVal intPolygon As List(Of List(Of IntPoint)), ByVal pt As PolyType, ByVal x As Boolean)
        For Each path In intPolygon
            AddPath(path, pt, x)
        Next
    End Sub

    Public Sub Clear()
        _c.Clear()
    End Sub

End Class
''' <summary>
''' Offsets (buffers) integer paths through the Clipper library: a closed path as a polygon, an
''' open one as a line with square end caps.
''' </summary>
Public Class ClipperOffset
    Private ReadOnly _co As New CL.ClipperOffset()
#Region "Execute"
    ''' <summary>
    ''' The paths added so far, not offset, into mergedClip.
    ''' </summary>
    Public Sub Execute(ct As ClipType, mergedClip As List(Of List(Of IntPoint)), pft As PolyFillType, pft2 As PolyFillType)
        Execute(mergedClip, 0)
    End Sub

    ''' <summary>
    ''' The paths added so far, offset by d, into a.
    ''' </summary>
    Public Sub Execute(a As List(Of List(Of IntPoint)), d As Double)
        Dim solution As New List(Of List(Of CL.IntPoint))
        _co.Execute(solution, d)
        Clipper.FromCL(solution, a)
    End Sub
#End Region

#Region "AddPath"

    Public Sub AddPath(ByVal intPolygon As List(Of IntPoint), ByVal pt As PolyType, ByVal x As Boolean)
        _co.AddPath(Clipper.ToCL(intPolygon), CL.JoinType.jtSquare, If(x, CL.EndType.etClosedPolygon, CL.EndType.etOpenSquare))
    End Sub

    Public Sub AddPaths(ByVal intPolygon As List(Of IntPoint), ByVal pt As PolyType, ByVal x As Boolean)
        AddPath(intPolygon, pt, x)
    End Sub
#End Region
End Class
#End Region
