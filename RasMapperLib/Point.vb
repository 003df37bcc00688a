' Represents a single-vertex feature with X and Y, plus optional Z and M that hold NaN when
' absent. Most setters (SetZ, SetM, SetZAll, SetMAll) return a new Point and leave this one
' unchanged; SetZTemporary and SetMTemporary are the exceptions and change it in place.
' GetMutableView hands out a PointEditable copy that a Transform can overwrite, and Save turns it
' back into a plain Point. Geometry queries, labels and text output convert the four fields into a
' PointM value and delegate to it.
Imports System.IO

<System.Diagnostics.DebuggerDisplay("({X}, {Y})")>
Public Class Point : Inherits Feature

    ''' <summary>
    ''' Protected so PointEditable can overwrite the coordinates after a transform; NaN in _z or _m
    ''' is what HasZ and HasM test for.
    ''' </summary>
    Protected _x As Double
    Protected _y As Double
    Protected _z As Double
    Protected _m As Double

    ''' <summary>
    ''' These flags feed the Uses* overrides, so a point reports a point symbol only, with no pen,
    ''' brush or surface fill.
    ''' </summary>
    Private _UsesPointSymbol As Boolean = True
    Private _UsesPen As Boolean = False
    Private _UsesBrush As Boolean = False
    Private _UsesSurfaceFill As Boolean = False

    ''' <summary>
    ''' Nothing in this class changes it, so Count always reports one.
    ''' </summary>
    Private _Count As Integer = 1

    ''' <summary>
    ''' With only X and Y given, Z and M become NaN, so HasZ and HasM report False.
    ''' </summary>
    Public Sub New(ByVal x As Double, ByVal y As Double)
        Me.New(x, y, Double.NaN, Double.NaN)
    End Sub

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Me.New(x, y, z, Double.NaN)
    End Sub

    Public Sub New(ByVal ptD As Point2Double)
        Me.new(ptD.X, ptD.Y, Double.NaN, Double.NaN)
    End Sub

    ''' <summary>
    ''' Copies all four values; PointEditable uses this to take its own copy of the coordinates.
    ''' </summary>
    Public Sub New(ByVal pt As Point)
        Me.New(pt.X, pt.Y, pt.Z, pt.M)
    End Sub


    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal m As Double)
        _x = x
        _y = y
        _z = z
        _m = m
    End Sub

    Public Sub New(ByVal PointM As PointM)
        _x = PointM.X
        _y = PointM.Y
        _z = PointM.Z
        _m = PointM.M
    End Sub

    ''' <summary>
    ''' Splits on single spaces into "x y [z [m]]"; a token that fails TryParse leaves that field 0,
    ''' so "1 abc" gives (1, 0, NaN, NaN), and input without a space fails on index 1.
    ''' </summary>
    Public Sub New(ByVal spaceSeperatedStrings As String)
        Dim SplitArray() As String = spaceSeperatedStrings.Split(" "c)
        Double.TryParse(SplitArray(0), _x)
        Double.TryParse(SplitArray(1), _y)
        If SplitArray.Count > 2 Then
            Double.TryParse(SplitArray(2), _z)
        Else
            _z = Double.NaN
        End If
        If SplitArray.Count > 3 Then
            Double.TryParse(SplitArray(3), _m)
        Else
            _m = Double.NaN
        End If

    End Sub

    ''' <summary>
    ''' Writes only X then Y (two doubles); Z and M are dropped, matching the shared reader below,
    ''' which yields NaN for both.
    ''' </summary>
    Public Sub Stream(ByVal bw As BinaryWriter)
        bw.Write(X)
        bw.Write(Y)
    End Sub

    ''' <summary>
    ''' VB evaluates the arguments left to right, so the first double read becomes X.
    ''' </summary>
    Public Shared Function Stream(ByVal br As BinaryReader) As Point
        Return New Point(br.ReadDouble(), br.ReadDouble())
    End Function

    ''' <summary>
    ''' Planar distance that ignores Z; from (0,0) to (3,4) it returns 5, and a Nothing argument
    ''' gives NaN.
    ''' </summary>
    Public Function DistanceTo(ByVal point As Point) As Double
        If point Is Nothing Then Return Double.NaN
        Return Math.Sqrt((point.X - _x) ^ 2 + (point.Y - _y) ^ 2)
    End Function

    ''' <summary>
    ''' Only x is checked up front; a NaN y still yields NaN through the arithmetic.
    ''' </summary>
    Public Function DistanceTo(ByVal x As Double, ByVal y As Double) As Double
        If Double.IsNaN(x) Then Return Double.NaN
        Return Math.Sqrt((x - _x) ^ 2 + (y - _y) ^ 2)
    End Function

    ''' <summary>
    ''' The centroid of a single point is the point itself, Z and M included.
    ''' </summary>
    Public Overrides Function Centroid() As PointM
        Return PointM()
    End Function

    ''' <summary>
    ''' Returns a new Point, so references to this instance keep the old Z.
    ''' </summary>
    Public Function SetZ(ByVal z As Double) As Point
        Return New Point(_x, _y, z, _m)
    End Function

    ''' <summary>
    ''' Use an M Aware View instead!!
    ''' </summary>
    ''' <param name="m"></param>
    ''' <returns></returns>
    Public Function SetM(ByVal m As Double) As Point
        Return New Point(_x, _y, _z, m)
    End Function

    ''' <summary>
    ''' Changes this instance in place, unlike SetZ, so HasZ, the hash and every holder of the
    ''' reference see the new value.
    ''' </summary>
    Public Sub SetZTemporary(zz As Double)
        _z = zz
    End Sub

    Public Sub SetMTemporary(mm As Double)
        _m = mm
    End Sub

    Public ReadOnly Property X() As Double
        Get
            Return _x
        End Get
    End Property

    Public ReadOnly Property Y() As Double
        Get
            Return _y
        End Get
    End Property

    Public ReadOnly Property Z() As Double
        Get
            Return _z
        End Get
    End Property

    Public ReadOnly Property M() As Double
        Get
            Return _m
        End Get
    End Property

    ''' <summary>
    ''' Packs the four fields into a PointM value; Centroid, LabelPoint, the string helpers and the
    ''' editable view all build on it.
    ''' </summary>
    Public Function PointM() As PointM
        Dim ptm As PointM
        ptm.X = _x
        ptm.Y = _y
        ptm.Z = _z
        ptm.M = _m
        Return ptm
    End Function

    ''' <summary>
    ''' All four values go into the hash, so points that differ only in Z or M hash differently.
    ''' </summary>
    Public Overrides Sub MD5HashAppend(hash As Utilities.Hash)
        hash.Add({_x, _y, _z, _m})
    End Sub

    ''' <summary>
    ''' Each value is rounded to two places (1.234 shows as 1.23), and Z and M are printed even when
    ''' they are NaN.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "{" & Math.Round(X, 2).ToString() & ", " & Math.Round(Y, 2).ToString() & ", " & Math.Round(Z, 2).ToString() & ", " & Math.Round(M, 2).ToString() & "}"
    End Function

    ''' <summary>
    ''' Unlike ToString, uses full precision and appends Z and M only when present, e.g. "1.5,2" for
    ''' a 2D point.
    ''' </summary>
    Public Overrides ReadOnly Property SummaryText As String
        Get
            Dim summaryStr As String = _x.ToString + "," + _y.ToString
            If HasZ Then summaryStr += "," + _z.ToString
            If HasM Then summaryStr += "," + _m.ToString
            Return summaryStr
        End Get
    End Property

    ''' <summary>
    ''' Exact comparison of X and Y only; any non-Point feature gives False, and a NaN coordinate
    ''' never matches because NaN is not equal to itself.
    ''' </summary>
    Public Overrides Function EqualXY(ByVal feature As Feature) As Boolean
        If TypeOf feature Is Point Then
            Dim that As Point = CType(feature, Point)
            If _x = that.X AndAlso _y = that.Y Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Each axis is tested on its own, so the match area is a square: (0,0) and (1,1) match at
    ''' tolerance 1 though they are about 1.41 apart.
    ''' </summary>
    Public Overloads Function EqualXY(feature As Feature, Tolerance As Double) As Boolean
        If TypeOf feature Is Point Then
            Dim that As Point = CType(feature, Point)
            If Math.Abs(_x - that.X) <= Tolerance AndAlso Math.Abs(_y - that.Y) <= Tolerance Then
                Return True
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Proximity is judged by PointM.CloseTo against this X and Y only.
    ''' </summary>
    Public Overrides Function Intersects(ByVal PointM As PointM, ByVal nearDistance As Double) As Boolean
        Return PointM.CloseTo(_x, _y, nearDistance)
    End Function

    Public Overrides Function Intersects(ByVal extent As Extent) As Boolean
        Return extent.Contains(Me)
    End Function

    ''' <summary>
    ''' For points, the label point is just the point itself.
    ''' </summary>
    ''' <param name="layer"></param>
    ''' <returns></returns>
    Public Overrides Function LabelPoint(ByVal layer As FeatureLayer) As PointM
        Return PointM()
    End Function

    Public Overrides ReadOnly Property HasZ() As Boolean
        Get
            Return Not Double.IsNaN(_z)
        End Get
    End Property

    Public Overrides ReadOnly Property HasM() As Boolean
        Get
            Return Not Double.IsNaN(_m)
        End Get
    End Property

    ''' <summary>
    ''' A single point's bounds collapse to its own coordinates on each axis.
    ''' </summary>
    Public Overrides ReadOnly Property MaxX() As Double
        Get
            Return _x
        End Get
    End Property

    Public Overrides ReadOnly Property MinX() As Double
        Get
            Return _x
        End Get
    End Property

    Public Overrides ReadOnly Property MaxY() As Double
        Get
            Return _y
        End Get
    End Property

    Public Overrides ReadOnly Property MinY() As Double
        Get
            Return _y
        End Get
    End Property

    Public ReadOnly Property MaxZ() As Double
        Get
            Return _z
        End Get
    End Property

    Public ReadOnly Property MinZ() As Double
        Get
            Return _z
        End Get
    End Property

    ''' <summary>
    ''' Use an M aware view instead!
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property MaxM() As Double
        Get
            Return _m
        End Get
    End Property

    ''' <summary>
    ''' Use an M aware view instead!
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property MinM() As Double
        Get
            Return _m
        End Get
    End Property

    ''' <summary>
    ''' The extent exists only when both X and Y are numbers; Z and M do not matter here.
    ''' </summary>
    Public Overrides ReadOnly Property MaxMinXYDefined() As Boolean
        Get
            If Double.IsNaN(_x) Then Return False
            If Double.IsNaN(_y) Then Return False
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPointSymbol As Boolean
        Get
            Return _UsesPointSymbol
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPen As Boolean
        Get
            Return _UsesPen
        End Get
    End Property

    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return _UsesBrush
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return _Count
        End Get
    End Property

    ''' <summary>
    ''' Formatting is delegated to PointM, so output matches that of other PointM users.
    ''' </summary>
    Public Function ToCSString() As String
        Return PointM().ToCSString
    End Function

    Public Function ToCSString(ByVal xyFormat As String, ByVal zmFormat As String) As String
        Return PointM().ToCSString(xyFormat, zmFormat)
    End Function

    Public Function ToTabSString() As String
        Return PointM().ToTabSString
    End Function

    ''' <summary>
    ''' The editable view holds a copy; edits reach no Point until its Save builds a new one.
    ''' </summary>
    Public Overrides Function GetMutableView() As IEditableFeature
        Return New PointEditable(Me)
    End Function

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return GetAvailablePlotOptions(debugMode)
    End Function

    ''' <summary>
    ''' The list is always empty, whatever debugMode is.
    ''' </summary>
    Public Shared Function GetAvailablePlotOptions(ByVal debugMode As Boolean) As List(Of PlotOption)
        GetAvailablePlotOptions = New List(Of PlotOption)

    End Function

    Public Overrides Function SetZAll(newZ As Double) As Feature
        Return New Point(X, Y, newZ, M)
    End Function

    Public Overrides Function SetMAll(newM As Double) As Feature
        Return New Point(X, Y, Z, newM)
    End Function


    ''' <summary>
    ''' One-element list, since a point has exactly one vertex.
    ''' </summary>
    Public Overrides Function GetZPerVertex() As IList(Of Double)
        Return {Z}
    End Function

    Public Overrides Function GetMPerVertex() As IList(Of Double)
        Return {M}
    End Function

    ''' <summary>
    ''' Only the first element is used; extra values are ignored, and an empty list fails at the
    ''' indexer.
    ''' </summary>
    Public Overrides Function SetZPerVertex(zs As IList(Of Double)) As Feature
        Return SetZAll(zs(0))
    End Function

    Public Overrides Function SetMPerVertex(ms As IList(Of Double)) As Feature
        Return SetMAll(ms(0))
    End Function

