' Cuts a terrain profile along a polyline only when it is asked for, and caches it together with
' the terrain layer it came from. The terrain comes either from a fixed TerrainLayer or from a
' RASGeometry's current Terrain. The cache is rebuilt when that terrain reference changes. After
' each cut, the optional rounding and point-count filter are applied through SetAndFilterProfile.
' Set them up before the first Count or GetProfile call, because a cached profile is not filtered
' again. The shared GetProfiles gathers stale infos into one ComputeProfiles call and refreshes
' each of them.
Imports Utility.Extensions
Public Class TerrainQueryProfileInfo
    Implements IProfileInfo
    Dim _stationOffset As Single = 0.0
    Dim _geomLayer As RASGeometry
    ''' <summary>
    ''' Has two roles: it is the source terrain for the TerrainLayer constructor, and
    ''' MarkProfileUpdated also uses it to record which terrain the cached profile was cut from.
    ''' </summary>
    Dim _trLayer As TerrainLayer
    Dim _pline As Polyline
    Dim _profile As Profile
    Dim _filterTolerance As Double
    ''' <summary>
    ''' 0 means no point-count filtering.
    ''' </summary>
    Dim _pointCountFilter As Integer = 0
    ''' <summary>
    ''' -1 means no rounding; both decimal-place settings must be at least 0 for rounding to run.
    ''' </summary>
    Dim _horizontalDecimalPlaces As Integer = -1
    Dim _verticalDecimalPlaces As Integer = -1

    Public Sub New(ByVal pline As Polyline, ByVal tlayer As TerrainLayer, Optional filterTolerance As Double = 0.01)
        _pline = pline
        _trLayer = tlayer
        _filterTolerance = filterTolerance
    End Sub

    Public Sub New(ByVal pline As Polyline, ByVal geomLayer As RASGeometry)
        _pline = pline
        _geomLayer = geomLayer
        ' The geometry's tolerance is read once here; later changes to it are not picked up.
        _filterTolerance = geomLayer.FilterToleranceZ
    End Sub

    Public Sub AttachFilterer(Optional pointCount As Integer = 0)
        If pointCount > 0 Then
            _pointCountFilter = pointCount
        Else
            ' A count of zero or less falls back to the shared maximum point count for cross
            ' sections.
            _pointCountFilter = SharedData.MaxNumberOfPointsOnXS
        End If
    End Sub

    Public Sub AttachDecimalPlaces(horizontalDP As Integer, verticalDP As Integer)
        _horizontalDecimalPlaces = horizontalDP
        _verticalDecimalPlaces = verticalDP
    End Sub

    Public ReadOnly Property Count As Integer Implements IProfileInfo.Count
        Get
            ' Reading Count can trigger a full terrain cut.
            ComputeProfileIfNeeded()
            If _profile Is Nothing Then
                Return 0
            Else
                Return _profile.Count
            End If
        End Get
    End Property

    Public ReadOnly Property FirstStation As Single Implements IProfileInfo.FirstStation
        Get
            Return 0.0
        End Get
    End Property

    Public ReadOnly Property LastStation As Single Implements IProfileInfo.LastStation
        Get
            Return _pline.Length
        End Get
    End Property

    Public ReadOnly Property ShouldAdjustToZeroStationing As Boolean Implements IProfileInfo.ShouldAdjustToZeroStationing
        Get
            Return True
        End Get
    End Property

    Public Function GetProfile() As Profile Implements IProfileInfo.GetProfile
        ComputeProfileIfNeeded()
        Return _profile
    End Function

    Public Function ProfileNeedsUpdate() As Boolean
        ' Compares references. With the TerrainLayer constructor the current and recorded terrain
        ' are always the same object, so after the first cut only a missing profile causes a
        ' recompute.
        If _profile Is Nothing OrElse GetCurrentAssociatedTerrain() IsNot GetTerrainFromProfile() Then
            Return True
        End If
        Return False
    End Function

    Private Sub ComputeProfileIfNeeded()
        If ProfileNeedsUpdate() Then
            ComputeProfile()
        End If
    End Sub

    Private Sub ComputeProfile()
        Dim profTerrain As TerrainLayer = GetCurrentAssociatedTerrain()
        Dim pf As Profile = Nothing
        ' With no terrain or missing source files, an empty profile is cached instead. It stays
        ' cached until the associated terrain changes.
        If profTerrain IsNot Nothing AndAlso profTerrain.AllSourceFilesExist() Then
            pf = profTerrain.ComputeProfile(_pline, _filterTolerance, True)
        Else
            pf = New Profile(SharedData.LengthUnits, SharedData.LengthUnits)
        End If
        SetAndFilterProfile(pf)
    End Sub

    Public Sub SetAndFilterProfile(pf As Profile)
        _profile = pf
        'Take out the decimal places
        If _horizontalDecimalPlaces >= 0 AndAlso _verticalDecimalPlaces >= 0 Then
            ' Rounding runs before point filtering, so the filter works on the rounded values.
            _profile = _profile.RoundData(_horizontalDecimalPlaces, _verticalDecimalPlaces)
        End If
        If _pointCountFilter > 0 Then
            _profile = _profile.FilterXYIterative(10, _pointCountFilter, 0.000001)
        End If
        ' Records the terrain used, so the next ProfileNeedsUpdate returns False until it changes.
        MarkProfileUpdated()
    End Sub

    ''' <summary>
    ''' Given a bunch of profile infos, this uses the slightly more efficient profiles vs blocks mapping to 
    ''' generate profiles
    ''' </summary>
    ''' <param name="pfInfos">Collection of Profile Infos</param>
    ''' <param name="trLayer">Optional. Use only if you KNOW all of the profile infos should come from the same terrain</param>
    Public Shared Function GetProfiles(pfInfos As List(Of TerrainQueryProfileInfo), Optional trLayer As TerrainLayer = Nothing) As List(Of Profile)
        Dim results As New List(Of Profile)
        Dim idxNeedsProcess As New List(Of Integer)
        Dim plinesNeedsProcess As New List(Of Polyline)
        For i = 0 To pfInfos.Count - 1
            Dim pfI = pfInfos(i)
            If pfI.ProfileNeedsUpdate() Then
                idxNeedsProcess.Add(i)
                plinesNeedsProcess.Add(pfI._pline)
                ' Placeholders keep results aligned with pfInfos and give it its final size before
                ' the parallel loop writes to it.
                results.Add(Nothing)
            Else
                results.Add(pfI._profile)
            End If
        Next
        'Now we need to run each one of these that needs to be processed
        If idxNeedsProcess.Count > 0 Then
            ' Only the first info's terrain and tolerance are used for the whole batch.
            If trLayer Is Nothing Then trLayer = pfInfos.First.GetCurrentAssociatedTerrain()
            If trLayer Is Nothing Then
                ' Without a terrain, the entries that needed work stay Nothing in the returned
                ' list.
                Return results
                'Can't compute this, so let's just give up.
            End If
            Dim pfProcessedResults() = trLayer.ComputeProfiles(plinesNeedsProcess, pfInfos.First._filterTolerance, Nothing, True)
            Utility.Parallel.SmartFor(pfProcessedResults.Count, Sub(start, fin)
                                                                    For i = start To fin
                                                                        ' pfProcessedResults(i) matches idxNeedsProcess(i).
                                                                        ' Example: with 4 infos where 1 and 3 are stale, the
                                                                        ' polylines are [p1, p3] and the results go to slots
                                                                        ' 1 and 3. Each iteration writes a different slot.
                                                                        pfInfos(idxNeedsProcess(i)).SetAndFilterProfile(pfProcessedResults(i))
                                                                        results(idxNeedsProcess(i)) = pfInfos(idxNeedsProcess(i)).GetProfile()
                                                                    Next
                                                                End Sub, 100)
        End If
        Return results
    End Function

    Private Sub MarkProfileUpdated()
        ' Under the geometry constructor this captures the geometry's terrain at cut time; under
        ' the TerrainLayer constructor it leaves the layer unchanged.
        _trLayer = GetCurrentAssociatedTerrain()
    End Sub

    Private Function GetCurrentAssociatedTerrain() As TerrainLayer
        If _geomLayer Is Nothing Then
            Return _trLayer
        Else
            Return _geomLayer.Terrain
        End If
    End Function

    Private Function GetTerrainFromProfile() As TerrainLayer
        If _profile Is Nothing Then Return Nothing
        Return _trLayer
    End Function

    Public Overrides Function ToString() As String
        If _profile Is Nothing OrElse GetCurrentAssociatedTerrain() IsNot GetTerrainFromProfile() Then
            ' The same staleness test as ProfileNeedsUpdate, but it does not trigger a cut.
            Return "(Will cut from Terrain as needed)"
        Else
            Return _profile.Count.ToString.InParentheses
        End If
    End Function

    Public Sub SetStationingOffset(ByVal offsetValue As Single) Implements IProfileInfo.SetStationingOffset
        _stationOffset = offsetValue
    End Sub
End Class
