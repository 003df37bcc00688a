Public Class AffineFeatureLayer
    Inherits FeatureLayer

#Region "Constructors"

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    Public Sub New(name As String, useFeatureTable As DataTable)
        MyBase.New(name, useFeatureTable)
    End Sub

#End Region

#Region "Edit An Ellipse Affine Parameters"

    ''' <summary>
    ''' Checks a point proximity to the modification bounding box of the fid,
    ''' then forwards the query to the spatial index of the modification bounding box 
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <param name="pt"></param>
    ''' <returns>
    ''' -1 if no point found
    ''' 9 for the rotation point
    ''' otherwise the index of the corresponding point on the modification bounding box
    ''' </returns>
    Public Overridable Function SpatialQueryModificationBoundingBox(fid As Integer, pt As PointM, dist As Double) As Integer
        'Return -1 if not visible
        If Not AffineFeature(fid).UseModificationBoundingBox Then Return -1

        'Return -1 if modification bounding box is empty
        Dim af As AffineFeature = AffineFeature(fid)
        ' A missing or empty box means there is nothing to hit, so the query returns -1 instead of
        ' failing.
        Dim mbb As Polyline = af.ModificationBoundingBox
        If mbb Is Nothing Then Return -1
        If mbb.Count = 0 Then Return -1

        'Check for the rotation point, value of ptVal = 9
        Dim rp As PointM = af.MMBBRotationPoint 'rotation point
        ' The rotation point is tested before the box points, so when both lie within dist of the
        ' click, 9 is returned.
        If rp.CloseTo(pt, dist) Then Return 9

        'Get the spatial index of the modification bounding box
        Dim si As SpatialIndex(Of Integer) = mbb.GetPointSpatialIndex
        If si Is Nothing Then Return -1

        'Find if user click is close to any edit points
        Dim fids As List(Of Integer) = si.GetElements(pt.X, pt.Y, dist, True)
        For Each ptVal As Integer In fids
            If mbb.PointM(ptVal).CloseTo(pt, dist) Then
                Return ptVal
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Affine feature with fid as int
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <returns></returns>
    Public Function AffineFeature(fid As Integer) As AffineFeature
        ' CType throws InvalidCastException if the feature at fid is not an AffineFeature.
        Return CType(Feature(fid), AffineFeature)
    End Function

    ''' <summary>
    ''' Resets the modification bounding box as axis aligned if feature geometry was changed by additions, removals, or modifications of geometry
    ''' </summary>
    ''' <param name="args"></param>
    Protected Overrides Sub OnFeatureChanged(ByVal args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        'Make axis aligned modification bounding box if feature has changed.
        If args.ChangeType <> FeatureChangedType.FeatureDeleted Then
            For Each fid As Integer In args.FeatureIndicesChanged
                Dim af As AffineFeature = AffineFeature(fid)
                af.MakeModificationBoundingBox(af.Center)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gets the rotation of the specified affine feature.
    ''' </summary>
    ''' <param name="fid">The feature identifier.</param>
    ''' <returns>The rotation value in radians.</returns>
    Public Function GetAngleRotation(ByVal fid As Integer) As Double
        Return AffineFeature(fid).AngleRotation
    End Function

#End Region

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return New List(Of Type) From {GetType(AffineFeature)}
    End Function

    Public Overloads Function AddFeature(afFeature As AffineFeature) As DataRow
        Return MyBase.AddFeature(afFeature)
    End Function

    Default Public ReadOnly Property Item(index As Integer) As Ellipse
        Get
            Return AffineFeature(index)
        End Get
    End Property

End Class
