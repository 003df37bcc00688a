''' <summary>
''' Semi-immutable class wraps the concept of a 2D affine transform
''' </summary>
Public MustInherit Class Transform

    ''' <summary>
    ''' Changes the point in place through ByRef rather than returning a new point.
    ''' </summary>
    Public MustOverride Sub TransformPointM(ByRef PointM As PointM)
    ''' <summary>
    ''' Returns a transform that undoes this one when it is applied afterward.
    ''' </summary>
    Public MustOverride Function InverseTransform() As Transform

End Class


''' <summary>
''' Semi-immutable class wraps the concept of a 2d translation
''' </summary>
Public Class Translate
    Inherits Transform

    ''' <summary>
    ''' A NaN delta means that coordinate is left untouched.
    ''' </summary>
    Private _dx, _dy, _dz, _dm As Double

    ''' <summary>
    ''' The shorter constructors pass NaN for the missing deltas, so Z and M stay unchanged.
    ''' </summary>
    Public Sub New(dx As Double, dy As Double)
        Me.New(dx, dy, Double.NaN, Double.NaN)
    End Sub

    Public Sub New(dx As Double, dy As Double, dz As Double)
        Me.New(dx, dy, dz, Double.NaN)
    End Sub

    Public Sub New(dx As Double, dy As Double, dz As Double, dm As Double)
        _dx = dx : _dy = dy : _dz = dz : _dm = dm
    End Sub

    Public ReadOnly Property DeltaX As Double
        Get
            Return Me._dx
        End Get
    End Property

    Public ReadOnly Property DeltaY As Double
        Get
            Return Me._dy
        End Get
    End Property

    Public ReadOnly Property DeltaZ As Double
        Get
            Return Me._dz
        End Get
    End Property

    Public ReadOnly Property DeltaM As Double
        Get
            Return Me._dm
        End Get
    End Property

    ''' <summary>
    ''' Translate(2, -1) applied to (10, 5, Z=3) gives (12, 4, 3), because the NaN Z delta skips Z.
    ''' A NaN coordinate is also skipped and stays NaN.
    ''' </summary>
    Public Overrides Sub TransformPointM(ByRef PointM As PointM)
        If Not Double.IsNaN(_dx) AndAlso Not Double.IsNaN(PointM.X) Then PointM.X += _dx
        If Not Double.IsNaN(_dy) AndAlso Not Double.IsNaN(PointM.Y) Then PointM.Y += _dy
        If Not Double.IsNaN(_dz) AndAlso Not Double.IsNaN(PointM.Z) Then PointM.Z += _dz
        If Not Double.IsNaN(_dm) AndAlso Not Double.IsNaN(PointM.M) Then PointM.M += _dm
    End Sub

    ''' <summary>
    ''' Negating NaN still gives NaN, so components left unchanged stay unchanged in the inverse
    ''' too.
    ''' </summary>
    Public Overrides Function InverseTransform() As Transform
        Return New Translate(-_dx, -_dy, -_dz, -_dm)
    End Function

End Class
