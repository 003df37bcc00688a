' Double-precision counterpart of Point2D: an x,y pair with the same delimited-string parsing
' rules, NaN-based undefined state, exact-equality test and CSV output. It converts to and from
' PointM, and adds a midpoint helper and a shared factory for an undefined point. Comma-delimited
' text is read and written in the invariant culture, so ConvertToCSV output can be parsed back by
' the single-string constructor.
Imports System.Globalization

''' <summary>
''' Point Template Structure.
''' Common class for
''' Station Elevation Values
''' x,y values
''' </summary>
''' <remarks></remarks>
Public Structure Point2Double
    ''' <summary>
    ''' X value
    ''' </summary>
    ''' <remarks></remarks>
    Public X As Double
    ''' <summary>
    ''' Y value
    ''' </summary>
    ''' <remarks></remarks>
    Public Y As Double

    Public Sub New(x As Double, y As Double)
        Me.X = x : Me.Y = y
    End Sub
    Public Sub New(ptM As PointM)
        Me.X = ptM.X : Me.Y = ptM.Y
    End Sub

    Public Sub New(commaDelimitedString As String)
        Me.New(commaDelimitedString, ","c)
    End Sub

    ''' <summary>
    ''' As in Point2D, a comma delimiter uses the invariant culture and any other delimiter the
    ''' current culture; missing or unparsable parts become NaN, e.g. "1.5" gives (1.5, NaN).
    ''' </summary>
    Public Sub New(delimitedString As String, delimeter As Char)
        Dim s = delimitedString.Split(delimeter, System.StringSplitOptions.None)
        Dim culture As IFormatProvider = If(delimeter = ","c, CultureInfo.InvariantCulture, CultureInfo.CurrentCulture)
        If (s.Count < 1) OrElse Not Double.TryParse(s(0), NumberStyles.Float Or NumberStyles.AllowThousands, culture, X) Then X = Double.NaN
        If (s.Count < 2) OrElse Not Double.TryParse(s(1), NumberStyles.Float Or NumberStyles.AllowThousands, culture, Y) Then Y = Double.NaN
    End Sub

    ''' <summary>
    ''' Hands this point to a PointM constructor that takes a Point2Double.
    ''' </summary>
    Public Function ToPointM() As PointM
        Return New PointM(Me)
    End Function
    ''' <summary>
    ''' Both coordinates are NaN, so IsUndefined returns True and Equal is False against any point.
    ''' </summary>
    Public Shared Function UndefinedPoint() As Point2Double
        Return New Point2Double(Double.NaN, Double.NaN)
    End Function
    Public Function IsUndefined() As Boolean
        If (Double.IsNaN(X) OrElse Double.IsNaN(Y)) Then Return True Else Return False
    End Function

    Public Function ConvertToCSV(Optional xFormat As String = "", Optional yFormat As String = "") As String
        Return X.ToString(xFormat, CultureInfo.InvariantCulture) & "," & Y.ToString(yFormat, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Compares exactly, with no tolerance; NaN coordinates never compare equal.
    ''' </summary>
    Public Function Equal(pt As Point2Double) As Boolean
        If (X = pt.X) AndAlso (Y = pt.Y) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Averages each coordinate, e.g. (0,0) and (2,4) give (1,2).
    ''' </summary>
    Public Function MidPoint(pt As Point2Double) As Point2Double
        Return New Point2Double((X + pt.X) * 0.5, (Y + pt.Y) * 0.5)
    End Function
    ''' <summary>
    ''' Euclidean distance computed entirely in Double.
    ''' </summary>
    Public Function DistanceTo(point As Point2Double) As Double
        Return System.Math.Sqrt(System.Math.Pow(point.X - Me.X, 2) + System.Math.Pow(point.Y - Me.Y, 2))
    End Function

    ''' <summary>
    ''' Sort comparison by X; a NaN X on either side falls through to 1.
    ''' </summary>
    Public Shared Function CompareX(ByVal a As Point2Double, ByVal b As Point2Double) As Integer
        If (a.X < b.X) Then Return -1
        If (a.X = b.X) Then Return 0
        Return 1
    End Function

    Public Shared Function CompareY(ByVal a As Point2Double, ByVal b As Point2Double) As Integer
        If (a.Y < b.Y) Then Return -1
        If (a.Y = b.Y) Then Return 0
        Return 1
    End Function

    Public Overrides Function ToString() As String
        Return ConvertToCSV()
    End Function
End Structure
