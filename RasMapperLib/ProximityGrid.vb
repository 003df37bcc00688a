''' <summary>
''' Items placed by X/Y into the squares of a grid laid over an extent, so that the items near a
''' location are found by looking at a few squares.
''' </summary>
Public Class ProximityGrid
    Private Const SquaresAcross As Integer = 100
    Private ReadOnly _left As Double
    Private ReadOnly _bottom As Double
    Private ReadOnly _size As Double
    Private ReadOnly _squares As New Dictionary(Of (Integer, Integer), List(Of Object))

    Public Sub New(ext As Extent)
        _left = ext.Left
        _bottom = ext.Bottom
        _size = Math.Max(ext.Width, ext.Height) / SquaresAcross
        If Not _size > 0 Then _size = 1
    End Sub

    Public Sub AddPoint(item As Object, x As Double, y As Double)
        Dim key = (CInt(Math.Floor((x - _left) / _size)), CInt(Math.Floor((y - _bottom) / _size)))
        Dim items As List(Of Object) = Nothing
        If Not _squares.TryGetValue(key, items) Then
            items = New List(Of Object)
            _squares.Add(key, items)
        End If
        items.Add(item)
    End Sub
End Class