End Class

''' <summary>
''' Mutable view of one point: transforms rewrite the inherited fields directly, and vertex-list
''' edits either throw or do nothing.
''' </summary>
Public Class PointEditable : Inherits Point : Implements IEditableFeature


    Public Sub New(ByVal pt As Point)
        MyBase.new(pt)
    End Sub

    Public Sub New(ByVal pt As PointM)
        MyBase.new(pt)
    End Sub

    ''' <summary>
    ''' The interface Save goes through the typed Save, so callers get a new Point detached from
    ''' this view.
    ''' </summary>
    Private Function SaveFeature() As Feature Implements IEditableFeature.Save
        Return Save()
    End Function

    Public Function Save() As Point
        Return New Point(X, Y, Z, M)
    End Function

    ''' <summary>
    ''' Reads all four values back from ptm after the transform call and overwrites every field, Z
    ''' and M included.
    ''' </summary>
    Public Sub TransformFeature(ByVal transformer As Transform) Implements IEditableFeature.TransformFeature
        Dim ptm As PointM = PointM()
        transformer.TransformPointM(ptm)
        _x = ptm.X
        _y = ptm.Y
        _z = ptm.Z
        _m = ptm.M
    End Sub

    ''' <summary>
    ''' index is ignored because there is only one vertex to transform.
    ''' </summary>
    Public Sub TransformPoint(transformer As Transform, index As Integer) Implements IEditableFeature.TransformPoint
        Dim ptm As PointM = PointM()
        transformer.TransformPointM(ptm)
        _x = ptm.X
        _y = ptm.Y
        _z = ptm.Z
        _m = ptm.M
    End Sub

    ''' <summary>
    ''' A point has no vertex list, so multi-index transforms raise an exception.
    ''' </summary>
    Public Sub TransFormPoints(transformer As Transform, indexes As IList(Of Integer)) Implements IEditableFeature.TransFormPoints
        Throw New Exception("Bad TransformPoints call to Point")
    End Sub


    <ComponentModel.Browsable(False), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Public Sub Hidden()
    End Sub

    ''' <summary>
    ''' Deleting from one vertex is refused with an exception, as is the range form below.
    ''' </summary>
    Public Sub DeletePoints(indexes As IList(Of Integer)) Implements IEditableFeature.DeletePoints
        Throw New Exception("Bad DeletePoints call to Point")
    End Sub

    ''' <summary>
    ''' Inserting would turn the point into a multi-vertex shape, so it throws.
    ''' </summary>
    Public Sub InsertPoint(point As PointM, index As Integer) Implements IEditableFeature.InsertPoint
        Throw New Exception("Bad InsertPoint call to Point")
    End Sub

    ''' <summary>
    ''' index is ignored; every request returns the single vertex.
    ''' </summary>
    Public Function Point(index As Integer) As PointM Implements IEditableFeature.Point
        Return PointM()
    End Function

    ''' <summary>
    ''' Returns a one-element array whatever the indices ask for.
    ''' </summary>
    Public Function GetPoints(indices As Integer()) As PointM() Implements IEditableFeature.GetPoints
        Return {PointM()}
    End Function

    Public Sub DeletePoints(start As Integer, count As Integer) Implements IEditableFeature.DeletePoints
        Throw New Exception("Bad DeletePoints call to PointM")
    End Sub

    ''' <summary>
    ''' Both InsertPoints overloads return without changing anything, unlike InsertPoint, which
    ''' throws.
    ''' </summary>
    Public Sub InsertPoints(startIdx As Integer, points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
    End Sub

    Public Sub InsertPoints(sortedIndexes As IList(Of Integer), points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
    End Sub
End Class
