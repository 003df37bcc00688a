''' <summary>
''' A shape feature defined in its own frame (half width along local X, half height along local
''' Y) and placed by a centre and a rotation in degrees (counter-clockwise). Its outline is the
''' polygon the feature draws and tests with; the modification bounding box is the rotated box
''' with the edit handles (ModificationBoundingBoxIndices) plus a rotation handle above it.
''' </summary>
Public MustInherit Class AffineFeature
    Inherits Polygon

    Public ReadOnly Property Center As PointM
    Public ReadOnly Property AngleRotation As Double
    Protected ReadOnly _halfWidth As Double
    Protected ReadOnly _halfHeight As Double
    Public Property UseModificationBoundingBox As Boolean = True
    Public ReadOnly Property ModificationBoundingBox As Polyline
    Public ReadOnly Property MMBBRotationPoint As PointM

    ''' <summary>
    ''' localOutline is in the shape's own frame, centred on (0, 0).
    ''' </summary>
    Protected Sub New(localOutline As PointMs, center As PointM, angleRotationDegrees As Double, halfWidth As Double, halfHeight As Double)
        MyBase.New(Place(localOutline, center, angleRotationDegrees))
        Me.Center = center
        AngleRotation = angleRotationDegrees
        _halfWidth = halfWidth
        _halfHeight = halfHeight
        MakeModificationBoundingBox(center)
    End Sub

    Private Shared Function Place(localOutline As PointMs, center As PointM, angleDeg As Double) As PointMs
        Dim moved As New PointMs(localOutline.Select(Function(p) New PointM(p.X + center.X, p.Y + center.Y)))
        Return RotatePointsAroundCenterPoint(moved, center, angleDeg)
    End Function

    ''' <summary>
    ''' The points turned counter-clockwise by the angle (degrees) about the centre.
    ''' </summary>
    Public Shared Function RotatePointsAroundCenterPoint(points As PointMs, center As PointM, angleDegrees As Double) As PointMs
        Dim a = angleDegrees * Math.PI / 180
        Dim c = Math.Cos(a), s = Math.Sin(a)
        Return New PointMs(points.Select(Function(p)
                                             Dim dx = p.X - center.X, dy = p.Y - center.Y
                                             Return New PointM(center.X + dx * c - dy * s, center.Y + dx * s + dy * c, p.Z, p.M)
                                         End Function))
    End Function

    ''' <summary>
    ''' Rebuilds the handle box about the given centre: nine points clockwise from the upper left
    ''' (ModificationBoundingBoxIndices 0 to 8, the last closing the box) and the rotation handle
    ''' a fifth of the height above the upper midside.
    ''' </summary>
    Public Sub MakeModificationBoundingBox(center As PointM)
        Dim w = _halfWidth, h = _halfHeight
        Dim local As New PointMs From {
            New PointM(-w, h), New PointM(0, h), New PointM(w, h), New PointM(w, 0), New PointM(w, -h),
            New PointM(0, -h), New PointM(-w, -h), New PointM(-w, 0), New PointM(-w, h)}
        _ModificationBoundingBox = New Polyline(Place(local, center, AngleRotation))
        _MMBBRotationPoint = Place(New PointMs From {New PointM(0, h * 1.2)}, center, AngleRotation)(0)
    End Sub

End Class

''' <summary>
''' An ellipse (or its top or bottom half) of radii RadiusX and RadiusY about its centre.
''' </summary>
Public Class Ellipse
    Inherits AffineFeature

    Private Const Segments As Integer = 72
    Public ReadOnly Property RadiusX As Double
    Public ReadOnly Property RadiusY As Double
    Public ReadOnly Property Section As EllipseSection

    Public Sub New(x As Double, y As Double, radiusX As Double, radiusY As Double, angleRotation As Double, section As EllipseSection)
        MyBase.New(Outline(radiusX, radiusY, section), New PointM(x, y), angleRotation, radiusX, radiusY)
        Me.RadiusX = radiusX
        Me.RadiusY = radiusY
        Me.Section = section
    End Sub

    Private Shared Function Outline(rx As Double, ry As Double, section As EllipseSection) As PointMs
        Dim a0 = If(section = EllipseSection.Bottom, Math.PI, 0.0)
        Dim sweep = If(section = EllipseSection.All, 2 * Math.PI, Math.PI)
        Dim n = If(section = EllipseSection.All, Segments, Segments \ 2)
        Dim pts As New PointMs
        For i = 0 To n
            Dim t = a0 + sweep * i / n
            pts.Add(New PointM(rx * Math.Cos(t), ry * Math.Sin(t)))
        Next
        Return pts
    End Function

    Public Overloads Shared Function IsValid(e As Ellipse) As Boolean
        Return e IsNot Nothing AndAlso e.RadiusX > 0 AndAlso e.RadiusY > 0
    End Function
End Class

''' <summary>
''' A rectangle of Width by Height about its centre.
''' </summary>
Public Class RectangleFeature
    Inherits AffineFeature

    Public ReadOnly Property Width As Double
    Public ReadOnly Property Height As Double

    Public Sub New(x As Double, y As Double, width As Double, height As Double, angleRotation As Double)
        MyBase.New(Outline(width / 2, height / 2), New PointM(x, y), angleRotation, width / 2, height / 2)
        Me.Width = width
        Me.Height = height
    End Sub

    Friend Shared Function Outline(w As Double, h As Double) As PointMs
        Return New PointMs From {New PointM(-w, h), New PointM(w, h), New PointM(w, -h), New PointM(-w, -h)}
    End Function

    Public Overloads Shared Function IsValid(r As RectangleFeature) As Boolean
        Return r IsNot Nothing AndAlso r.Width > 0 AndAlso r.Height > 0
    End Function
End Class

''' <summary>
''' A triangle given by its corners relative to its centre.
''' </summary>
Public Class Triangle
    Inherits AffineFeature

    Public ReadOnly Property PointA As Point
    Public ReadOnly Property PointB As Point
    Public ReadOnly Property PointC As Point

    Public Sub New(center As PointM, a As Point, b As Point, c As Point, angleRotation As Double)
        MyBase.New(New PointMs From {New PointM(a.X, a.Y), New PointM(b.X, b.Y), New PointM(c.X, c.Y)}, center, angleRotation,
                   (Math.Max(a.X, Math.Max(b.X, c.X)) - Math.Min(a.X, Math.Min(b.X, c.X))) / 2,
                   (Math.Max(a.Y, Math.Max(b.Y, c.Y)) - Math.Min(a.Y, Math.Min(b.Y, c.Y))) / 2)
        PointA = a
        PointB = b
        PointC = c
    End Sub

    Public ReadOnly Property Width As Double
        Get
            Return 2 * _halfWidth
        End Get
    End Property

    Public ReadOnly Property Height As Double
        Get
            Return 2 * _halfHeight
        End Get
    End Property
    Public Overloads Shared Function IsValid(t As Triangle) As Boolean
        Return t IsNot Nothing AndAlso t.IsValid()
    End Function
End Class

''' <summary>
''' A bridge pier seen from above: a body Width wide and BodyHeight long about the centre, with
''' an optional cap on the upstream (top) and downstream (bottom) ends, each a half ellipse or a
''' triangle as wide as the body and reaching the cap length beyond its end. Its outline is the
''' body rectangle.
''' </summary>
Public Class Pier
    Inherits AffineFeature

    Public Enum CapType
        Ellipse = 0
        Triangle = 1
    End Enum

    Public ReadOnly Property Body As RectangleFeature
    Public ReadOnly Property TopCap As AffineFeature
    Public ReadOnly Property BottomCap As AffineFeature

    Public Shared Function IntToCapType(value As Integer) As CapType
        Return If(value = 1, CapType.Triangle, CapType.Ellipse)
    End Function

    ''' <summary>
    ''' A cap (or the body) of zero length is left out (Nothing).
    ''' </summary>
    Public Sub New(center As PointM, angleRotation As Double, width As Double, bodyHeight As Double,
                   bottomCapLength As Double, bottomCapType As CapType, topCapLength As Double, topCapType As CapType)
        MyBase.New(RectangleFeature.Outline(width / 2, bodyHeight / 2), center, angleRotation, width / 2, bodyHeight / 2 + Math.Max(topCapLength, bottomCapLength))
        If bodyHeight > 0 Then _Body = New RectangleFeature(center.X, center.Y, width, bodyHeight, angleRotation)
        _TopCap = MakeCap(center, angleRotation, width, bodyHeight / 2, topCapLength, topCapType, EllipseSection.Top)
        _BottomCap = MakeCap(center, angleRotation, width, -bodyHeight / 2, bottomCapLength, bottomCapType, EllipseSection.Bottom)
    End Sub

    Public Overloads Shared Function IsValid(p As Pier) As Boolean
        Return p IsNot Nothing AndAlso p.IsValid()
    End Function

    Private Shared Function MakeCap(center As PointM, angle As Double, width As Double, offset As Double, length As Double, type As CapType, section As EllipseSection) As AffineFeature
        If Not length > 0 Then Return Nothing
        Dim at = RotatePointsAroundCenterPoint(New PointMs From {New PointM(center.X, center.Y + offset)}, center, angle)(0)
        If type = CapType.Ellipse Then Return New Ellipse(at.X, at.Y, width / 2, length, angle, section)
        ' The triangle is centred on the body's end and twice the cap length tall, so its apex
        ' lies the cap length beyond the end and Height / 2 gives the cap length back.
        Dim apex = If(section = EllipseSection.Top, length, -length)
        Return New Triangle(at, New Point(-width / 2, -apex), New Point(width / 2, -apex), New Point(0, apex), angle)
    End Function
End Class
