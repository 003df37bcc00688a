' Keeps a polygon layer of Manning's n calibration regions and loads and saves it in an HDF5
' geometry file, along with a list of land-cover names and a matching array of base n-values. Each
' region row holds a name, an optional region-wide n-value and a case-insensitive land-cover-to-n
' dictionary. Reads and writes go through GetLCNames, which first re-aligns the stored base values
' to the current land-cover classes of the geometry's n-value layer, so values follow names rather
' than positions. Saving writes the polygons and then one compound calibration table: a land-cover
' name column, a base n column, and one column per unique region name.
Imports Geospatial
Imports Geospatial.Rasters
Imports Geospatial.Rasters.Classifications
Imports Geospatial.Vectors
Imports H5Assist
Imports H5Assist.Identifiers
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports Utility.Buffers
Imports Utility.Extensions

Public Class RasLandCoverRegions
    Inherits ManningsNPolygonLayer
    Implements IGeometryLayer

    Public Const sLandCoverMapping As String = "Land Cover Mapping"
    Public Const sLandCoverRegions As String = "Calibration Regions"
    Public Const HDFGroupName As String = "Geometry/Land Cover (Manning's n)"
    Public Const CalibrationTableName As String = "Geometry/Land Cover (Manning's n)/Calibration Table"

    Private _Geometry As RASGeometry
    ''' <summary>
    ''' Starts as True and is never reassigned in this class, so edit requests are always forwarded
    ''' to the parent.
    ''' </summary>
    Private _ForwardEditRequestsToParent As Boolean = True
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property ForwardEditRequestsToParent() As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sLandCoverRegions
        End Get
    End Property
    ''' <summary>
    ''' The geometry must be non-null, because its SourceFilename is read before the base
    ''' constructor runs.
    ''' </summary>
    Public Sub New(geometry As RASGeometry)
        MyBase.New("Calibration Regions", geometry.SourceFilename)
        _Geometry = geometry
    End Sub
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' The base class has already added plain Name and n_Value columns; these managed versions
        ' are added on top, and the extra ones appear only in debug mode.
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        ' Holds a Dictionary(Of String, Single) object per row, so it is invisible in the grid and
        ' is saved through the calibration table, not the attribute table.
        AddAttributeColumn(sLandCoverMapping, GetType(Dictionary(Of String, Single)), Nothing, DataColumnViewState.Invisible)
        If SharedData.DebugMode Then
            AddManagedAttributeColumn(ManningsNPolygonLayer.sManningsN, "n Value", GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
            AddManagedAttributeColumn("LC Adjustment Factor", "LC Adjustment Factor", GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        End If
    End Sub
    ''' <summary>
    ''' Setting the names re-maps the existing base values by name, ignoring case, instead of by
    ''' position. For example, old names {Grass, Forest} with values {0.03, 0.1}, set to {forest,
    ''' Water}, give {0.1, NaN}. The new value must not be Nothing.
    ''' </summary>
    Private Property BaseNames As String()
        Get
            Return _baseNames
        End Get
        Set(value As String())
            Dim oldMap As New Dictionary(Of String, Single)(StringComparer.OrdinalIgnoreCase)
            Dim newValues() As Single
            ' Old values are reused only when both arrays exist and have equal lengths; otherwise
            ' every new entry stays NaN.
            If _baseNames IsNot Nothing AndAlso _baseNValues IsNot Nothing AndAlso _baseNames.Count = _baseNValues.Count Then
                For i = 0 To _baseNames.Count - 1
                    oldMap(_baseNames(i)) = _baseNValues(i)
                Next
            End If
            _baseNames = value
            ReDim newValues(_baseNames.Length - 1)
            ArraySetAllVB(newValues, Single.NaN)
            For i = 0 To _baseNames.Length - 1
                Dim lcName = _baseNames(i)
                ' A value stored under an empty name carries over to "NoData". A value stored
                ' under the name "NoData" itself, checked next, takes precedence.
                If lcName = "NoData" AndAlso oldMap.ContainsKey("") Then
                    newValues(i) = oldMap("")
                End If
                If oldMap.ContainsKey(lcName) Then
                    newValues(i) = oldMap(lcName)
                End If
            Next
            _baseNValues = newValues
        End Set
    End Property
    Private _baseNames() As String
    Private _baseNValues() As Single
#Region "Read/Write"
    Private ReadOnly Property GeometryLayerHDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return RasLandCoverRegions.HDFGroupName
        End Get
    End Property
    ''' <summary>
    ''' Calling this has a side effect. When an n-value layer exists, its class list replaces the
    ''' names, and the base values are re-aligned to it through the BaseNames setter. The method
    ''' returns a copy, or Nothing if no names are known.
    ''' </summary>
    Public Function GetLCNames() As String()
        EnsureBaseNamesAndValues()
        If Geometry?.NValueLayer IsNot Nothing Then BaseNames = Geometry.NValueLayer.Classification.Classes.ToArray
        Return _baseNames?.ToArray
    End Function
    ''' <summary>
    ''' FeatureTable() is called only for its side effect; its result is discarded. When names
    ''' already exist, the _baseNames reference is restored afterwards, so anything the call assigns
    ''' to it is dropped, while _baseNValues keeps whatever the call leaves.
    ''' </summary>
    Public Sub EnsureBaseNamesAndValues()
        If _baseNValues Is Nothing OrElse _baseNames Is Nothing Then
            Dim lcnames = FeatureTable()
        Else
            Dim save = _baseNames
            Dim lcnames = FeatureTable()
            _baseNames = save
        End If
    End Sub
    ''' <summary>
    ''' The result pairs each land-cover name with its base n-value as an override. It is empty when
    ''' no names or values are known, and the method throws if the two arrays differ in length.
    ''' </summary>
    Public Function GetBaseNValueClassificationVariable() As Parameter
        Dim param As New Parameter("ManningsN")
        Dim names = GetLCNames()
        If names Is Nothing OrElse _baseNValues Is Nothing Then
            Return param
        End If
        If names.Count <> _baseNValues.Count Then Throw New Exception("Name/N-value count difference")
        For i = 0 To _baseNValues.Count - 1
            param.AddOverride(names(i), _baseNValues(i))
        Next
        Return param
    End Function
    ''' <summary>
    ''' Replaces both arrays directly in the parameter's enumeration order, without the name-based
    ''' re-mapping that the BaseNames setter does.
    ''' </summary>
    Public Sub SetBaseNValueFromClassificationVariable(param As Parameter)
        ReDim _baseNames(param.Values.Count - 1)
        ReDim _baseNValues(param.Values.Count - 1)
        Dim i = 0
        For Each kvp In param.Values
            _baseNames(i) = kvp.Key
            _baseNValues(i) = kvp.Value
            i += 1
        Next
    End Sub
    Public Function GetOverriddenNValues() As Single()
        ' GetLCNames is called only so the values are re-aligned to the current class names before
        ' the copy is taken.
        Dim names = GetLCNames()
        Return _baseNValues?.ToArray
    End Function
    Protected Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If hr.ExistsAsGroup(HDFGroupName) Then
            Dim attributeTable = "Geometry/Land Cover (Manning's n)/Attributes"
            ' If an Attributes dataset exists, the layer uses the newer "Polygon" datasets with
            ' managed columns. Otherwise it falls back to the older "Region" datasets, with names
            ' stored in a separate dataset.
            If hr.ExistsAsDataset(attributeTable) Then
                HDF5Storage.ReadPolyFeatures(Me, hr, "Geometry/Land Cover (Manning's n)/Polygon", False, True)
                ReadManagedColumns(hr, attributeTable)
            Else
                HDF5Storage.ReadPolyFeatures(Me, hr, "Geometry/Land Cover (Manning's n)/Region", False, False)
                HDFLoadFeatureTable_503(hr)
            End If

            EnsurePositivePolygonOrientations()
            If hr.ExistsAsDataset(CalibrationTableName) Then
                Dim dics = hr.ReadCompoundElements(CalibrationTableName)

                ' Calibration columns are found by field name, ignoring case, so column order in
                ' the file does not matter.
                Dim juris = dics.FirstOrDefault(Function(kvp) String.Equals(kvp.Key.Name, "Land Cover Name", StringComparison.CurrentCultureIgnoreCase)).Value
                Dim nLU = dics.FirstOrDefault(Function(kvp) String.Equals(kvp.Key.Name, "Base Manning's n Value", StringComparison.CurrentCultureIgnoreCase)).Value

                If juris IsNot Nothing AndAlso nLU IsNot Nothing Then
                    ' TryCast leaves either array Nothing if the stored field has another element
                    ' type; the per-region mapping is then skipped.
                    _baseNames = TryCast(juris, String())
                    _baseNValues = TryCast(nLU, Single())
                    If _baseNames IsNot Nothing Then
                        For iRegion = 0 To FeatureCount() - 1
                            Dim fname = GetFeatureName(iRegion)
                            ' A region is matched to its column by name. Regions that share a name
                            ' therefore all read the same column, which matches how the save step
                            ' writes only one column per name.
                            Dim vals = dics.FirstOrDefault(Function(kvp) String.Equals(kvp.Key.Name, fname, StringComparison.CurrentCultureIgnoreCase)).Value
                            If vals Is Nothing Then
                                Continue For
                            End If
                            Dim valsS = TryCast(vals, Single())
                            If valsS Is Nothing Then Continue For
                            ' Each value is paired with a land-cover name by row index, so the
                            ' column is expected to be no longer than the name array.
                            For i = 0 To valsS.Count - 1 'LC names
                                AddLandCoverMapping(iRegion, _baseNames(i), valsS(i))
                            Next
                        Next
                    End If
                End If
            End If
        End If
    End Sub
    Protected Sub HDFLoadFeatureTable_503(hr As H5Reader)
        'Load Names from separate group for 5.0.3
        HDF5Storage.ReadStringColumn(Me, hr, "Geometry/Land Cover (Manning's n)/Region Names", "Name", Nothing)
    End Sub

    Protected Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        hw.CreateGroup(RasLandCoverRegions.HDFGroupName)
        Dim lcn_regionsAttributesTableName = "Geometry/Land Cover (Manning's n)/Attributes"
        ' With no features, both the newer Polygon datasets and the legacy Region datasets are
        ' removed, so no stale geometry is left behind.
        If FeatureCount() = 0 Then
            hw.Delete(lcn_regionsAttributesTableName)
            hw.Delete("Geometry/Land Cover (Manning's n)/Polygon Info")
            hw.Delete("Geometry/Land Cover (Manning's n)/Polygon Parts")
            hw.Delete("Geometry/Land Cover (Manning's n)/Polygon Points")
            hw.Delete("Geometry/Land Cover (Manning's n)/Region Info")
            hw.Delete("Geometry/Land Cover (Manning's n)/Region Parts")
            hw.Delete("Geometry/Land Cover (Manning's n)/Region Points")
            hw.Delete("Geometry/Land Cover (Manning's n)/Region Names")
        Else
            '5.0.4
            HDF5Storage.WritePolygonFeatures(Me, hw, "Geometry/Land Cover (Manning's n)/Polygon")
            WriteManagedColumns(hw, lcn_regionsAttributesTableName)
        End If

        'Write Manning's n calibration regions, and LC-mapping table
        'Format is record little different from pre-5.0.4 incarnation, because LC is placed into the same table now
        Dim names = GetLCNames()
        ' The calibration table is written only when there are names and base values. Otherwise it
        ' is left as it is in the file.
        If names Is Nothing OrElse names.Length = 0 OrElse _baseNValues Is Nothing Then Exit Sub

        If hw.ExistsAsDataset(CalibrationTableName) Then hw.Delete(CalibrationTableName)
        Dim dfn = New CompoundTypeDefinition
        ' The string field is sized to the longest land-cover name, so every name fits without
        ' truncation.
        dfn.AddStringField("Land Cover Name", names.Max(Function(str) str.Length))
        dfn.AddField(Of Single)("Base Manning's n Value")
        Dim hs As New HashSet(Of String)
        ' Only the first feature with a given name gets a column, since compound field names must
        ' be distinct. The write loop below follows the same first-occurrence order, so iCol lines
        ' up with these fields.
        For i = 0 To FeatureCount() - 1
            If Not hs.Contains(GetFeatureName(i)) Then
                hs.Add(GetFeatureName(i))
                dfn.AddField(Of Single)(GetFeatureName(i))
            End If
        Next
        hw.Create1DCompoundDataset(CalibrationTableName, names.Count, dfn)
        Using w As New CompoundWriter(hw, CalibrationTableName, names.Count)
            w.WriteColumn(0, names)
            w.WriteColumn(1, _baseNValues)
            hs.Clear()
            Dim iCol = 2
            For i = 0 To FeatureCount() - 1
                If Not hs.Contains(GetFeatureName(i)) Then
                    hs.Add(GetFeatureName(i))
                    Dim LCMap = GetLandCoverMapping(i)
                    If LCMap Is Nothing Then LCMap = New Dictionary(Of String, Single)
                    Dim manningsBase = GetManningNValue(i)
                    ' A region-wide n of zero or less, or a missing one (NaN), means the region
                    ' uses its per-land-cover mapping instead.
                    If manningsBase <= 0 Then manningsBase = Single.NaN
                    'Write the actual column
                    Dim vals(names.Count - 1) As Single
                    For j = 0 To names.Count - 1
                        Dim lcName = names(j)
                        ' For example, if a region has n = 0.05, every row in its column is 0.05.
                        ' If it has no region-wide n, each row takes the mapping value for that
                        ' land-cover name; a name missing from the mapping gives 0, because
                        ' TryGetValue resets LCVal to the default value.
                        If Single.IsNaN(manningsBase) Then
                            Dim LCVal = Single.NaN
                            LCMap.TryGetValue(lcName, LCVal)
                            vals(j) = LCVal
                        Else
                            vals(j) = manningsBase
                        End If
                    Next
                    w.WriteColumn(iCol, vals)
                    iCol += 1
                End If
            Next
        End Using
    End Sub

#End Region
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' This runs after the base handler has set up newly added features. It then gives a unique
        ' name to any added or reshaped feature whose name is still empty.
        If args.ChangeType = FeatureChangedType.FeatureAdded OrElse args.ChangeType = FeatureChangedType.MovedVertex Then
            For Each featureIndex As Integer In args.FeatureIndicesChanged
                If String.IsNullOrEmpty(GetFeatureName(featureIndex)) Then
                    SetFeatureName(featureIndex, GetUniqueFeatureName())
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' The hash covers the base layer, each region's mapping with no-data entries removed, the
    ''' land-cover names and the base values. Mapping entries are sorted by key, so the order in
    ''' which they were inserted does not change the hash.
    ''' </summary>
    Public Overrides Sub MD5HashAppend(hash As Utilities.Hash)
        MyBase.MD5HashAppend(hash)
        For iRegion As Integer = 0 To FeatureCount() - 1
            Dim nvMap = GetLandCoverMapping_StripNoData(iRegion)
            If nvMap IsNot Nothing Then
                For Each kvp In nvMap.OrderBy(Function(a) a.Key)
                    hash.Add(kvp.Key)
                    hash.Add(New Single() {kvp.Value})
                Next
            End If
        Next
        Dim lcNames = GetLCNames()
        If lcNames IsNot Nothing Then
            For i = 0 To lcNames.Count - 1
                hash.Add(lcNames(i))
            Next
        End If

        Dim baseNs = _baseNValues
        If baseNs IsNot Nothing Then hash.Add(baseNs)
    End Sub
    ''' <summary>
    ''' Strip out NoData or MaxValue NV from the LC region mapping
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <returns></returns>
    Public Function GetLandCoverMapping_StripNoData(fid As Integer) As Dictionary(Of String, Single)
        Dim LCs = GetLandCoverMapping(fid)
        If LCs Is Nothing Then Return Nothing
        ' Treats Single.MaxValue, -9999, 0 and NaN as "no value".
        LCs.RemoveWhere(Function(kvp) kvp.Value = Single.MaxValue OrElse kvp.Value = -9999.0F OrElse kvp.Value = 0 OrElse Single.IsNaN(kvp.Value))
        Return LCs
    End Function
    ''' <summary>
    ''' Get a dictionary of landcover 'name' to n-value for a region.
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <returns></returns>
    Public Function GetLandCoverMapping(fid As Integer) As Dictionary(Of String, Single)
        ' Returns Nothing for an empty cell and for any value that is not a Dictionary(Of String,
        ' Single).
        Dim value = FeatureRow(fid)(sLandCoverMapping)
        If IsDBNull(value) OrElse value Is Nothing Then
            Return Nothing
        End If
        Return TryCast(value, Dictionary(Of String, Single))
    End Function
    Public Sub SetLandCoverMapping(fID As Integer, dic As Dictionary(Of String, Single))
        FeatureRow(fID)(sLandCoverMapping) = dic
    End Sub
    Public Sub AddLandCoverMapping(fID As Integer, lcName As String, nValue As Single)
        Dim d = GetLandCoverMapping(fID)
        ' A new mapping ignores case, which matches how the BaseNames setter and the HDF load look
        ' up names.
        If d Is Nothing Then d = New Dictionary(Of String, Single)(StringComparer.OrdinalIgnoreCase)
        ' The dictionary is stored in the row before the entry is added; the entry is then made
        ' through the same reference.
        SetLandCoverMapping(fID, d)
        d(lcName) = nValue
    End Sub
End Class
''' <summary>
''' A polygon layer of Manning's n regions with Name, n_Value and a hidden default-name flag, where
''' every feature must have a unique name.
''' </summary>
Public Class ManningsNPolygonLayer
    Inherits PolygonFeatureLayer
    Public Const sManningsN As String = "n_Value"
    Public Overrides Property SimpleFeatureTypeName As String = "Manning's Region"
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Manning's n Polygons"
        End Get
    End Property
    Public Overrides Property FeaturesRequireUniqueNames As Boolean = True
    Public Sub New()
        MyBase.New("Manning's n Polygons")
    End Sub
    Public Sub New(name As String)
        MyBase.New(name)
    End Sub
    Public Sub New(lyrName As String, srcFilename As String)
        MyBase.New(lyrName, srcFilename)
    End Sub
    Public Sub New(overrideDT As DataTable)
        MyBase.New("Manning's n Polygons")
        ' A copy of the given table is used, so later edits to the layer do not reach the caller's
        ' table.
        OverrideFeatureTable(overrideDT.Copy)
    End Sub
    Public Overrides Function Clone() As Object
        ' Attributes come through the table-copy constructor. Geometry is then copied per feature
        ' using each editable feature's Save result, and features that are not editable keep what
        ' the copied table holds.
        Dim cpy As New ManningsNPolygonLayer(FeatureTable)
        For iFeature As Integer = 0 To FeatureCount() - 1
            Dim f = Me.Feature(iFeature)
            If TypeOf (f) Is IEditableFeature Then
                cpy.SetFeature(iFeature, CType(f, IEditableFeature)?.Save)
            End If
        Next
        Return cpy
    End Function
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddAttributeColumn("Name", GetType(String), Nothing, DataColumnViewState.FreeRange)
        AddAttributeColumn(sManningsN, GetType(Single), Nothing, DataColumnViewState.FreeRange)
        AddAttributeColumn(sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
    End Sub
    Public Function GetManningNValue(fid As Integer) As Single
        ' Returns NaN when the cell is empty, and callers treat NaN as "no region-wide n".
        Dim val = FeatureTable.GetSingle(fid, sManningsN, Single.NaN)
        Return val
    End Function
    Public Sub SetManningNValue(fid As Integer, nVal As Single)
        ' Negative values are ignored without an error, while zero and NaN are stored.
        If nVal < 0 Then Exit Sub
        FeatureRow(fid)(sManningsN) = nVal
    End Sub
    Public Function Rasterize(raster As RasterM) As Integer()
        ' The array has one entry per raster cell, starting at -1 to mean "no region". A cell
        ' covered by overlapping polygons keeps the index of the highest-numbered one, because
        ' later polygons overwrite earlier ones.
        Dim indices(raster.CellMaxIndex) As Integer
        ArraySetAllVB(indices, -1)

        Dim pRasterize As New RasterizePolygon(raster)
        For pnum = 0 To FeatureTable.Rows.Count - 1
            Dim jurisP = Polygon(pnum)
            pRasterize.ComputeCells(jurisP, Sub(n) indices(n) = pnum)
        Next
        Return indices
    End Function
    Public Function RegionNames() As String()
        Dim nfeatures = FeatureCount()
        ' Returns Nothing when there are no features or no Name column. An empty cell gives an
        ' empty string.
        If nfeatures = 0 Then Return Nothing
        Dim dt = FeatureTable()
        Dim iCol = dt.Columns.IndexOf("Name")
        If iCol = -1 Then Return Nothing
        Dim names(nfeatures - 1) As String
        For i = 0 To nfeatures - 1
            names(i) = dt.Rows(i)(iCol).ToString()
        Next
        Return names
    End Function
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        For Each i In args.FeatureIndicesChanged
            Select Case args.ChangeType
                Case FeatureChangedType.FeatureAdded
                    SetupNewManningRegion(i)
                ' Reshaping a region does nothing at this level.
                Case FeatureChangedType.MovedVertex
            End Select
        Next
    End Sub
    Private Sub SetupNewManningRegion(fID As Integer)
        'Ensure unique name
        SetUniqueFeatureName(fID)
        ' The flag is set after naming so it ends up True, even if naming goes through
        ' SetFeatureName, which clears it.
        SetIsDefaultName(fID, True)
    End Sub
    Public Function GetIsDefaultName(fid As Integer) As Boolean
        Return CBool(FeatureTable.GetBoolean(fid, sIsDefaultName))
    End Function
    Public Sub SetIsDefaultName(fid As Integer, value As Boolean)
        FeatureRow(fid)(sIsDefaultName) = value
    End Sub
    ''' <summary>
    ''' Any explicit rename marks the name as user-chosen by clearing the default-name flag.
    ''' </summary>
    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        FeatureRow(fid)("Name") = newName
        SetIsDefaultName(fid, False)
    End Sub
End Class
