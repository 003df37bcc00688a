Imports System.Collections.Generic

#Region "Polygon Clipping"
''' <summary>
''' Every member has an empty body. Paths passed to AddPath or AddPaths are not kept, and Execute
''' leaves mergedClip as it was.
''' </summary>
Public Class Clipper

    Public Sub Execute(ct As ClipType, mergedClip As List(Of List(Of IntPoint)), pft As PolyFillType, pft2 As PolyFillType)
    End Sub

    Public Sub AddPath(ByVal intPolygon As List(Of IntPoint), ByVal pt As PolyType, ByVal x As Boolean)
    End Sub

    Public Sub AddPaths(ByVal intPolygon As List(Of IntPoint), ByVal pt As PolyType, ByVal x As Boolean)
    End Sub

    Public Sub AddPaths(ByVal intPolygon As List(Of List(Of IntPoint)), ByVal pt As PolyType, ByVal x As Boolean)
    End Sub

    Public Sub Clear()
    End Sub

End Class
Public Class ClipperOffset
#Region "Execute"
    Public Sub Execute(ct As ClipType, mergedClip As List(Of List(Of IntPoint)), pft As PolyFillType, pft2 As PolyFillType)
    End Sub

    ''' <summary>
    ''' Leaves the list a unchanged, whatever the offset d.
    ''' </summary>
    Public Sub Execute(a As List(Of List(Of IntPoint)), d As Double)
    End Sub
#End Region

#Region "AddPath"

    Public Sub AddPath(ByVal intPolygon As List(Of IntPoint), ByVal pt As PolyType, ByVal x As Boolean)
    End Sub

    Public Sub AddPaths(ByVal intPolygon As List(Of IntPoint), ByVal pt As PolyType, ByVal x As Boolean)
    End Sub
#End Region
End Class
#End Region
