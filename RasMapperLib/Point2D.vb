' Holds a single-precision x,y pair with parsing from and formatting to delimited text. The string
' constructors use the invariant culture when the delimiter is a comma, and ConvertToCSV always
' writes in the invariant culture, so ToString output can be read back by the comma constructor.
' NaN in either coordinate marks an undefined point; parsing failures produce it, and IsUndefined
' tests for it. Distance, comparison and conversion helpers let Point2DCollection sort, search and
' measure lists of these points.
Imports System.Globalization

''' <summary>
''' Point Template Structure.
''' 
''' Common class for
''' Station Elevation Values
''' x,y values
''' </summary>
''' <remarks></remarks>
Public Structure Point2D

    ''' <summary>
    ''' X value
    ''' </summary>
    ''' <remarks></remarks>
    Public X As Single

    ''' <summary>
    ''' Y value
    ''' </summary>
    ''' <remarks></remarks>
    Public Y As Single

    Public Sub New(x As Single, y As Single)
        Me.X = x : Me.Y = y
    End Sub

    ''' <summary>
    ''' Reads the point from a comma delimited string.
    ''' </summary>
    ''' <param name="commaDelimitedString"></param>
    ''' <remarks></remarks>
    Public Sub New(commaDelimitedString As String)
        Me.New(commaDelimitedString, ","c)
    End Sub

    Public Sub New(delimitedString As String, delimeter As Char)
        Dim s = delimitedString.Split(delimeter, System.StringSplitOptions.None)
        ' A comma delimiter cannot also be the decimal separator, so the invariant culture is
        ' used; any other delimiter parses with the current culture.
        Dim culture As IFormatProvider = If(delimeter = ","c, CultureInfo.InvariantCulture, CultureInfo.CurrentCulture)
        ' A missing or unparsable part becomes NaN, e.g. "3" gives (3, NaN) and "a,2" gives (NaN,
        ' 2).
        If (s.Count < 1) OrElse Not Single.TryParse(s(0), NumberStyles.Float Or NumberStyles.AllowThousands, culture, X) Then X = Single.NaN
        If (s.Count < 2) OrElse Not Single.TryParse(s(1), NumberStyles.Float Or NumberStyles.AllowThousands, culture, Y) Then Y = Single.NaN
    End Sub

    ''' <summary>
    ''' Assigns the point as an undefined point.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetToUndefined()
        X = Single.NaN
        Y = Single.NaN
    End Sub
    Public Function IsUndefined() As Boolean
        If (Single.IsNaN(X) OrElse Single.IsNaN(Y)) Then Return True Else Return False
    End Function

    Public Function ConvertToCSV(Optional xFormat As String = "", Optional yFormat As String = "") As String
        Return X.ToString(xFormat, CultureInfo.InvariantCulture) & "," & Y.ToString(yFormat, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Compares both coordinates exactly, with no tolerance; NaN equals nothing, so an undefined
    ''' point is never Equal to any point, itself included.
    ''' </summary>
    Public Function Equal(pt As Point2D) As Boolean
        If (X = pt.X) AndAlso
            (Y = pt.Y) Then Return True
        Return False
    End Function

    Public Function Equal(ax As Single, ay As Single) As Boolean
        If (X = ax) AndAlso (Y = ay) Then Return True
        Return False
    End Function

    Public Function DistanceTo(point As Point2D) As Single
        ' Widens the differences to Double before squaring, and narrows the root back to Single on
        ' return.
        Return System.Math.Sqrt(System.Math.Pow(CType((point.X - Me.X), Double), 2) + System.Math.Pow(CType((point.Y - Me.Y), Double), 2))
    End Function
    ''' <summary>
    ''' Gives the same distance as DistanceTo, but computes the differences and their squares in
    ''' Single before taking the square root.
    ''' </summary>
    Public Function DistanceTo_Mult(point As Point2D) As Single
        Dim dx = point.X - Me.X
        Dim dy = point.Y - Me.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function
    ''' <summary>
    ''' Distance from the origin, treating the point as a vector.
    ''' </summary>
    Public Function Length() As Single
        Return Math.Sqrt(X * X + Y * Y)
    End Function

    ''' <summary>
    ''' Orders points by X for List.Sort; if either X is NaN, both tests fail and 1 is returned.
    ''' </summary>
    Public Shared Function CompareX(ByVal a As Point2D, ByVal b As Point2D) As Integer
        If (a.X < b.X) Then Return -1
        If (a.X = b.X) Then Return 0
        Return 1
    End Function

    Public Shared Function CompareY(ByVal a As Point2D, ByVal b As Point2D) As Integer
        If (a.Y < b.Y) Then Return -1
        If (a.Y = b.Y) Then Return 0
        Return 1
    End Function

    Public Function ToPointM() As PointM
        Return New PointM(CDbl(X), CDbl(Y))
    End Function

    ''' <summary>
    ''' Uses ConvertToCSV with default formats, giving "x,y" in the invariant culture.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ConvertToCSV
    End Function
End Structure
