Imports H5Assist.Caching.VB

Namespace Render
''' <summary>
''' Velocity at every map point for every output time: out(point)(time), -9999 where a point is dry
''' or unmapped. Each time is rendered as the velocity profile of that index.
''' </summary>
Public Class VelocityTimeSeries
    Inherits VelocityRenderer

    ''' <summary>
    ''' Builds a renderer over res and cache and fills the per-point series; outDepths is optional
    ''' and is filled too when supplied.
    ''' </summary>
    Public Overloads Shared Sub Compute(res As RASResults, mps As RASGeometryMapPoints, terrain() As Single,
                                        ByRef outMagnitude()() As Single, ByRef outX()() As Single, ByRef outY()() As Single,
                                        Optional cache As CacheCollection = Nothing, Optional ByRef outDepths()() As Single = Nothing)
        Dim ts As New VelocityTimeSeries(res, cache)
        ts.Compute(mps, terrain, outMagnitude, outX, outY, outDepths)
    End Sub

    Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
        MyBase.New(res, cache)
    End Sub

    ''' <summary>
    ''' Renders each output time in turn and writes its per-point arrays into column t of the
    ''' point-major outputs, so point 5 at time 3 lands in outMagnitude(5)(3).
    ''' </summary>
    Public Overloads Sub Compute(mps As RASGeometryMapPoints, terrain() As Single,
                                 ByRef outMagnitude()() As Single, ByRef outX()() As Single, ByRef outY()() As Single,
                                 ByRef outDepths()() As Single)
        ' All four outputs start at -9999, so any point or time that the render leaves unwritten
        ' reads as dry.
        TimeSeriesInitialize(mps, -9999.0F, outMagnitude)
        TimeSeriesInitialize(mps, -9999.0F, outX)
        TimeSeriesInitialize(mps, -9999.0F, outY)
        TimeSeriesInitialize(mps, -9999.0F, outDepths)
        If mps.InputCount <= 0 Then Return
        ' The time count comes from the first point's row, which TimeSeriesInitialize sized; the
        ' empty case must return before this line.
        Dim tCount = outMagnitude(0).Length
        Dim vx(), vy(), vm(), d() As Single
        For t = 0 To tCount - 1
            ' The scratch arrays vx, vy, vm and d are passed back on each pass and overwritten for
            ' each time.
            MyBase.Compute(t, mps, terrain, vx, vy, vm, d)
            For i = 0 To mps.InputCount - 1
                outMagnitude(i)(t) = vm(i)
                outX(i)(t) = vx(i)
                outY(i)(t) = vy(i)
                ' When the render returns no depths, outDepths keeps its -9999 fill.
                If d IsNot Nothing Then outDepths(i)(t) = d(i)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The face velocity series of the given faces of one mesh, keyed by face index.
    ''' </summary>
    Public Function Read2DFaceTimeseries(meshIdx As Integer, faceIdxs As IEnumerable(Of Integer)) As Dictionary(Of Integer, Single())
        Dim velNames As Names = Nothing, flowNames As Names = Nothing, wsNames As Names = Nothing
        GetVelocityDatasetNames(velNames, flowNames, wsNames)
        velNames.Validate(_postProcessFilename)
        Dim datasets As List(Of String) = Nothing
        velNames.Get2D(0, datasets, 0)
        Dim series As New Dictionary(Of Integer, Single())
        ' A mesh index past the end of the dataset list, or one with an empty name, gives an empty
        ' dictionary rather than an error.
        If datasets Is Nothing OrElse meshIdx >= datasets.Count OrElse String.IsNullOrEmpty(datasets(meshIdx)) Then Return series
        Dim colCache = _cache.GetColumnCache(Of Single)(_postProcessFilename)
        For Each f In faceIdxs
            ' A face index given more than once is read only once, and the first read stays.
            If Not series.ContainsKey(f) Then series(f) = colCache.EnsureGetColumn(datasets(meshIdx), f)
        Next
        Return series
    End Function

End Class
End Namespace
