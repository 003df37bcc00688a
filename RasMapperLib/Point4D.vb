' Represents a four-value point, X, Y, Z and a measure M, as a reference type, and a list of them
' that carries a name and unit for each value. As text, a point is comma-separated X,Y,Z,M fields,
' and the list joins points with single spaces; AddRange reads this layout and ExportToCSV writes
' it. Because Point4D is a class, the list holds references. Edit methods change the stored
' objects directly, and Copy, the copy constructor and FilterXY share point objects with their
' source. A NaN in any of the four values, M included, makes a point undefined.
Imports System.Globalization

''' <summary>
''' Simple Point class with M
''' </summary>
Public Class Point4D
    Public X As Single
    Public Y As Single
    Public Z As Single
    Public M As Single

    Public Sub New(x As Single, y As Single, z As Single, m As Single)
        Me.X = x
        Me.Y = y
        Me.Z = z
        Me.M = m
    End Sub

    ''' <summary>
    ''' "1,2,3,4" gives X = 1, Y = 2, Z = 3, M = 4.
    ''' </summary>
    Public Sub New(commaDelimitedString As String)
        Me.New(commaDelimitedString, ","c)
    End Sub

    ''' <summary>
    ''' Fields are read in the order X, Y, Z, M. A missing or unparsable field becomes NaN, and
    ''' extra fields are ignored. "1,2,3" gives M = NaN, which makes the point undefined.
    ''' Parsing uses the invariant culture.
    ''' </summary>
    Public Sub New(delimitedString As String, delimeter As Char)
        Dim vals = delimitedString.Split(delimeter)
        If vals.Count < 1 OrElse Not Single.TryParse(vals(0), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, Me.X) Then Me.X = Single.NaN
        If vals.Count < 2 OrElse Not Single.TryParse(vals(1), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, Me.Y) Then Me.Y = Single.NaN
        If vals.Count < 3 OrElse Not Single.TryParse(vals(2), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, Me.Z) Then Me.Z = Single.NaN
        If vals.Count < 4 OrElse Not Single.TryParse(vals(3), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, Me.M) Then Me.M = Single.NaN
    End Sub

    Public Sub SetToUndefined()
        Me.X = Single.NaN
        Me.Y = Single.NaN
        Me.Z = Single.NaN
        Me.M = Single.NaN
    End Sub

    ''' <summary>
    ''' M counts too: valid X, Y and Z with NaN M still make the point undefined, so the min/max
    ''' searches skip it.
    ''' </summary>
    Public Function IsUndefined() As Boolean
        Return Single.IsNaN(Me.X) OrElse Single.IsNaN(Me.Y) OrElse Single.IsNaN(Me.Z) OrElse Single.IsNaN(Me.M)
    End Function

    ''' <summary>
    ''' Formats X,Y,Z,M in that order with per-value formats under the invariant culture, matching
    ''' the field layout the string constructor reads.
    ''' </summary>
    Public Function ConvertToCSV(Optional xFormat As String = "", Optional yFormat As String = "", Optional zFormat As String = "", Optional mFormat As String = "") As String
        Return $"{Me.X.ToString(xFormat, CultureInfo.InvariantCulture)},{Me.Y.ToString(yFormat, CultureInfo.InvariantCulture)},{Me.Z.ToString(zFormat, CultureInfo.InvariantCulture)},{Me.M.ToString(mFormat, CultureInfo.InvariantCulture)}"
    End Function

    ''' <summary>
    ''' Compares only X, Y and Z, so points that differ only in M are Equal; any NaN among those
    ''' three gives False.
    ''' </summary>
    Public Function Equal(pt As Point4D) As Boolean
        If Me.X = pt.X AndAlso Me.Y = pt.Y AndAlso Me.Z = pt.Z Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Planar distance ignoring Z and M: (1,1) to (4,5) gives 5.
    ''' </summary>
    Public Function DistanceToXY(point As Point4D) As Single
        Return CSng(Math.Sqrt((point.X - Me.X) ^ 2 + (point.Y - Me.Y) ^ 2))
    End Function

    Public Shared Function CompareX(a As Point4D, b As Point4D) As Integer
        If (a.X < b.X) Then
            Return -1
        ElseIf (a.X = b.X) Then
            Return 0
        Else
            Return 1
        End If
    End Function

    Public Shared Function CompareY(a As Point4D, b As Point4D) As Integer
        If (a.Y < b.Y) Then
            Return -1
        ElseIf (a.Y = b.Y) Then
            Return 0
        Else
            Return 1
        End If
    End Function

    Public Shared Function CompareZ(a As Point4D, b As Point4D) As Integer
        If (a.Z < b.Z) Then
            Return -1
        ElseIf (a.Z = b.Z) Then
            Return 0
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Same rule as CompareX on M: a NaN on either side returns 1.
    ''' </summary>
    Public Shared Function CompareM(a As Point4D, b As Point4D) As Integer
        If (a.M < b.M) Then
            Return -1
        ElseIf (a.M = b.M) Then
            Return 0
        Else
            Return 1
        End If
    End Function

    Public Overrides Function ToString() As String
        Return ConvertToCSV()
    End Function
End Class

''' <summary>
''' Simple PointCollection
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class Point4DCollection
    Inherits List(Of Point4D)
    Public XName As String
    Public XUnits As String
    Public YName As String
    Public YUnits As String
    Public ZName As String
    Public ZUnits As String
    Public MName As String
    Public MUnits As String

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Copies references only, not names or units; an edit made through either list to a shared
    ''' point shows in both. Nothing or an empty source gives an empty list.
    ''' </summary>
    Public Sub New(pts As Point4DCollection)
        If pts IsNot Nothing AndAlso pts.Count <> 0 Then
            Me.Capacity = pts.Count
            MyBase.AddRange(pts)
        End If
    End Sub

    Public Sub New(XName As String, XUnits As String, YName As String, YUnits As String, ZName As String, ZUnits As String, MName As String, MUnits As String, Optional spaceAndCommaDelimetedData As String = "")
        Me.XName = XName
        Me.XUnits = XUnits
        Me.YName = YName
        Me.YUnits = YUnits
        Me.ZName = ZName
        Me.ZUnits = ZUnits
        Me.MName = MName
        Me.MUnits = MUnits
        Me.AddRange(spaceAndCommaDelimetedData)
    End Sub
    Public Sub AssignNamesUnits(XName As String, XUnits As String, YName As String, YUnits As String, ZName As String, ZUnits As String, MName As String, MUnits As String)
        Me.XName = XName
        Me.XUnits = XUnits
        Me.YName = YName
        Me.YUnits = YUnits
        Me.ZName = ZName
        Me.ZUnits = ZUnits
        Me.MName = MName
        Me.MUnits = MUnits
    End Sub

    Public Overloads Sub Add(x As Single, y As Single, z As Single, m As Single)
        MyBase.Add(New Point4D(x, y, z, m))
    End Sub

    ''' <summary>
    ''' Each space-separated chunk becomes one point: "1,2,3,4 5,6,7" adds (1,2,3,4) and
    ''' (5,6,7,NaN), which is undefined because M is missing. Extra inner spaces yield all-NaN
    ''' points.
    ''' </summary>
    Public Overloads Sub AddRange(spaceAndCommaDelimetedData As String)
        If spaceAndCommaDelimetedData.Length = 0 Then Exit Sub
        Dim chunks = spaceAndCommaDelimetedData.Trim.Split(" ")
        For Each chunk As String In chunks
            Dim pt As New Point4D(chunk)
            MyBase.Add(pt)
        Next
    End Sub
    ''' <summary>
    ''' Removes from the given index to the end: with 4 points and index 1, three are removed.
    ''' </summary>
    Public Overloads Sub RemoveRange(indexToStartRemoving As Integer)
        MyBase.RemoveRange(indexToStartRemoving, Me.Count - indexToStartRemoving)
    End Sub
    ''' <summary>
    ''' Names and units are copied, but each entry refers to the same Point4D object as the source,
    ''' so AssignX or Translate on the copy also changes the original.
    ''' </summary>
    Public Function Copy() As Point4DCollection
        Dim newPCol As New Point4DCollection(Me.XName, Me.XUnits, Me.YName, Me.YUnits, Me.ZName, Me.ZUnits, Me.MName, Me.MUnits, "")
        newPCol.Capacity = Me.Count
        For Each pt In Me
            newPCol.Add(pt)
        Next
        Return newPCol
    End Function

    ''' <summary>
    ''' Me(index) returns the stored object itself, so setting V.X already changes it, and writing V
    ''' back stores the same reference; the other edit methods behave the same way.
    ''' </summary>
    Public Sub AssignX(index As Integer, x As Single)
        Dim V As Point4D = Me(index)
        V.X = x
        Me(index) = V
    End Sub
    Public Sub AssignY(index As Integer, y As Single)
        Dim V As Point4D = Me(index)
        V.Y = y
        Me(index) = V
    End Sub
    Public Sub AssignXY(index As Integer, x As Single, y As Single)
        Dim V As Point4D = Me(index)
        V.X = x
        V.Y = y
        Me(index) = V
    End Sub

    Public Sub AddToX(index As Integer, x As Single)
        Dim V As Point4D = Me(index)
        V.X += x
        Me(index) = V
    End Sub
    Public Sub AddToY(index As Integer, y As Single)
        Dim V As Point4D = Me(index)
        V.Y += y
        Me(index) = V
    End Sub

    ''' <summary>
    ''' Moves X and Y in place; Z and M stay, and lists sharing these objects see the move.
    ''' </summary>
    Public Sub Translate(dX As Single, dY As Single)
        For n As Integer = 0 To Me.Count - 1
            Dim V As Point4D = Me(n)
            V.X += dX
            V.Y += dY
            Me(n) = V
        Next
    End Sub
    Public Sub RatioX(ratio As Single)
        For n As Integer = 0 To Me.Count - 1
            Dim V As Point4D = Me(n)
            V.X *= ratio
            Me(n) = V
        Next
    End Sub
    Public Sub RatioY(ratio As Single)
        For n As Integer = 0 To Me.Count - 1
            Dim V As Point4D = Me(n)
            V.Y *= ratio
            Me(n) = V
        Next
    End Sub

    Public Function ExportToCSV() As String
        Return ExportToCSV("", "")
    End Function

    ''' <summary>
    ''' Z and M always use the default format; only X and Y take custom ones. Points (1,2,3,4) and
    ''' (5,6,7,8) give "1,2,3,4 5,6,7,8".
    ''' </summary>
    Public Function ExportToCSV(xFormat As String, yFormat As String) As String
        Dim tmp As New System.Text.StringBuilder
        For n As Integer = 0 To Me.Count - 1
            tmp.Append(Me(n).ConvertToCSV(xFormat, yFormat))
            If n < Me.Count - 1 Then tmp.Append(" ")
        Next
        Return tmp.ToString
    End Function
    ''' <summary>
    ''' X fills row 0 and Y row 1 from column offset; the array needs two rows and offset + Count
    ''' columns.
    ''' </summary>
    Public Sub ExportToArray(offset As Integer, xy(,) As Single)
        Dim index As Integer = offset
        For n As Integer = 0 To Me.Count - 1
            Dim v As Point4D = Me(n)
            xy(0, index) = v.X
            xy(1, index) = v.Y
            index += 1
        Next
    End Sub

    ''' <summary>
    ''' Largest X over fully defined points, from Single.MinValue: X values 2, 8 with M = NaN, and 6
    ''' give 6. With none defined, NaN is returned.
    ''' </summary>
    Public Function MaxX() As Single
        Dim ret As Single = Single.MinValue
        For Each v In Me
            If Not v.IsUndefined AndAlso v.X > ret Then
                ret = v.X
            End If
        Next
        If ret > Single.MinValue Then
            Return ret
        End If
        Return Single.NaN
    End Function
    Public Function MinX() As Single
        Dim ret As Single = Single.MaxValue
        For Each v In Me
            If Not v.IsUndefined AndAlso v.X < ret Then
                ret = v.X
            End If
        Next

        If ret < Single.MaxValue Then
            Return ret
        End If
        Return Single.NaN
    End Function

    Public Function MaxY() As Single
        Dim ret As Single = Single.MinValue
        For Each v In Me
            If Not v.IsUndefined AndAlso v.Y > ret Then
                ret = v.Y
            End If
        Next

        If ret > Single.MinValue Then
            Return ret
        End If
        Return Single.NaN
    End Function
    Public Function MinY() As Single
        Dim ret As Single = Single.MaxValue
        For Each v In Me
            If Not v.IsUndefined AndAlso v.Y < ret Then
                ret = v.Y
            End If
        Next

        If ret < Single.MaxValue Then
            Return ret
        End If
        Return Single.NaN
    End Function

    ''' <summary>
    ''' List.Sort is not stable, so points with equal X may change order.
    ''' </summary>
    Public Sub SortX()
        Me.Sort(AddressOf Point4D.CompareX)
    End Sub
    Public Sub SortY()
        Me.Sort(AddressOf Point4D.CompareY)
    End Sub

    Public Sub DebugPrint()
        For n As Integer = 0 To Me.Count - 1
        Next
    End Sub

    ' ******************************************************************
    ' *** Filters XY using Douglas Peucker : O[N^2]; it returns a ne pointcollection
    ' ******************************************************************
    Public Function FilterXY(filterTol As Single, Optional indexBuffer As List(Of Integer) = Nothing) As Point4DCollection
        ' The buffer is cleared and refilled with kept indexes in ascending order. The result
        ' references the kept source points, not copies, and has no names or units.
        Dim indexes As List(Of Integer)
        If indexBuffer Is Nothing Then
            indexes = New List(Of Integer)
        Else
            indexes = indexBuffer
        End If
        FilterXYKeepList(filterTol, indexes)
        Dim pCol As New Point4DCollection
        pCol.Capacity = indexes.Count
        For n As Integer = 0 To indexes.Count - 1
            pCol.Add(Me(indexes(n)))
        Next
        Return pCol
    End Function
    ''' <summary>
    ''' Index 0, and the last index for two or more points, are always kept. The recursion appends
    ''' the rest out of order, so the Sort puts them in polyline order. An empty list gives last =
    ''' -1, which stops the recursion at once.
    ''' </summary>
    Public Sub FilterXYKeepList(filterTol As Single, indexes As List(Of Integer))
        indexes.Clear()
        ' begin and end are always kept
        Dim first As Integer = 0
        Dim last As Integer = Me.Count - 1
        If Me.Count > 0 Then
            indexes.Add(first)
        End If
        If Me.Count > 1 Then
            indexes.Add(last)
        End If
        FilterDouglasPeucker(first, last, filterTol, indexes)
        indexes.Sort()
    End Sub

    ''' <summary>
    ''' Finds the interior point farthest from the chord in XY and, if it lies beyond Tolerance,
    ''' keeps it and handles both halves. Each call adds at most one index strictly inside its span,
    ''' so none repeats; Z and M play no part.
    ''' </summary>
    Private Sub FilterDouglasPeucker(first As Integer, last As Integer, Tolerance As Single, keepIndex As List(Of Integer))
        If last - first > 1 Then
            'Find the point most distant to the line connecting the start point and the last point.
            Dim fMaxDist As Single = 0
            Dim idx As Integer = 0
            Dim fDist As Single
            Dim lineDistance As Single = Me(first).DistanceToXY(Me(last))
            For i As Integer = first + 1 To last - 1
                ' The absolute cross-product term is twice the triangle's area, and dividing by
                ' the chord length gives the distance to the infinite line: first (0,0), last
                ' (0,5), i (2,1) give 10 / 5 = 2. A zero-length chord falls back to the distance
                ' from first.
                If lineDistance = 0 Then
                    fDist = Me(first).DistanceToXY(Me(i))
                Else
                    fDist = Math.Abs(Me(first).X * Me(last).Y +
                                     Me(last).X * Me(i).Y +
                                     Me(i).X * Me(first).Y - Me(last).X * Me(first).Y -
                                     Me(i).X * Me(last).Y - Me(first).X * Me(i).Y) / lineDistance
                End If

                ' On a tie the earliest point wins, and a maximum exactly equal to Tolerance keeps
                ' nothing.
                If fDist > fMaxDist Then
                    fMaxDist = fDist
                    idx = i
                End If
            Next i
            ' If the pt.location of the maximum distance is too far from the line, split the polyline in two, and call this function again on each.
            If fMaxDist > Tolerance Then
                keepIndex.Add(idx)
                FilterDouglasPeucker(first, idx, Tolerance, keepIndex)
                FilterDouglasPeucker(idx, last, Tolerance, keepIndex)
            End If
        End If
    End Sub

    Public Sub ToImmediateWindow(Optional headerline As String = "")
        If String.IsNullOrEmpty(headerline) Then

        Else

        End If
        For n As Integer = 0 To Me.Count - 1
        Next
    End Sub

    Public Overrides Function ToString() As String
        Return "Profile"
    End Function
End Class
