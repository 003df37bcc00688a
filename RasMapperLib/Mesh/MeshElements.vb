Imports System.IO
Imports Utility.Systems

Namespace Mesh

    ''' <summary>
    ''' A cell of a 2D mesh: its centre and the faces around it in counter-clockwise order. Faces
    ''' stays Nothing until assigned.
    ''' </summary>
    Public Structure Cell
        Public Point As Point2Double
        Public Faces As IList(Of Integer)
        ''' <summary>
        ''' Stream writes only the point and the faces, so this value is not carried through a write
        ''' and read and comes back as 0.
        ''' </summary>
        Public MinimumElevation As Single

        Public Sub New(center As Point2Double)
            Point = center
            Faces = Nothing
        End Sub

        Public Sub New(x As Double, y As Double)
            Me.New(New Point2Double(x, y))
        End Sub

        ''' <summary>
        ''' A cell counts as built as soon as Faces is set, even to an empty list.
        ''' </summary>
        Public ReadOnly Property IsInitialized As Boolean
            Get
                Return Faces IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' The face after the given face number, counter-clockwise, wrapping last to first.
        ''' </summary>
        Public Function NextCCWFaceByGlobalIndex(face As Integer) As Integer
            ' IndexOf gives -1 for a face that is not in the list, so i becomes 0 and the first
            ' face comes back rather than an error. Example: with Faces {4, 9, 12} and face 12, i
            ' is 2 + 1 = 3, which equals Count, so it wraps to 0 and the result is 4.
            Dim i = Faces.IndexOf(face) + 1
            If i = Faces.Count Then i = 0
            Return Faces(i)
        End Function

        ''' <summary>
        ''' The argument is a position in Faces, not a face number. The last position wraps to 0,
        ''' and any position past it fails in the indexer.
        ''' </summary>
        Public Function NextCCWFaceByLocalIndex(face As Integer) As Integer
            Dim i = face + 1
            If i = Faces.Count Then i = 0
            Return Faces(i)
        End Function

        Public Function NextCWFaceByGlobalIndex(face As Integer) As Integer
            ' Unlike the counter-clockwise version, a face missing from the list gives -2 here,
            ' which is not wrapped, so the indexer throws. Example: with Faces {4, 9, 12} and face
            ' 4, i is -1, which wraps to 2, and the result is 12.
            Dim i = Faces.IndexOf(face) - 1
            If i = -1 Then i = Faces.Count - 1
            Return Faces(i)
        End Function

        Public Function NextCWFaceByLocalIndex(face As Integer) As Integer
            ' Position 0 wraps to the last position.
            Dim i = face - 1
            If i = -1 Then i = Faces.Count - 1
            Return Faces(i)
        End Function

        ''' <summary>
        ''' Count, then per cell X, Y and its face array.
        ''' </summary>
        Public Shared Sub Stream(bw As BinaryWriter, cells As IList(Of Cell))
            ' Layout is an Int32 count, then for each cell two Doubles and the face array in
            ' Pipe's form. The reader below must consume them in the same order. Every cell needs
            ' Faces set before it is written, since ToArray is taken on it.
            bw.Write(cells.Count)
            For Each c In cells
                bw.Write(c.Point.X)
                bw.Write(c.Point.Y)
                Pipe.WriteArray(bw, c.Faces.ToArray())
            Next
        End Sub

        Public Shared Function Stream(br As BinaryReader) As Cell()
            ' VB array bounds are inclusive, so the upper bound is count - 1. A count of 0 gives
            ' an empty array.
            Dim cells(br.ReadInt32() - 1) As Cell
            For i = 0 To cells.Length - 1
                ' VB evaluates arguments left to right, so X is read before Y, matching the
                ' writer.
                cells(i) = New Cell(br.ReadDouble(), br.ReadDouble())
                cells(i).Faces = Pipe.ReadArray(Of Integer)(br)
            Next
            Return cells
        End Function
    End Structure

    ''' <summary>
    ''' A face between two cells, from facepoint fpA to fpB (as seen from cellA), with the points
    ''' it bends through. Indexes default to -1.
    ''' </summary>
    Public Class Face
        ''' <summary>
        ''' This differs from the -1 default, so a null face can be told apart from a face whose
        ''' cells are not set yet.
        ''' </summary>
        Private Const NullIndex As Integer = Integer.MinValue
        ''' <summary>
        ''' -1 means no facepoint is assigned yet. SetFacepoints only starts a walk from a side
        ''' where GetFPPrev still returns -1.
        ''' </summary>
        Public fpA As Integer = -1
        Public fpB As Integer = -1
        Public InternalPoints As List(Of PointM)
        Public cellA As Integer = -1
        ''' <summary>
        ''' A face built with only cellA keeps -1 here and is treated as a perimeter face until
        ''' AddVirtualCells gives it a virtual cell.
        ''' </summary>
        Public cellB As Integer = -1
        Public MinimumElevation As Single

        Public Sub New()
        End Sub

        Public Sub New(cellA As Integer, cellB As Integer)
            Me.cellA = cellA
            Me.cellB = cellB
        End Sub

        Public Shared Function NullFace() As Face
            Return New Face(NullIndex, NullIndex)
        End Function

        Public Function IsNull() As Boolean
            Return cellA = NullIndex AndAlso cellB = NullIndex
        End Function

        ''' <summary>
        ''' From cellA the face runs fpA to fpB, from cellB it runs fpB to fpA.
        ''' </summary>
        Public Function GetFPNext(cellIdx As Integer) As Integer
            ' Example: for a face with cellA 3, cellB 7, fpA 10 and fpB 11, the next facepoint is
            ' 11 seen from cell 3 and 10 seen from cell 7.
            If cellA = cellIdx Then Return fpB
            If cellB = cellIdx Then Return fpA
            Throw New ArgumentException($"Cell index '{cellIdx}' is not a member of this face.")
        End Function

        Public Function GetFPPrev(cellIdx As Integer) As Integer
            If cellA = cellIdx Then Return fpA
            If cellB = cellIdx Then Return fpB
            Throw New ArgumentException($"Cell index '{cellIdx}' is not a member of this face.")
        End Function

        ''' <summary>
        ''' The setters mirror the getters, so setting prev or next for a cell always writes the
        ''' same field that the matching getter reads for that cell.
        ''' </summary>
        Public Sub SetFPPrev(cellIdx As Integer, setTo As Integer)
            If cellA = cellIdx Then
                fpA = setTo
            ElseIf cellB = cellIdx Then
                fpB = setTo
            Else
                Throw New ArgumentException($"Cell index '{cellIdx}' is not a member of this face.")
            End If
        End Sub

        Public Sub SetFPNext(cellIdx As Integer, setTo As Integer)
            If cellA = cellIdx Then
                fpB = setTo
            ElseIf cellB = cellIdx Then
                fpA = setTo
            Else
                Throw New ArgumentException($"Cell index '{cellIdx}' is not a member of this face.")
            End If
        End Sub

        Public Function OtherCell(cellIdx As Integer) As Integer
            ' On a perimeter face, cellB is -1, so asking from cellA returns -1. SetFacepoints
            ' uses this to tell that its walk has reached the perimeter.
            If cellA = cellIdx Then Return cellB
            If cellB = cellIdx Then Return cellA
            Throw New ArgumentException($"Cell index '{cellIdx}' is not a member of this face.")
        End Function

        Public Function IsEitherCell(cellIdx As Integer) As Boolean
            Return cellA = cellIdx OrElse cellB = cellIdx
        End Function

        Public Function OtherFacepoint(fpIdx As Integer) As Integer
            If fpA = fpIdx Then Return fpB
            If fpB = fpIdx Then Return fpA
            Throw New ArgumentException($"Facepoint index '{fpIdx}' is not a member of this face.")
        End Function

        ''' <summary>
        ''' The cell both faces share, or -1.
        ''' </summary>
        Public Function CommonCell(other As Face) As Integer
            ' cellA is tested first, so two faces that share both cells return this face's cellA.
            ' Two perimeter faces that share no real cell match only on cellB = -1, which returns
            ' -1, the same as no match.
            If cellA = other.cellA OrElse cellA = other.cellB Then Return cellA
            If cellB = other.cellB OrElse cellB = other.cellA Then Return cellB
            Return -1
        End Function

        ''' <summary>
        ''' Count, then per face cellA, cellB, fpA, fpB, the minimum elevation and the internal
        ''' points.
        ''' </summary>
        Public Shared Sub Stream(bw As BinaryWriter, faces As IList(Of Face))
            ' Layout is four Int32s, a Single and then the point list. A missing list is written
            ' as an empty one so the reader always has a list to read.
            bw.Write(faces.Count)
            For Each f In faces
                bw.Write(f.cellA)
                bw.Write(f.cellB)
                bw.Write(f.fpA)
                bw.Write(f.fpB)
                bw.Write(f.MinimumElevation)
                PointM.Stream(bw, If(f.InternalPoints, New List(Of PointM)))
            Next
        End Sub

        Public Shared Function Stream(br As BinaryReader) As Face()
            Dim faces(br.ReadInt32() - 1) As Face
            For i = 0 To faces.Length - 1
                Dim f As New Face()
                f.cellA = br.ReadInt32()
                f.cellB = br.ReadInt32()
                f.fpA = br.ReadInt32()
                f.fpB = br.ReadInt32()
                f.MinimumElevation = br.ReadSingle()
                ' After a read, InternalPoints is an empty list rather than Nothing, so any test
                ' for faces without internal points has to accept both forms.
                f.InternalPoints = New List(Of PointM)(PointM.Stream(br))
                faces(i) = f
            Next
            Return faces
        End Function

        Public Overrides Function ToString() As String
            Return $"Cell: {cellA}->{cellB}, FacePoint: {fpA}->{fpB}"
        End Function
    End Class

    ''' <summary>
    ''' A face met when walking around a facepoint: its index, +1/-1 for whether it points the
    ''' same way as the walk, its bearing and whether it lies on the perimeter.
    ''' </summary>
    Public Structure FaceAroundFacePoint
        Public faceIndex As Integer
        ''' <summary>
        ''' The walk sets the sign; this structure only carries the value.
        ''' </summary>
        Public faceOrientation As Integer
        Public bearing As Double
        Public isPerimeter As Boolean

        Public Sub New(faceIndex As Integer, faceOrientation As Integer, bearing As Double, isPerimeter As Boolean)
            Me.faceIndex = faceIndex
            Me.faceOrientation = faceOrientation
            Me.bearing = bearing
            Me.isPerimeter = isPerimeter
        End Sub

        Public Shared Function CompareBearings(a As FaceAroundFacePoint, b As FaceAroundFacePoint) As Integer
            ' This has the shape of a Comparison delegate for sorting by ascending bearing.
            ' Double.CompareTo places NaN before every number.
            Return a.bearing.CompareTo(b.bearing)
        End Function
    End Structure

    ''' <summary>
    ''' A facepoint (mesh vertex) and the faces that meet at it.
    ''' </summary>
    Public Structure FacePoint
        Public Point As Point2Double
        Public Faces As IList(Of Integer)

        ''' <summary>
        ''' The point is undefined, so IsNull returns True for this value. Its Faces is Nothing.
        ''' </summary>
        Public Shared NullFacePoint As New FacePoint(Point2Double.UndefinedPoint())

        Public Sub New(pt As Point2Double)
            Point = pt
            Faces = Nothing
        End Sub

        Public Sub New(pt As PointM)
            Me.New(New Point2Double(pt))
        End Sub

        Public Sub New(x As Double, y As Double)
            Me.New(New Point2Double(x, y))
        End Sub

        Public ReadOnly Property PointM As PointM
            Get
                Return New PointM(Point)
            End Get
        End Property

        ''' <summary>
        ''' Position in Faces after the given position, wrapping.
        ''' </summary>
        Public Function CCWFaceByLocalIndex(fi As Integer) As Integer
            ' This returns a position, not a face number, unlike the Cell methods. Example: with 3
            ' faces, position 2 gives 0 and position 0 gives 1.
            Return If(fi = Faces.Count - 1, 0, fi + 1)
        End Function

        Public Function CWFaceByLocalIndex(fi As Integer) As Integer
            ' Position 0 wraps to Count - 1.
            Return If(fi > 0, fi - 1, Faces.Count - 1)
        End Function

        Public Function CCWFaceByGlobalIndex(face As Integer) As Integer
            Dim loc = Faces.IndexOf(face)
            ' Unlike the Cell methods, a face missing from the list always throws here instead of
            ' wrapping or failing in the indexer.
            If loc = -1 Then Throw New ArgumentException("This face does not belong to this facepoint.")
            Return Faces(If(loc + 1 = Faces.Count, 0, loc + 1))
        End Function

        Public Function CWFaceByGlobalIndex(face As Integer) As Integer
            Dim loc = Faces.IndexOf(face)
            If loc = -1 Then Throw New ArgumentException("This face does not belong to this facepoint.")
            Return Faces(If(loc = 0, Faces.Count - 1, loc - 1))
        End Function

        Public Function IsNull() As Boolean
            Return Point.IsUndefined()
        End Function

        Public Shared Sub Stream(bw As BinaryWriter, fps As IList(Of FacePoint))
            ' This has the same layout as Cell.Stream: an Int32 count, then for each facepoint X
            ' and Y as Doubles and the face array.
            bw.Write(fps.Count)
            For Each fp In fps
                bw.Write(fp.Point.X)
                bw.Write(fp.Point.Y)
                Pipe.WriteArray(bw, fp.Faces.ToArray())
            Next
        End Sub

        Public Shared Function Stream(br As BinaryReader) As FacePoint()
            Dim fps(br.ReadInt32() - 1) As FacePoint
            For i = 0 To fps.Length - 1
                fps(i) = New FacePoint(br.ReadDouble(), br.ReadDouble())
                fps(i).Faces = Pipe.ReadArray(Of Integer)(br)
            Next
            Return fps
        End Function
    End Structure

    ''' <summary>
    ''' A 2D vector (velocity, normal ...). NoData (NaN, NaN) marks a missing value and equals
    ''' itself.
    ''' </summary>
    Public Structure Vector2D
        Public X As Double
        Public Y As Double

        ''' <summary>
        ''' Any code that tests for a missing value has to compare with NoData using the operators
        ''' below, because a direct NaN compare is never equal.
        ''' </summary>
        Public Shared ReadOnly NoData As New Vector2D(Double.NaN, Double.NaN)

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property Magnitude As Double
            Get
                Return Math.Sqrt(X * X + Y * Y)
            End Get
        End Property

        Public Shared Operator =(a As Vector2D, b As Vector2D) As Boolean
            ' NaN compares unequal to itself in IEEE arithmetic, so each component is also equal
            ' when both sides are NaN. This is what makes NoData = NoData True. A vector with one
            ' NaN component equals only another vector with NaN in the same component and the same
            ' other value.
            Return (a.X = b.X OrElse (Double.IsNaN(a.X) AndAlso Double.IsNaN(b.X))) AndAlso
                   (a.Y = b.Y OrElse (Double.IsNaN(a.Y) AndAlso Double.IsNaN(b.Y)))
        End Operator

        Public Shared Operator <>(a As Vector2D, b As Vector2D) As Boolean
            Return Not a = b
        End Operator

        Public Shared Operator +(a As Vector2D, b As Vector2D) As Vector2D
            Return New Vector2D(a.X + b.X, a.Y + b.Y)
        End Operator

        ''' <summary>
        ''' Only the scalar-on-the-left form is defined. The Single is widened to Double before
        ''' multiplying.
        ''' </summary>
        Public Shared Operator *(s As Single, v As Vector2D) As Vector2D
            Return New Vector2D(s * v.X, s * v.Y)
        End Operator

        Public Shared Operator /(v As Vector2D, s As Single) As Vector2D
            ' Division by zero follows IEEE rules and gives infinities or NaN rather than
            ' throwing.
            Return New Vector2D(v.X / s, v.Y / s)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Vector2D AndAlso Me = DirectCast(obj, Vector2D)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(X, Y)
        End Function

        Public Overrides Function ToString() As String
            Return $"({X}, {Y})"
        End Function
    End Structure

    ''' <summary>
    ''' A segment between two plain XY points.
    ''' </summary>
    Public Structure Segment2Double
        Public A As Point2Double
        Public B As Point2Double

        Public Sub New(a As Point2Double, b As Point2Double)
            Me.A = a
            Me.B = b
        End Sub
    End Structure

    ''' <summary>
    ''' The velocity at a facepoint for each face that meets there.
    ''' </summary>
    Public Structure FacePointVels
        Public Velocity As Vector2D()

        Public Sub New(vel As Vector2D())
            Velocity = vel
        End Sub

        Public Function Copy() As FacePointVels
            ' Vector2D is a structure, so ToArray copies each value, and changes to the copy never
            ' reach the original array.
            Return New FacePointVels(Velocity.ToArray())
        End Function
    End Structure

    ''' <summary>
    ''' Values on the two sides of a face and how its cells are connected hydraulically; None and
    ''' Levee mean not connected.
    ''' </summary>
    Public Structure FaceValues
        Public ValueA As Single
        Public ValueB As Single
        Public HydraulicConnection As HydraulicConnection

        Public ReadOnly Property IsHydraulicallyConnected As Boolean
            Get
                ' Any HydraulicConnection value other than these two counts as connected.
                Return HydraulicConnection <> HydraulicConnection.None AndAlso HydraulicConnection <> HydraulicConnection.Levee
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Least-squares velocity from face-normal components: the adds sum n nᵀ into
    ''' [A11 A12; A12 A22], Complete inverts it (by its determinant; all-parallel normals give
    ''' 1/count on the diagonal), and Compute applies the inverse to (B1, B2). Complete is called
    ''' once, after the last add.
    ''' </summary>
    Public Structure FaceVelocityCoef
        ''' <summary>
        ''' Before Complete these fields hold running sums of the normal products. After Complete
        ''' they hold those sums divided by the determinant, which Compute turns into the inverse.
        ''' </summary>
        Public A11 As Double
        Public A22 As Double
        Public A12 As Double
        Private _ct As Integer

        Public Sub AddFaceNormal(norm As Vector2D)
            A11 += norm.X * norm.X
            A22 += norm.Y * norm.Y
            A12 += norm.X * norm.Y
            _ct += 1
        End Sub

        Public Sub AddWeightedFaceNormal(norm As Vector2D, wK As Single)
            ' The weight scales each product, but _ct still counts one per call. That count only
            ' matters in the determinant-zero branch of Complete.
            A11 += norm.X * norm.X * wK
            A22 += norm.Y * norm.Y * wK
            A12 += norm.X * norm.Y * wK
            _ct += 1
        End Sub

        Public Sub Complete()
            ' Example: normals (1, 0) and (0, 1) give A11 1, A22 1, A12 0 and det 1. Two normals
            ' (1, 0) give A11 2, A22 0, A12 0, and det is exactly 0.
            Dim det = A11 * A22 - A12 * A12
            If det = 0 Then
                ' When no normal was added, the determinant is 0 and there is nothing to average,
                ' so this throws.
                If _ct = 0 Then Throw New Exception("No inputs for the coefficient matrix")
                ' Continuing the parallel example with count 2, A11 and A22 become 0.5, so
                ' Compute(b1, b2) returns (0.5 b1, 0.5 b2), the mean of the summed components.
                A11 = 1.0 / _ct
                A12 = 0
                A22 = 1.0 / _ct
                Return
            End If
            Dim factor = 1.0 / det
            A11 *= factor
            A22 *= factor
            A12 *= factor
        End Sub

        Public Function Compute(b1 As Double, b2 As Double) As Vector2D
            ' The inverse of [A11 A12; A12 A22] is [A22 -A12; -A12 A11] over the determinant. The
            ' diagonal is swapped here instead of in Complete. Example: with the perpendicular
            ' normals above, Compute(b1, b2) returns (b1, b2).
            Return New Vector2D(A22 * b1 - A12 * b2, -A12 * b1 + A11 * b2)
        End Function
    End Structure

End Namespace
