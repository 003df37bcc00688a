Imports Geospatial.Rasters.Classifications
Imports H5Assist.Identifiers

''' <summary>
''' Calibration regions of a land cover interpretation (infiltration, percent impervious): polygons
''' whose parameter values override, class by class, those of the land cover layer. Kept in the
''' geometry file under "Geometry/&lt;subfolder&gt;": the polygons, their Attributes, and one
''' "Parameter Overrides" table of region, parameter, land cover name and value, where region -1
''' holds the base values that override the land cover layer everywhere.
''' </summary>
Public Class InterpretationOverrideLayer
    Inherits PolygonFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' Name of the compound dataset under HDFGroupName that stores every override row; the four
    ''' constants on the next line are its column names, and loading and saving must use the same
    ''' names.
    ''' </summary>
    Private Const sOverrides As String = "Parameter Overrides"
    Private Const sRegion As String = "Region", sParameter As String = "Parameter", sLandCoverName As String = "Land Cover Name", sValue As String = "Value"
    ''' <summary>
    ''' Region key for the base values; polygon regions use their feature index, starting at 0, so
    ''' -1 never collides with a feature.
    ''' </summary>
    Private Const BaseRegion As Integer = -1

    Private ReadOnly _getLC As Func(Of LandCoverLayer)
    Private ReadOnly _excludedParameters As HashSet(Of String)
    Private ReadOnly _shownParameters As List(Of String)
    ''' <summary>Region index (-1 for the base values) to parameter to land cover name to value.</summary>
    Private ReadOnly _overrides As New Dictionary(Of Integer, Dictionary(Of String, Dictionary(Of String, Single)))

    Public Event OnDataChanged As EventHandler

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName

    ''' <param name="excludedParameters">Parameters of the land cover layer that this interpretation leaves alone.</param>
    ''' <param name="shownParameters">The parameters offered for override; Nothing offers all the others.</param>
    Public Sub New(geo As RASGeometry, lyrName As String, geoSubFolder As String, getLC As Func(Of LandCoverLayer), excludedParameters As List(Of String), shownParameters As List(Of String))
        MyBase.New(lyrName, geo.SourceFilename)
        Geometry = geo
        _getLC = getLC
        HDFGroupName = "Geometry/" & geoSubFolder
        ' Exclusions are matched case-insensitively, and a Nothing list becomes an empty set so
        ' later Contains calls need no null check.
        _excludedParameters = New HashSet(Of String)(If(excludedParameters, New List(Of String)), StringComparer.OrdinalIgnoreCase)
        _shownParameters = shownParameters
    End Sub

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    ''' <summary>
    ''' The land cover layer whose classes are interpreted, read anew on every call.
    ''' </summary>
    Public ReadOnly Property ClassificationLayer As LandCoverLayer
        Get
            ' Returns Nothing when no delegate was given, so every caller here checks for Nothing.
            Return _getLC?.Invoke()
        End Get
    End Property

    ''' <summary>
    ''' Names of the parameters this layer overrides.
    ''' </summary>
    Public Function ParameterNames() As List(Of String)
        ' Returns a copy, so callers can change the list without altering the configured
        ' parameters.
        If _shownParameters IsNot Nothing Then Return _shownParameters.ToList()
        Dim lc = ClassificationLayer
        If lc Is Nothing OrElse lc.Parameters Is Nothing Then Return New List(Of String)
        Return lc.Parameters.Select(Function(p) p.VariableName).Where(Function(n) Not _excludedParameters.Contains(n)).ToList()
    End Function

    ''' <summary>
    ''' The land cover layer's parameters, overridden by the base values of this layer. Excluded
    ''' parameters are left out.
    ''' </summary>
    Public ReadOnly Property BaseInterpretationMergedWithLC As ParameterSet
        Get
            Dim lc = ClassificationLayer
            Dim lcSet As New ParameterSet
            If lc?.Parameters IsNot Nothing Then
                For Each p In lc.Parameters
                    If Not _excludedParameters.Contains(p.VariableName) Then lcSet.Add(p)
                Next
            End If
            ' Parameters of the base region (-1) replace the land cover values for the classes
            ' they name; an empty base set leaves lcSet as it is.
            Return lcSet.OverrideWith(ToParameterSet(BaseRegion))
        End Get
    End Property

    ''' <summary>
    ''' One parameterized polygon per valid region, in feature order; invalid polygons are skipped.
    ''' </summary>
    Public Function GetOverridePolygonMap() As List(Of ParameterizedPolygon)
        Dim polys As New List(Of ParameterizedPolygon)
        For fid = 0 To FeatureCount - 1
            Dim poly = Me.Polygon(fid)
            ' Skipping an invalid polygon does not shift the others: fid stays the region key, so
            ' feature 2 still reads region 2's overrides.
            If Not RasMapperLib.Polygon.IsValidPolygon(poly) Then Continue For
            polys.Add(New ParameterizedPolygon(Utilities.Converter.Convert(poly), ToParameterSet(fid)))
        Next
        Return polys
    End Function

    Public Function GetOverride(region As Integer, parameter As String, lcName As String) As Single
        Dim byParam As Dictionary(Of String, Dictionary(Of String, Single)) = Nothing
        Dim byClass As Dictionary(Of String, Single) = Nothing
        Dim v As Single
        ' NaN means no override at any of the three levels: region, parameter or land cover name.
        If _overrides.TryGetValue(region, byParam) AndAlso byParam.TryGetValue(parameter, byClass) AndAlso byClass.TryGetValue(lcName, v) Then Return v
        Return Single.NaN
    End Function

    ''' <summary>
    ''' Sets one value (region -1 for the base values); NaN removes it.
    ''' </summary>
    Public Sub SetOverride(region As Integer, parameter As String, lcName As String, value As Single)
        Dim byParam As Dictionary(Of String, Dictionary(Of String, Single)) = Nothing
        If Not _overrides.TryGetValue(region, byParam) Then
            ' Parameter and land cover names are case-insensitive from here on, so "Mannings n"
            ' and "MANNINGS N" share one entry.
            byParam = New Dictionary(Of String, Dictionary(Of String, Single))(StringComparer.OrdinalIgnoreCase)
            _overrides(region) = byParam
        End If
        Dim byClass As Dictionary(Of String, Single) = Nothing
        If Not byParam.TryGetValue(parameter, byClass) Then
            byClass = New Dictionary(Of String, Single)(StringComparer.OrdinalIgnoreCase)
            byParam(parameter) = byClass
        End If
        ' Each call raises OnDataChanged, including removals and calls made while loading.
        If Single.IsNaN(value) Then byClass.Remove(lcName) Else byClass(lcName) = value
        NotifyDataChanged()
    End Sub

    Public Sub NotifyDataChanged()
        RaiseEvent OnDataChanged(Me, EventArgs.Empty)
    End Sub

    Private Function ToParameterSet(region As Integer) As ParameterSet
        Dim pset As New ParameterSet
        Dim byParam As Dictionary(Of String, Dictionary(Of String, Single)) = Nothing
        If Not _overrides.TryGetValue(region, byParam) Then Return pset
        For Each kv In byParam
            ' Values stored for an excluded parameter stay in _overrides and are saved, but never
            ' reach a ParameterSet.
            If _excludedParameters.Contains(kv.Key) Then Continue For
            Dim p As New Parameter(kv.Key)
            For Each cv In kv.Value
                ' NaN, Single.MaxValue and -9999 are not turned into overrides, so those land
                ' cover names get no entry in this parameter.
                If Single.IsNaN(cv.Value) OrElse cv.Value = Single.MaxValue OrElse cv.Value = -9999.0F Then Continue For
                p.AddOverride(cv.Key, cv.Value)
            Next
            pset.Add(p)
        Next
        Return pset
    End Function

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' Deleted or reordered regions take their values with them.
        Dim moved As New Dictionary(Of Integer, Dictionary(Of String, Dictionary(Of String, Single)))
        Dim changed = False
        For Each map In args.GetOldNewIndexMap(FeatureCount)
            Dim vals As Dictionary(Of String, Dictionary(Of String, Single)) = Nothing
            If map.Item1 <> map.Item2 AndAlso _overrides.TryGetValue(map.Item1, vals) Then
                _overrides.Remove(map.Item1)
                ' A negative new index means the feature was deleted, so its values are discarded.
                If map.Item2 >= 0 Then moved(map.Item2) = vals
                changed = True
            End If
        Next
        For Each kv In moved
            _overrides(kv.Key) = kv.Value
        Next
        ' A FeatureModified change that moved no region raises no event; every other change type
        ' always does.
        If changed OrElse args.ChangeType <> FeatureChangedType.FeatureModified Then NotifyDataChanged()
    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' Cleared before the group check, so a file without this group leaves the layer with no
        ' overrides.
        _overrides.Clear()
        If Not hr.ExistsAsGroup(HDFGroupName) Then Return
        HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polygon", False, False)
        If hr.ExistsAsDataset(HDFGroupName & "/Attributes") Then ReadManagedColumns(hr, HDFGroupName & "/Attributes")
        Dim path = HDFGroupName & "/" & sOverrides
        If Not hr.ExistsAsDataset(path) Then Return
        Dim cols = hr.ReadCompoundElements(path)
        ' Looks up a column by its exact name; First throws when one of the four columns is
        ' absent.
        Dim col = Function(name As String) cols.First(Function(kv) kv.Key.Name = name).Value
        Dim regions = CType(col(sRegion), Integer()), params = CType(col(sParameter), String())
        Dim names = CType(col(sLandCoverName), String()), values = CType(col(sValue), Single())
        For i = 0 To regions.Length - 1
            ' Rows are added one by one through SetOverride, so a table of n rows raises
            ' OnDataChanged n times.
            SetOverride(regions(i), params(i), names(i), values(i))
        Next
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' With no polygons and no base-region entry, the whole group is removed rather than
        ' written empty.
        If FeatureCount = 0 AndAlso Not _overrides.ContainsKey(BaseRegion) Then
            hw.Delete(HDFGroupName)
            Return
        End If
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolygonFeatures(Me, hw, HDFGroupName & "/Polygon")
        WriteManagedColumns(hw, HDFGroupName & "/Attributes")
        Dim path = HDFGroupName & "/" & sOverrides
        ' The dataset is recreated on each save because the row count and the string field widths
        ' can change.
        If hw.ExistsAsDataset(path) Then hw.Delete(path)
        Dim rows = (From r In _overrides From p In r.Value From c In p.Value
                    Where Not Single.IsNaN(c.Value) Select r.Key, Param = p.Key, LC = c.Key, c.Value).ToList()
        ' With no rows, the group, polygons and attributes are still written, but there is no
        ' override table.
        If rows.Count = 0 Then Return
        Dim def As New CompoundTypeDefinition
        def.AddField(Of Integer)(sRegion)
        ' String fields are as wide as the longest name, with a minimum of 1 so that names that
        ' are all empty still give a valid width.
        def.AddStringField(sParameter, Math.Max(1, rows.Max(Function(r) r.Param.Length)))
        def.AddStringField(sLandCoverName, Math.Max(1, rows.Max(Function(r) r.LC.Length)))
        def.AddField(Of Single)(sValue)
        hw.Create1DCompoundDataset(path, rows.Count, def)
        For Each r In rows
            ' Values are passed in the same order as the fields were added to def: region,
            ' parameter, name, value.
            hw.AddCompoundElement(path, r.Key, r.Param, r.LC, r.Value)
        Next
    End Sub

    Public Overrides Sub MD5HashAppend(hash As Utilities.Hash)
        MyBase.MD5HashAppend(hash)
        ' Every level is sorted by key, so the hash depends only on the content and not on
        ' dictionary insertion order; the region index is added as a Single.
        For Each r In _overrides.OrderBy(Function(a) a.Key)
            hash.Add(New Single() {r.Key})
            For Each p In r.Value.OrderBy(Function(a) a.Key)
                hash.Add(p.Key)
                For Each c In p.Value.OrderBy(Function(a) a.Key)
                    hash.Add(c.Key)
                    hash.Add(New Single() {c.Value})
                Next
            Next
        Next
    End Sub
End Class
