' Keeps a polygon layer's features split into two sets, lakes and islands, and uses the current
' mode to decide which set a newly added or edited polygon joins. A ring is reversed when its
' signed area has the wrong sign for that set. Bulk loads bypass the mode: they raise
' IgnoreLakeIslandModeSemaphore and sort each part only by the sign of its area. OnFeatureChanging
' pulls an edited polygon out of both sets and OnFeatureChanged puts its new shape back, so the
' sets follow feature edits. Hit testing is limited to the set of the current mode.
Imports Geospatial.Core

''' <summary>
''' This is a hub class for managing polygonal geometry that is both a lake or an island
''' it has lookups for lake mode and island mode which are used for determining whether leftover
''' "void" polygons are islands (inside a bigger lake), or lakes
''' </summary>
Public Class LakeIslandFeatureLayer
    Inherits PolygonFeatureLayer
    ''' <summary>
    ''' Kept in step with the layer's features by the change handlers below.
    ''' </summary>
    Private _lakes As New HashSet(Of Polygon)
    Private _islands As New HashSet(Of Polygon)

    ''' <summary>
    ''' Starts in lake mode; IsInIslandMode is its negation, so exactly one mode is active at a
    ''' time.
    ''' </summary>
    Private _lakeMode As Boolean = True

    Public ReadOnly Property Lakes As HashSet(Of Polygon)
        Get
            ' Returns a copy, so callers cannot add to or remove from the internal set.
            Return New HashSet(Of Polygon)(_lakes)
        End Get
    End Property

    Public ReadOnly Property Islands As HashSet(Of Polygon)
        Get
            Return New HashSet(Of Polygon)(_islands)
        End Get
    End Property

    Public ReadOnly Property IsInLakeMode As Boolean
        Get
            Return _lakeMode
        End Get
    End Property

    Public ReadOnly Property IsInIslandMode As Boolean
        Get
            Return Not _lakeMode
        End Get
    End Property

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New()
        MyBase.New("Lakes and Islands")
    End Sub

    ''' <summary>
    ''' While above zero, added features are classified by the sign of their area instead of by the
    ''' current mode; a counter rather than a flag lets nested bulk loads each raise and lower it.
    ''' </summary>
    Public IgnoreLakeIslandModeSemaphore As Integer = 0

    Public Sub CreateLakesAndIslandsFromParts(pgonParts As IList(Of Polygon))
        IgnoreLakeIslandModeSemaphore += 1
        ' Parts are added largest signed area first, so positive-area parts (lakes) come before
        ' negative-area ones (islands); e.g. areas 50, -10, 200 are added as 200, 50, -10, giving
        ' two lakes and one island.
        Me.AddFeatureRange(New List(Of Feature)(From pgon In pgonParts Order By pgon.Area Descending))
        IgnoreLakeIslandModeSemaphore -= 1
    End Sub

    Public Sub CreateLakesAndIslandsFromComplexPolygon(pgon As Polygon)
        ' Splits the multipart polygon into single parts, which then go through the sign-based
        ' bulk load.
        Dim polyParts = pgon.ExplodeMultipartPolygon(False)
        CreateLakesAndIslandsFromParts(polyParts)
    End Sub

    Public Function GetComplexPolygonFromLakesAndIslands() As Polygon
        ' Merges islands then lakes back into one multipart polygon, each part keeping the ring
        ' direction stored for it.
        Dim allParts As New List(Of Polygon)
        For Each island In _islands
            allParts.Add(island)
        Next
        For Each lake In _lakes
            allParts.Add(lake)
        Next
        Return RasMapperLib.Polygon.MergeToMultipartPolygon(allParts)
    End Function

    Public Sub ClearLakesAndIslands()
        Me.DeleteAllFeatures()
        ' The sets are also cleared directly, so they end empty whatever the delete notifications
        ' removed.
        _lakes.Clear()
        _islands.Clear()
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each fid In args.FeatureIndicesChanged
                If IgnoreLakeIslandModeSemaphore > 0 Then
                    ' Negative signed area marks an island; zero or positive marks a lake.
                    If Me.Polygon(fid).Area < 0 Then
                        _islands.Add(Me.Polygon(fid))
                    Else
                        _lakes.Add(Me.Polygon(fid))
                    End If
                ElseIf IsInLakeMode Then
                    If Me.Polygon(fid).Area < 0 Then
                        ' A negative polygon added in lake mode is reversed, so lakes added this
                        ' way have non-negative area; the reversed polygon stored by SetFeature is
                        ' what joins the set.
                        _lakes.Remove(Me.Polygon(fid))
                        Me.SetFeature(fid, Me.Polygon(fid).Reverse)
                    End If
                    _lakes.Add(Me.Polygon(fid))
                ElseIf IsInIslandMode Then
                    ' Island mode mirrors this: a positive polygon is reversed so it is recorded
                    ' with negative area.
                    If Me.Polygon(fid).Area > 0 Then
                        _islands.Remove(Me.Polygon(fid))
                        Me.SetFeature(fid, Me.Polygon(fid).Reverse)
                    End If
                    _islands.Add(Me.Polygon(fid))
                End If
            Next
        ElseIf args.ChangeType = FeatureChangedType.FeatureDeleted Then
            ' Deleted features are matched by the polygon objects carried in the event rather than
            ' by index.
            For Each pgon As Polygon In args.FeaturesDeleted
                If _islands.Contains(pgon) Then
                    _islands.Remove(pgon)
                End If
                If _lakes.Contains(pgon) Then
                    _lakes.Remove(pgon)
                End If
            Next
        ElseIf args.ChangeType = FeatureChangedType.FeatureModified Then
            For Each fid In args.FeatureIndicesChanged
                ' The old shape was removed from both sets in OnFeatureChanging; the new shape
                ' joins the set of the current mode, whichever set it was in before.
                If IsInLakeMode Then
                    _lakes.Add(Me.Polygon(fid))
                ElseIf IsInIslandMode Then
                    _islands.Add(Me.Polygon(fid))
                End If
            Next
        End If
    End Sub

    Protected Overrides Sub OnFeatureChanging(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanging(args)
        If args.ChangeType = FeatureChangedType.FeatureModified Then
            For Each fid In args.FeatureIndicesChanged
                ' Runs before the edit, while Me.Polygon(fid) still returns the shape held in the
                ' sets.
                Dim pgon = Me.Polygon(fid)
                If _islands.Contains(pgon) Then
                    _islands.Remove(pgon)
                End If
                If _lakes.Contains(pgon) Then
                    _lakes.Remove(pgon)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only polygons in the current mode's set can be hit, so lakes cannot be hit in island mode
    ''' and islands cannot be hit in lake mode.
    ''' </summary>
    Public Overrides Function FeatureIsHitTestable(fid As Integer) As Boolean
        If IsInLakeMode Then
            Return _lakes.Contains(Me.Polygon(fid))
        Else
            Return _islands.Contains(Me.Polygon(fid))
        End If
    End Function
End Class
