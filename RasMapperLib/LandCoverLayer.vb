' Maintains a land cover layer: a table that maps class names to per-class parameter values
' (ManningsN, Percent Impervious or infiltration variables), saved in an HDF5 file and optionally
' backed by a same-named GeoTIFF of class IDs. Classes come from the raster map dataset, from
' named polygons held in the nested classification layer, or, in virtual mode, from one or two
' other land cover layers whose files the HDF lists by relative path. Reading dispatches on the
' file's Version attribute, and Save writes the datasets back before saving the polygons into the
' same file. Classification and Resampler are built lazily and cached; polygon edits,
' classification attribute edits and DataChanged from dependency layers all clear both caches and
' re-raise DataChanged. Rasterize and GetTileValues sample the resampler into tiles, which Export
' streams into a float GeoTIFF.
Imports System.Xml
Imports Geospatial.GDALAssist
Imports Geospatial.IO
Imports Geospatial.Rasters
Imports Geospatial.Rasters.Classifications
Imports Geospatial.Vectors
Imports H5Assist.VB
Imports H5Assist.Identifiers
Imports TiffAssist
Imports Utility.Extensions
Imports RasMapperLib.Utilities

Partial Public Class LandCoverLayer
    Inherits Layer

    ''' <summary>
    ''' Polygon layer whose features override land cover classes by name; it has no file of its own
    ''' and stores its geometry and attributes inside the parent layer's HDF file, so it cannot be
    ''' renamed or auto-reloaded on its own.
    ''' </summary>
    Protected Class LandCoverClassificationLayer
        Inherits PolygonFeatureLayer
        Implements ILandCoverClassificationLayer

        ''' <summary>
        ''' HDF group holding the override polygons; the geometry lives at this path plus "/Polygon"
        ''' and the attribute table at AttributeDatasetName.
        ''' </summary>
        Public Const HDFGroupName As String = "/Classification Polygons"
        Public Const AttributeDatasetName As String = "/Classification Polygons/Attributes"
        ''' <summary>
        ''' Attribute column whose value is each polygon's class name; GetClassificationName reads
        ''' it through GetFeatureName, and the parent watches it for edits.
        ''' </summary>
        Public Const ClassificationColumnName As String = "Name"

        Public Overrides ReadOnly Property AutoUpdateOnSourceFileChange As Boolean = False
        Public Overrides ReadOnly Property CanRename As Boolean = False

        ''' <summary>
        ''' Owning land cover layer, used for its HDF path and to be told when an edit session ends.
        ''' </summary>
        Private ReadOnly _parent As LandCoverLayer

        Public Sub New(lcl As LandCoverLayer)
            ' Source file is the parent's HDF path, read when this object is built; the read and
            ' write methods below re-read _parent.HDFFilename each time.
            MyBase.New("Classification Polygons", lcl.HDFFilename)
            _parent = lcl
        End Sub

        Protected Overrides Sub LoadDefaultAttributeColumns()
            MyBase.LoadDefaultAttributeColumns()
            ' The classification name is a managed string column, so it is read and written with
            ' the other managed columns by ReadManagedColumns and WriteManagedColumns.
            AddManagedAttributeColumn(ClassificationColumnName, "Classification", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        End Sub

        Protected Overrides Sub LoadFeatureTable()
            ' A missing HDF file is reported through ErrorMessage and leaves the feature table
            ' empty instead of throwing.
            If Not IO.File.Exists(_parent.HDFFilename) Then
                ErrorMessage = "Source file " + SourceFilename + " does not exist."
                Return
            End If
            Try
                Using hr As New H5Reader(_parent.HDFFilename)
                    ' An HDF file without the polygon group is valid: the layer just has no
                    ' override polygons and no error is set.
                    If Not hr.ExistsAsGroup(HDFGroupName) Then
                        Return
                    End If
                    HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName + "/Polygon", False, False)
                    'Ensure polygons are defined counter clock-wise (within the classification layer only)
                    EnsurePositivePolygonOrientations()
                    ' With no features the attribute dataset is not read, since its rows could not
                    ' be matched to any feature.
                    If FeatureCount() = 0 Then Return

                    'load attributes after feature table is defined
                    If hr.ExistsAsDataset(AttributeDatasetName) Then ReadManagedColumns(hr, AttributeDatasetName)
                End Using
            Catch ex As Exception
                ' Any read failure is kept as ErrorMessage so a bad polygon group does not stop
                ' the parent from loading.
                ErrorMessage = ex.Message
                Return
            End Try
        End Sub

        Protected Overrides Function SaveFeatureTableInternal() As Boolean
            ' Opens the parent's HDF for writing; the parent's Save calls this after closing its
            ' own writer, so the two never hold the file at once.
            Using hw As New H5Writer(_parent.HDFFilename)
                ' The whole group is deleted first so polygons removed during editing do not
                ' survive in the file; with zero features the group stays absent, which
                ' LoadFeatureTable reads back as an empty layer.
                If hw.ExistsAsGroup(HDFGroupName) Then hw.Delete(HDFGroupName)
                If FeatureCount() = 0 Then Return True ' there are no features so no need to go further
                hw.CreateGroup(HDFGroupName)
                WriteManagedColumns(hw, AttributeDatasetName)
                HDF5Storage.WritePolygonFeatures(Me, hw, HDFGroupName + "/Polygon")
            End Using
            Return True
        End Function

        Public Function GetClassificationName(fid As Integer) As String Implements ILandCoverClassificationLayer.GetClassificationName
            ' Class name of feature fid, taken from the feature name; may be empty or invalid,
            ' which callers filter with IsValidClassificationName.
            Return GetFeatureName(fid)
        End Function
        Public Overrides Sub StopEditing(save As Boolean)
            ' Ends editing in the base class, then tells the parent, which drops its cached
            ' classification and resampler and raises DataChanged.
            MyBase.StopEditing(save)
            'editing is complete.. the data has updated
            _parent.BaseDataUpdated()
        End Sub

        ''' <summary>
        ''' Folds each polygon's geometry and its class name into the hash in feature order, so
        ''' moving a polygon or renaming its class changes ComputeDataHash.
        ''' </summary>
        Public Sub HashAppend(hash As Hash) Implements ILandCoverClassificationLayer.HashAppend
            For f = 0 To FeatureCount() - 1
                Polygon(f).MD5HashAppend(hash)
                hash.Add(GetClassificationName(f))
            Next
        End Sub
    End Class

#Region "constants"

    ''' <summary>
    ''' Variable name used for the roughness parameter; AssignParameters adds it, and Percent
    ''' Impervious, to every LandCover-type layer.
    ''' </summary>
    Public Const MANNINGS_HDF As String = "ManningsN"
    Public Const PERCENTIMPERV_HDF As String = "Percent Impervious"
    Public Const NAMES_HDF As String = "Names"
    Public Const IDS_HDF As String = "IDs"
    ''' <summary>
    ''' Field names of the compound datasets: "Name" holds class names, "ID" the integer class IDs
    ''' in the raster map; "ID" is also the paramName GetTileValues treats as a request for raw IDs.
    ''' </summary>
    Public Const DTName As String = "Name"
    Public Const DTID As String = "ID"
    Public Const sSelectedParameterForSurfaceFillLabeltag As String = "SelectedParameterForSurfaceFillLabel"

    ''' <summary>
    ''' Extent of the GeoTIFF, filled by ReadRasterExtent and unioned with the polygon extent in the
    ''' Extent property.
    ''' </summary>
    Private _rasterExtent As Extent
    Private _rasterExtentRead As Boolean

    Private Const sGUIDAttribute As String = "GUID"
    ''' <summary>
    ''' Class ID 0 is reserved; GetPolysAsMappedTuples keeps only polygons whose ID is above zero.
    ''' </summary>
    Public Const NoData As Integer = 0
    ''' <summary>
    ''' Fill value for a missing parameter value: Save writes it for classes without a value,
    ''' TryGetOverrideValues and Export pre-fill with it, and AssignColumnInRow shows it as an empty
    ''' cell.
    ''' </summary>
    Private Const VariableNoData As Single = -9999.0F
    Private Const sLayerDescriptor As String = "Land Coverage"
    Private Const sOverridePolygonLayerName As String = "Classification Polygons"
    ''' <summary>
    ''' Root attribute names in the HDF file: the relative dependency paths, their land cover types
    ''' and this layer's own type.
    ''' </summary>
    Private Const sHasRasterFileAttribute As String = "Has Raster File"
    Private Const sVirtualDependencies As String = "Virtual Dependencies"
    Private Const sVirtualDependencyTypes As String = "Virtual Dependency Types"
    Private Const sType As String = "LC Type"
    Public Const UseGDALRasterization As Boolean = False

    Public Const sDEFICITCONSTANT As String = "Deficit Constant"
    Public Const sSCS As String = "SCS Curve Number"
    Public Const sGreenAmpt As String = "Green and Ampt"
    Public Const sLandCoverFolder As String = "Land Classification"
    Public Const sDefaultFilename As String = "LandClassification"

    Private Const sProperty As String = "Name"
    Private Const sValue As String = "Value"
    Public Const sPropertySCSInitialLostResetTime As String = "SCS Initial Loss Reset Time"

    ''' <summary>
    ''' HDF dataset paths: the raster class ID map, the per-class variable table, the class lists of
    ''' each dependency and the named scalar properties.
    ''' </summary>
    Public Const sRasterDataset As String = "/Raster Map"
    Public Const sVariableDataset As String = "/Variables"
    Public Const sDependencyClassificationsDataset As String = "/Dependency Classifications"
    Public Const sPropertiesDataset As String = "/Properties"
    ''' <summary>
    ''' Written as the Version attribute on every Save; ReadLandCoverData accepts major versions 1
    ''' and 2 and throws for any other.
    ''' </summary>
    Public Shared ReadOnly CurrentVersion As New Version(2, 0)

    Private _mapValues As Integer()
    Private _currentPlottedRaster As RasterM
    ''' <summary>
    ''' True when classes come from other land cover layers rather than from this file's raster map;
    ''' set by the private constructor or by a Virtual Dependencies attribute in the file.
    ''' </summary>
    Private _isVirtualDependencyMode As Boolean
    ''' <summary>
    ''' Absolute paths of the dependency HDF files, index 0 the main layer and index 1, if present,
    ''' the layer merged with it.
    ''' </summary>
    Private _virtualDependencies As String()
    ''' <summary>
    ''' Cache of the resolved dependency layers, filled by EvaluateVirtualDependencies and parallel
    ''' to _virtualDependencies.
    ''' </summary>
    Private _virtualLCDependencies As LandCoverLayer()
    Private _virtualDependencyTypes As LandCoverType()
    Private _hasRasterFile As Boolean
    ''' <summary>
    ''' Class ID to name map read from the raster map dataset; Nothing when the file has no raster
    ''' map.
    ''' </summary>
    Private _baseRasterClassification As Classification
    ''' <summary>
    ''' Parameter set whose parameters each map a class name to a value.
    ''' </summary>
    Private _baseParameters As ParameterSet
    ''' <summary>
    ''' Lazily built class list, cleared by DataChangedInternal and BaseDataUpdated so the next read
    ''' of Classification rebuilds it.
    ''' </summary>
    Private _classification As IClassification
    Private _resampler As IClassificationResampler
    Private _inMiddleOfPlotting As Boolean = False
    Private _landCoverType As LandCoverType
    Private _LayerDescriptor As String = sLayerDescriptor

#End Region

#Region "the Land Cover Type"


    Public Enum LandCoverType
        LandCover = 0
        Soils = 1
        SedimentBedMaterial = 2
        InfiltrationDeficitConstantLoss = 3
        InfiltrationSCSCurveNumber = 4
        InfiltrationGreenAmpt = 5
    End Enum
    ''' <summary>
    ''' Helpers keyed by land cover type whose ExtraColumnDatasets are added as empty parameters
    ''' when a version 2 file is read; SedimentBedMaterial has no entry, so nothing is added for it.
    ''' </summary>
    Private Shared _landCoverTypeToHelper As New Dictionary(Of LandCoverType, LandCoverLayerHelper) From {
        {LandCoverType.LandCover, LandCoverLayerHelper.ManningsN()},
        {LandCoverType.Soils, LandCoverLayerHelper.DefaultSoils()},
        {LandCoverType.InfiltrationDeficitConstantLoss, LandCoverLayerHelper.InfiltrationDC()},
        {LandCoverType.InfiltrationSCSCurveNumber, LandCoverLayerHelper.InfiltrationSCS()},
        {LandCoverType.InfiltrationGreenAmpt, LandCoverLayerHelper.InfiltrationGA()}
        }

    Public Const shdfFilterSuffix As String = "(*.hdf)|*.hdf"

#End Region

#Region "unnecessary Parent overrides"

    Public Overrides ReadOnly Property CanRename As Boolean = False

    ''' <summary>
    ''' Union of the override polygon extent with the raster extent; in virtual mode the raster
    ''' extents of the dependency layers are folded into _rasterExtent first.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            If VirtualDependencyMode Then
                Dim bases = EvaluateVirtualDependencies()
                For f = 0 To bases.Length - 1
                    ' A dependency's GeoTIFF extent is read on demand from that layer's own tif.
                    If bases(f)._hasRasterFile AndAlso Not bases(f)._rasterExtentRead Then
                        bases(f).ReadRasterExtent()
                    End If
                    _rasterExtent = Extent.Union(_rasterExtent, bases(f)._rasterExtent)
                Next
            Else
                If _hasRasterFile AndAlso Not _rasterExtentRead Then ReadRasterExtent()
            End If
            ' The result is also stored in the base class's _extent field before being returned.
            _extent = Extent.Union(_overridePolygonLayer.Extent, _rasterExtent)
            Return _extent
        End Get
    End Property

#End Region

#Region "events"

    Public Event DataChanged()

#End Region

#Region "Properties"

    Public ReadOnly Property LCType As LandCoverType
        Get
            Return _landCoverType
        End Get
    End Property

    Public ReadOnly Property VirtualDependencyMode As Boolean
        Get
            Return _isVirtualDependencyMode
        End Get
    End Property
    Friend ReadOnly Property OverridePolygonLayer As PolygonFeatureLayer
        Get
            Return _overridePolygonLayer
        End Get
    End Property
    Public ReadOnly Property Parameters As ParameterSet
        Get
            Return _baseParameters
        End Get
    End Property
    Private ReadOnly Property HDFFilename As String
        Get
            Return SourceFilename
        End Get
    End Property
    Public ReadOnly Property TiffFilename As String
        Get
            ' Same path as the HDF file with a .tif extension, unless the source already ends in
            ' .tif; for "C:\lc\Land.hdf" this gives "C:\lc\Land.tif".
            Return EnsureIsTiffFilename(SourceFilename)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            ' Throws if Classification returns Nothing, so callers of Count, GetNames, GetIDs and
            ' TryGetOverrideValues need a loadable classification.
            Return Classification.Count
        End Get
    End Property

    Public ReadOnly Property HasRasterFile As Boolean
        Get
            Return _hasRasterFile
        End Get
    End Property

    Public Overridable ReadOnly Property LayerDescriptor As String
        Get
            Return CStr(_LayerDescriptor)
        End Get
    End Property
    Public ReadOnly Property LayerFileFilter As String
        Get
            ' Open-file dialog filter; with the default descriptor it reads "Land Coverage
            ' (*.hdf)|*.hdf".
            Return LayerDescriptor + " " + shdfFilterSuffix
        End Get
    End Property

    Public ReadOnly Property DefaultAlphaValue As Byte
        Get
            Return 128
        End Get
    End Property

    ''' <summary>
    ''' Builds the class list once and caches it until a data change clears it; a layer flagged as
    ''' having a raster but with no raster classes read yields Nothing.
    ''' </summary>
    Public ReadOnly Property Classification As IClassification
        Get
            If _classification IsNot Nothing Then Return _classification
            If _hasRasterFile AndAlso _baseRasterClassification Is Nothing Then Return Nothing

            If VirtualDependencyMode Then
                Dim virtualClass = GetVirtualClassification()
                If virtualClass IsNot Nothing Then
                    ' A merged classification from two dependencies is flattened into a plain
                    ' classification whose names join the two parts with " : ".
                    If TypeOf virtualClass Is MergedClassification Then
                        _classification = CType(virtualClass, MergedClassification).ToClassification(" : ")
                    Else
                        _classification = virtualClass
                    End If
                End If
                ' Nothing is returned, and nothing cached, while the dependencies cannot be
                ' resolved or their files are missing, so the next read tries again.
                If _classification Is Nothing Then Return Nothing
            Else
                If _hasRasterFile Then
                    ' The raster's ID to name pairs are copied into a new classification, so
                    ' adding polygon names below does not change _baseRasterClassification.
                    _classification = New Classification(_baseRasterClassification.GetAllClassifications())
                Else
                    _classification = New Classification()
                End If
            End If

            ' Valid override polygon names are added on top of the base classes, letting a
            ' polygon-only layer still have classes; empty names, names with slashes and "NoData"
            ' are left out.
            Dim validPolyNames = GetValidClassificationNames().ToList()
            Geospatial.Rasters.Classifications.Classification.AddRangeAsAvailableIDs(_classification, validPolyNames)
            Return _classification
        End Get
    End Property

    ''' <summary>
    ''' Resampler that maps raster cells to class IDs, built only in virtual mode and cached until a
    ''' data change clears it; Nothing when any source file is missing or the dependencies do not
    ''' resolve.
    ''' </summary>
    Public ReadOnly Property Resampler As IClassificationResampler
        Get
            If _resampler IsNot Nothing Then Return _resampler

            If Not AllSourceFilesExist() Then Return Nothing

            If VirtualDependencyMode Then
                Dim deps = EvaluateVirtualDependencies()
                If deps Is Nothing Then Return Nothing
                ' One dependency: its resampler is reused with its own classification. Two: the
                ' two resamplers are combined under the merged classification of the pair. Any
                ' other count sets ErrorMessage and returns Nothing.
                If deps.Count = 1 Then
                    Dim onlyDep = deps(0)
#Disable Warning BC42016
                    _resampler = New ClassificationResampler(onlyDep.Resampler, onlyDep.Classification)
#Enable Warning BC42016
                ElseIf deps.Count = 2 Then
                    Dim dep1 = deps(0)
                    Dim dep2 = deps(1)
#Disable Warning BC42016
                    _resampler = New MergedClassificationResampler(dep1.Resampler, dep2.Resampler, CType(GetVirtualClassification(), MergedClassification))
#Enable Warning BC42016
                Else
                    ErrorMessage = "Error - Expected 1 or 2 virtual dependencies for this Land Cover"
                    Return Nothing
                End If
            Else
                Throw New NotImplementedException
            End If

            Return _resampler
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Empty layer with the nested polygon layer and an empty parameter set; the private
    ''' constructor chains to this.
    ''' </summary>
    Public Sub New()
        MyBase.New(sLayerDescriptor)
        Initialize()
    End Sub

    Public Sub New(filename As String,
                   Optional type As LandCoverType = LandCoverType.LandCover)
        ' Name comes from the file name, so "D:\data\Soils.hdf" gives a layer called "Soils". Data
        ' is read first, then AssignParameters adds the variables the chosen type requires.
        MyBase.New(IO.Path.GetFileNameWithoutExtension(filename), filename)
        Initialize()
        _landCoverType = type
        ReadLandCoverData()
        AssignParameters()
    End Sub

    ''' <summary>
    ''' Unlike the constructor above, the filename is forced to an HDF5 extension first, so a ".tif"
    ''' path opens the matching ".hdf".
    ''' </summary>
    Public Sub New(name As String, filename As String,
                   Optional type As LandCoverType = LandCoverType.LandCover)
        MyBase.New(name, EnsureIsHDF5Filename(filename))
        Initialize()
        _landCoverType = type
        ReadLandCoverData()
        AssignParameters()
    End Sub

    ''' <summary>
    ''' Used only by the Create factories to build a layer in memory before its first Save:
    ''' baseRasterClass Nothing means no raster map, virtualDeps Nothing means not virtual.
    ''' </summary>
    Private Sub New(filename As String, baseRasterClass As Classification, virtualDeps As String(), type As LandCoverType,
                    Optional properties As Dictionary(Of String, Single) = Nothing)
        Me.New()
        ' The caller's dictionary is used directly as this layer's properties, so later
        ' TrySetPropertyValue calls change it.
        If properties IsNot Nothing Then _properties = properties
        Me.SourceFilename = filename
        Me.Name = IO.Path.GetFileNameWithoutExtension(filename)
        _baseRasterClassification = baseRasterClass
        _hasRasterFile = baseRasterClass IsNot Nothing
        _virtualDependencies = virtualDeps
        _isVirtualDependencyMode = virtualDeps IsNot Nothing
        _baseParameters = New ParameterSet
        _landCoverType = type
        AssignParameters()
    End Sub

    ''' <summary>
    ''' Adds any variable that the layer type requires but the parameter set lacks, keeping existing
    ''' parameters first and in order; a LandCover layer read with only ManningsN ends up with
    ''' ManningsN then Percent Impervious. SedimentBedMaterial and Soils get nothing added here.
    ''' </summary>
    Private Sub AssignParameters()
        Dim toAdd As New List(Of String)
        Dim varNames As New HashSet(Of String)
        For j = 0 To _baseParameters.Count - 1
            varNames.Add(_baseParameters(j).VariableName)
        Next

        ' LandCover is checked on its own while the infiltration types share one If chain; a value
        ' matches at most one branch either way.
        If _landCoverType = LandCoverType.LandCover Then
            If Not varNames.Contains(MANNINGS_HDF) Then
                toAdd.Add(MANNINGS_HDF)
            End If
            If Not varNames.Contains(PERCENTIMPERV_HDF) Then
                toAdd.Add(PERCENTIMPERV_HDF)
            End If
        End If
        If _landCoverType = LandCoverType.InfiltrationDeficitConstantLoss Then
            Dim Names = ParameterNames.InfiltrationVariables.DeficitConstantLoss.AllVariables.ToList()
            For Each nm In Names
                If Not varNames.Contains(nm) Then
                    toAdd.Add(nm)
                End If
            Next
        ElseIf _landCoverType = LandCoverType.InfiltrationSCSCurveNumber Then
            Dim Names = ParameterNames.InfiltrationVariables.SCSCurveNumber.AllVariables.ToList()
            For Each nm In Names
                If Not varNames.Contains(nm) Then
                    toAdd.Add(nm)
                End If
            Next
        ElseIf _landCoverType = LandCoverType.InfiltrationGreenAmpt Then
            Dim Names = ParameterNames.InfiltrationVariables.GreenAmpt.AllVariables.ToList()
            For Each nm In Names
                If Not varNames.Contains(nm) Then
                    toAdd.Add(nm)
                End If
            Next
        End If
        'For default, if the variable does not exist in the hdf file, add it here
        If toAdd.Count > 0 Then
            ' A new set is built rather than adding to _baseParameters, so a set previously
            ' returned by Parameters is not changed.
            Dim ps = New ParameterSet
            For Each bp As Parameter In _baseParameters
                ps.Add(bp)
            Next
            For Each var In toAdd
                ps.Add(New Parameter(var))
            Next
            _baseParameters = ps
        End If
    End Sub

    ''' <summary>
    ''' Reads the GeoTIFF beside the HDF file and converts its native extent; any failure leaves
    ''' _rasterExtent as it was.
    ''' </summary>
    Private Sub ReadRasterExtent()
        Try
            Dim nativeExtent = GDALRaster.GetFullNativeExtents(IO.Path.ChangeExtension(SourceFilename, "tif"))
            _rasterExtent = Converter.Convert(nativeExtent)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub HandleColorValuesChanged(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Creates a layer with no raster map and no dependencies and saves it straight away; Save
    ''' returns without writing when Classification is Nothing.
    ''' </summary>
    Public Overloads Shared Function CreateEmpty(filename As String, type As LandCoverType, Optional properties As Dictionary(Of String, Single) = Nothing) As LandCoverLayer
        Dim lcl = New LandCoverLayer(filename, Nothing, Nothing, type, properties)
        lcl.Save()
        Return lcl
    End Function

    ''' <summary>
    ''' The new layer depends on both inputs by file path: inputA becomes the main layer and inputB
    ''' the one merged into it, so input order decides how merged class names read.
    ''' </summary>
    Public Overloads Shared Function CreateMerged(inputA As LandCoverLayer, inputB As LandCoverLayer, filename As String, type As LandCoverType, Optional properties As Dictionary(Of String, Single) = Nothing) As LandCoverLayer
        Dim lcl = New LandCoverLayer(filename, Nothing, {inputA.SourceFilename, inputB.SourceFilename}, type, properties)
        lcl.Save()
        Return lcl
    End Function

    ''' <summary>
    ''' The copy is a virtual layer with a single dependency on the source layer's file, not a copy
    ''' of its data.
    ''' </summary>
    Public Overloads Shared Function CreateCopy(copy As LandCoverLayer, filename As String, type As LandCoverType, Optional properties As Dictionary(Of String, Single) = Nothing) As LandCoverLayer
        Dim lcl = New LandCoverLayer(filename, Nothing, {copy.SourceFilename}, type, properties)
        lcl.Save()
        Return lcl
    End Function

#End Region

#Region "Initialize"

    Private _overridePolygonLayer As LandCoverClassificationLayer
    Private _properties As New Dictionary(Of String, Single)
    ''' <summary>
    ''' Must run before any data is read: it creates the polygon layer that Extent, Classification
    ''' and Save use, and wires polygon geometry and classification name edits to
    ''' DataChangedInternal.
    ''' </summary>
    Private Sub Initialize()
        _overridePolygonLayer = New LandCoverClassificationLayer(Me)
        ' The polygon layer is a child node of this layer.
        Nodes.Add(_overridePolygonLayer)
        AddHandler _overridePolygonLayer.FeatureChanged, Sub(ob As Object, ev As FeatureChangedEventArgs)
                                                             DataChangedInternal()
                                                         End Sub
        _overridePolygonLayer.RegisterAttributeChangedAction(LandCoverClassificationLayer.ClassificationColumnName, Sub(dr As DataRow) DataChangedInternal()) ' Associate the action with the event
        ' Starts every layer with an empty parameter set so AssignParameters and Parameters never
        ' see Nothing.
        _baseParameters = New ParameterSet ' Initialize
    End Sub

    Private Shared Function EnsureIsTiffFilename(fn As String) As String
        If fn.RoughlyEndsWith(".tif") Then Return fn
        Return IO.Path.ChangeExtension(fn, "tif")
    End Function

    Public Shared Function EnsureIsHDF5Filename(fn As String) As String
        ' Names ending in .hdf or .h5 are kept; any other extension is replaced, so "Land.tif"
        ' becomes "Land.hdf".
        If fn.RoughlyEndsWith(".hdf") OrElse fn.RoughlyEndsWith(".h5") Then Return fn
        Return IO.Path.ChangeExtension(fn, "hdf")
    End Function

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Drops both caches before raising DataChanged, so handlers that read Classification or
    ''' Resampler get rebuilt objects. Layers that depend on this one handle the event with
    ''' BaseDataUpdated, which passes the change along the chain.
    ''' </summary>
    Private Sub DataChangedInternal()
        _resampler = Nothing
        _classification = Nothing
        RaiseEvent DataChanged()
    End Sub

#End Region

#Region "persistence"

    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        ' Project files may store the layer by another extension; the source is normalized to the
        ' HDF path before the data is read from it.
        If Not String.IsNullOrEmpty(SourceFilename) Then SourceFilename = EnsureIsHDF5Filename(SourceFilename)
        ReadLandCoverData()
    End Sub

    Protected Overrides Function XMLLoadChild(xmlEl As XmlElement) As Boolean
        ' Only a child element of the polygon layer type is loaded; all other children are
        ' accepted and ignored.
        If GetTypeNameFromXML(xmlEl).Trim().RoughlyEquals("LandCoverClassificationLayer") Then
            _overridePolygonLayer.XMLLoad(xmlEl)
        End If
        Return True
    End Function

    ''' <summary>
    ''' In virtual mode every dependency must itself have all its files; otherwise the tif is needed
    ''' only when the file has a raster map.
    ''' </summary>
    Public Overrides Function AllSourceFilesExist() As Boolean
        If Not IO.File.Exists(HDFFilename) Then Return False
        If VirtualDependencyMode Then
            Dim deps = EvaluateVirtualDependencies()
            If deps Is Nothing Then Return False
            For Each d In deps
                If Not d.AllSourceFilesExist() Then Return False
            Next
        Else
            If HasRasterFile AndAlso Not IO.File.Exists(TiffFilename) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Identifier stored in the HDF root; read from version 2 files and created on the first Save
    ''' that finds none.
    ''' </summary>
    Private _guid As String

    ''' <summary>
    ''' Opens the HDF, reads its version and hands the reader to the matching parser; missing files
    ''' are skipped silently and parse errors end up in ErrorMessage.
    ''' </summary>
    Private Sub ReadLandCoverData()
        Try
            If Not IO.File.Exists(HDFFilename) Then Return
            Using hr As New H5Reader(HDFFilename)
                Dim version = GetVersion(hr)

                Select Case version.Major
                    Case 1 : ReadLandCoverData_V1(hr)
                    Case 2 : ReadLandCoverData_V2(hr)
                    Case Else : Throw New Exception($"Version not recognized for {HDFFilename}")
                End Select
            End Using
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
    End Sub

    Private Sub ReadLandCoverData_V1(hr As H5Reader)
        ' Version 1 files are parsed by LandCoverReader, which fills _baseParameters and returns
        ' the raster classes.
        _baseRasterClassification = LandCoverReader.ParseLandCoverFile(hr.Filename, _baseParameters, _hasRasterFile)
        _hasRasterFile = True 'always raster file.. dunno how they did this in rasmapper.... presumably add manning's n to a polygon
    End Sub

    ''' <summary>
    ''' Parameters are rebuilt from scratch, so reading the file again replaces, not merges, any set
    ''' in memory.
    ''' </summary>
    Private Sub ReadLandCoverData_V2(hr As H5Reader)
        _baseParameters = New ParameterSet

        'read metadata attributes
        hr.TryReadAttributeScalar(Of String)("/", sGUIDAttribute, _guid)

        'read the raster map (optional: only exists if overides by polygons only is false)
        If hr.ExistsAsDataset(sRasterDataset) Then
            ' The raster map is a compound dataset with one "Name" field and one "ID" field, read
            ' as a name to array map; each field must appear exactly once.
            _hasRasterFile = True
            'read map
            Dim kvps = hr.ReadCompoundElements(sRasterDataset)
            'extract name list
            Dim categories = From kvp In kvps Where kvp.Key.Name = DTName
            If categories.Count <> 1 Then Throw New Exception("Malformed Dataset")
            Dim categoryNamesKvp = categories.First()
            'extract classification id list
            Dim cids = From kvp In kvps Where kvp.Key.Name = DTID
            If cids.Count <> 1 Then Throw New Exception("Malformed Dataset")
            Dim classificationIDsKvp = cids.First()
            _baseRasterClassification = New Classification
            ' Row f pairs ID f with name f; e.g. IDs {1, 2} and names {"Grass", "Urban"} give 1 to
            ' Grass and 2 to Urban.
            For f = 0 To categoryNamesKvp.Value.Length - 1
                _baseRasterClassification.Set(CInt(classificationIDsKvp.Value.GetValue(f)), CStr(categoryNamesKvp.Value.GetValue(f)))
            Next
        Else
            _hasRasterFile = False 'no raster file: converting a polygon onto a raster
        End If

        'read variable dataset parameters
        If hr.ExistsAsDataset(sVariableDataset) Then
            ' The variables table has a "Name" field of class names and one Single field per
            ' variable; row f of each variable column is the value for class name f.
            Dim kvps = hr.ReadCompoundElements(sVariableDataset)
            Dim variableNamesArray As String() = Nothing
            For Each kvp In kvps
                If kvp.Key.Name = DTName Then variableNamesArray = TryCast(kvp.Value, String())
            Next
            ' Without the Name field the values could not be keyed by class, so the dataset is
            ' rejected.
            If variableNamesArray Is Nothing Then Throw New Exception("Malformed Variable dataset")
            For Each kvp In kvps
                If kvp.Key.Name = DTName Then Continue For
                Dim variableName As String = kvp.Key.Name
                Dim values As Single() = TryCast(kvp.Value, Single())
                If values Is Nothing Then
                    Throw New Exception("Malformed Variable Dataset")
                End If
                Dim currentParameter = New Parameter(variableName)
                For f = 0 To values.Count - 1
                    currentParameter.AddOverride(variableNamesArray(f), values(f))
                Next
                _baseParameters.Add(currentParameter)
            Next
        End If

        'read out properties table
        If hr.ExistsAsDataset(sPropertiesDataset) Then
            ' The properties table pairs row f of the Name field with row f of the Value field; a
            ' dataset lacking either field leaves that list empty.
            Dim kvps = hr.ReadCompoundElements(sPropertiesDataset)
            _properties = New Dictionary(Of String, Single)
            Dim nameList As String() = {}
            Dim valueList As Single() = {}
            For Each kvp In kvps
                If kvp.Key.Name = sProperty Then
                    nameList = TryCast(kvp.Value, String())
                ElseIf kvp.Key.Name = sValue Then
                    valueList = TryCast(kvp.Value, Single())
                End If
            Next
            For f = 0 To nameList.Count - 1
                _properties.Add(nameList(f), valueList(f))
            Next
        End If

        Dim parsedType As LandCoverType
        ' The type attribute is optional; when missing or not a LandCoverType name the type passed
        ' to the constructor is kept and no extra columns are added.
        If hr.ExistsAsAttribute("/", sType) AndAlso [Enum].TryParse(hr.TryReadStringAttributeScalar("/", sType, ""), parsedType) Then
            _landCoverType = parsedType
            If _landCoverTypeToHelper.ContainsKey(_landCoverType) Then
                Dim helper = _landCoverTypeToHelper(_landCoverType)
                ' Extra variables the type's helper defines are added as empty parameters if the
                ' file did not already hold them, so they show up as table columns.
                For Each columnName In helper.ExtraColumnDatasets
                    If _baseParameters.Parameters.Find(Function(p) p.VariableName = columnName) Is Nothing Then
                        Dim param = New Parameter(columnName)
                        _baseParameters.Add(param)
                    End If
                Next
            End If
        End If

        If hr.ExistsAsAttribute("/", sVirtualDependencies) Then
            ' Dependency paths are stored relative to this HDF file and turned into absolute paths
            ' against SourceFilename here; WriteDependencyPathNames does the reverse on Save.
            _isVirtualDependencyMode = True
            hr.ReadAttribute(Of String)("/", sVirtualDependencies, _virtualDependencies)

            'Convert to absolute paths
            If _virtualDependencies IsNot Nothing Then
                _virtualDependencies =
                  (From fn In _virtualDependencies Select Path.MakeAbsolute(fn, SourceFilename)).ToArray()
            End If

            If hr.ExistsAsAttribute("/", sVirtualDependencyTypes) Then
                Dim types As String() = Nothing
                hr.ReadAttribute(Of String)("/", sVirtualDependencyTypes, types)
                ' One type per dependency path, parsed by name; a string that is not a
                ' LandCoverType name leaves that entry at LandCover, the enum's zero value.
                ReDim _virtualDependencyTypes(types.Length - 1)
                Dim cnt = 0
                For Each tp In types
                    [Enum].TryParse(tp, _virtualDependencyTypes(cnt))
                    cnt += 1
                Next
            End If

        End If
    End Sub


    ''' <summary>
    ''' Returns True when at least one stored dependency column, among those whose recorded type
    ''' equals requiredVDType, lists the same classes in the same order as the candidate layer's
    ''' classification.
    ''' </summary>
    Private Shared Function ValidateLayerIsVirtualDependency(hr As H5Reader, potentialDependency As LandCoverLayer, requiredVDType As String) As Boolean
        If hr.ExistsAsDataset(sDependencyClassificationsDataset) Then
            If potentialDependency.Classification Is Nothing Then
                'Here would be a method to create a stock classification layer from a stock specifier
                Return False 'at the moment, we'll just return false for non-existing stock classifications, but we will have to build a stock classification at some point to store in the file.. unless
            End If
            Dim dependentClassifications = hr.ReadCompoundElements(sDependencyClassificationsDataset)
            ' Field order in the dependency classifications dataset follows the order of the types
            ' attribute, so a type's position is used as the column index below.
            Dim lcTypeStrings As String() = Nothing
            hr.ReadAttribute(Of String)("/", sVirtualDependencyTypes, lcTypeStrings)
            Dim indexList As New List(Of Integer)
            Dim cnt = 0
            For Each tyStr In lcTypeStrings
                If tyStr = requiredVDType Then indexList.Add(cnt)
                cnt += 1
            Next
            cnt = 0
            For Each kvp In dependentClassifications
                If indexList.Contains(cnt) Then
                    Dim dset = kvp.Value
                    Dim isDifferent = False
                    For f = 0 To dset.Length - 1
                        ' Compares position by position over the stored column's length;
                        ' ElementAtOrDefault yields Nothing past the end of the candidate's
                        ' classes.
                        If Not potentialDependency.Classification.Classes.ElementAtOrDefault(f) = dset.GetValue(f).ToString Then
                            isDifferent = True
                            Exit For
                        End If
                    Next
                    If Not isDifferent Then Return True
                End If
                cnt += 1
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes the whole layer into SourceFilename: version, dependency info, properties, type,
    ''' GUID, raster map and variable table, then the override polygons. Nothing is written when
    ''' Classification cannot be built.
    ''' </summary>
    Public Sub Save()
        ' Reading Classification here also resolves, in virtual mode, the dependency layers whose
        ' types and class lists are written below.
        If Classification Is Nothing Then Return
        Using hw As New H5Writer(SourceFilename)
            'write preset version attribute
            hw.WriteAttribute("/", "Version", CurrentVersion.ToString())

            If _isVirtualDependencyMode Then
                'for virtual dependencies, we are going to store the path to the LC layer and the lc type.
                'base polygons are only allowed on base layer (for now)
                WriteDependencyPathNames(hw, _virtualDependencies)
                Dim lctypes = _virtualLCDependencies.Select(Function(dep) dep._landCoverType.ToString()).ToArray()
                hw.WriteAttribute("/", sVirtualDependencyTypes, lctypes)

                'for virtual dependencies, save the classification list(s) that they depend on.
                Dim currentStrSize = 0
                ' The dependency classifications dataset has one string column per dependency,
                ' named after that layer and as wide as its longest class name, and one row per
                ' class index.
                Dim maxClasses = 0
                Dim lcStr As New CompoundTypeDefinition
                For Each lcp In _virtualLCDependencies
                    currentStrSize = lcp.Classification.Classes.Max(Function(str) str.Length)
                    lcStr.AddStringField(lcp.Name, currentStrSize)
                    If lcp.Classification.Classes.Count > maxClasses Then maxClasses = lcp.Classification.Classes.Count
                Next
                hw.Create1DCompoundDataset(sDependencyClassificationsDataset, 100, lcStr)
                ' Rows run to the longest class list and shorter lists are padded with "";
                ' dependencies with 3 and 5 classes give 5 rows, the first column blank in rows 3
                ' and 4.
                For f = 0 To maxClasses - 1
                    Dim row(_virtualLCDependencies.Count - 1) As Object
                    Dim cnt = 0
                    For Each lc In _virtualLCDependencies
                        If f < lc.Classification.Classes.Count Then
                            row(cnt) = lc.Classification.Classes.ElementAtOrDefault(f)
                        Else
                            row(cnt) = ""
                        End If
                        cnt += 1
                    Next
                    hw.AddCompoundElement(sDependencyClassificationsDataset, row)
                Next
            End If

            WritePropertiesIfExist(hw)

            hw.WriteAttribute(Of String)("/", sType, _landCoverType.ToString)

            'add guid if one doesn't exist
            If String.IsNullOrEmpty(_guid) Then
                _guid = Guid.NewGuid.ToString()
            End If
            hw.WriteAttribute(Of String)("/", sGUIDAttribute, _guid)

            ' Removes the root datasets of the version 1 layout so a re-saved file holds only the
            ' version 2 datasets.
            If hw.ExistsAsDataset(MANNINGS_HDF) Then hw.Delete(MANNINGS_HDF)
            If hw.ExistsAsDataset(IDS_HDF) Then hw.Delete(IDS_HDF)
            If hw.ExistsAsDataset(NAMES_HDF) Then hw.Delete(NAMES_HDF)

            ' The raster map is written only when there are raster classes; each row is an integer
            ' ID and a name field as wide as the longest name.
            If _hasRasterFile AndAlso _baseRasterClassification IsNot Nothing AndAlso _baseRasterClassification.Count() <> 0 Then

                Dim currentStrSize = _baseRasterClassification.Classes.Max(Function(str) str.Length)
                Dim cmpTypeDef As New CompoundTypeDefinition
                cmpTypeDef.AddField(Of Integer)(DTID)
                cmpTypeDef.AddStringField(DTName, currentStrSize)
                hw.Create1DCompoundDataset(sRasterDataset, 100, cmpTypeDef)

                'save lc id dataset as integer
                For Each kvp In _baseRasterClassification.GetAllClassifications
                    hw.AddCompoundElement(sRasterDataset, New Object() {kvp.Key, kvp.Value})
                Next
            End If

            ' The variable table is keyed by the full classification, which includes polygon-only
            ' classes, not just the raster classes.
            Dim ParamSet = Me.Parameters

            'get a list of classes
            If ParamSet.IsNullOrEmpty Then
                hw.Delete(sVariableDataset)
            Else
                Dim c = Classification
                ' A layer with parameters but no classes cannot be written as a table.
                If c.Count = 0 Then Throw New Exception("Bad Land Cover definition")

                Dim currentStrSize = c.Classes.Max(Function(str) str.Length)
                Dim cmpTypeDef As New CompoundTypeDefinition
                cmpTypeDef.AddStringField(DTName, currentStrSize)
                For Each param In ParamSet
                    cmpTypeDef.AddField(Of Single)(param.VariableName)
                Next
                hw.Create1DCompoundDataset(sVariableDataset, 100, cmpTypeDef)
                For Each cl In c.Classes
                    ' Row layout is the class name followed by one value per parameter in set
                    ' order, so two parameters give a 3-element row with index f holding parameter
                    ' f - 1.
                    Dim newRow(ParamSet.Count) As Object
                    newRow(0) = cl
                    For f = 1 To ParamSet.Count
                        Dim p As Single
                        If ParamSet(f - 1).Values.TryGetValue(cl, p) Then
                            newRow(f) = p
                        Else
                            ' A class without a value for a parameter gets the -9999 fill, which
                            ' AssignColumnInRow later shows as an empty cell.
                            newRow(f) = VariableNoData
                        End If
                    Next
                    hw.AddCompoundElement(sVariableDataset, newRow)
                Next
            End If
        End Using

        'save out overriden polygons
        _overridePolygonLayer.SaveFeatureTable()
    End Sub

    ''' <summary>
    ''' Writes the properties table under groupPath, so the default "" writes "/Properties" at the
    ''' root; the name field is as wide as the longest key. Nothing is written when there are no
    ''' properties.
    ''' </summary>
    Public Sub WritePropertiesIfExist(hw As H5Writer, Optional groupPath As String = "")
        If _properties IsNot Nothing AndAlso _properties.Count > 0 Then
            Dim cmpTypeDef As New CompoundTypeDefinition()
            Dim maxNameLen = _properties.Max(Function(kvp) kvp.Key.Length)
            cmpTypeDef.AddStringField(sProperty, maxNameLen)
            cmpTypeDef.AddField(Of Single)(sValue)
            hw.Create1DCompoundDataset(groupPath & sPropertiesDataset, 100, cmpTypeDef)
            For Each kvp In _properties
                Dim vals = New Object() {kvp.Key, kvp.Value}
                hw.AddCompoundElement(groupPath & sPropertiesDataset, vals)
            Next
        End If
    End Sub


    Private Shared Sub WriteDependencyPathNames(hw As H5Writer, virtualDependencies As String())
        ' Each dependency path is stored relative to the HDF file being written so the set of
        ' files can be moved together.
        Dim vdepsrelative = (From fn In virtualDependencies Select Path.MakeRelative(fn, hw.Filename)).ToArray()
        hw.WriteAttribute("/", sVirtualDependencies, vdepsrelative)
    End Sub
    ''' <summary>
    ''' Lists the HDF, its derived tif name and, in virtual mode, every file of each resolved
    ''' dependency, recursively; when dependencies do not resolve their raw paths are listed
    ''' instead.
    ''' </summary>
    Public Overrides Function GetAllSourceFiles() As List(Of String)
        Dim files As New List(Of String)
        files.Add(SourceFilename)
        If Not String.IsNullOrEmpty(TiffFilename) Then files.Add(TiffFilename)
        If _isVirtualDependencyMode Then
            Dim deps = EvaluateVirtualDependencies()
            If deps IsNot Nothing Then
                For Each d In deps
                    files.AddRange(d.GetAllSourceFiles)
                Next
            Else
                files.AddRange(_virtualDependencies)
            End If
        End If
        Return files
    End Function
    Public Overrides Function GetAllAvailableSourceFiles() As List(Of String)
        Dim files = GetAllSourceFiles()
        ' The derived tif name is always in the list above, so it is dropped here for layers
        ' without a raster map.
        If files.Contains(TiffFilename) AndAlso Not _hasRasterFile Then files.Remove(TiffFilename)
        Return files
    End Function
    Public Overrides Function GetAllVirtualizingFiles() As List(Of String)
        Dim files = MyBase.GetAllVirtualizingFiles()
        ' Files the dependencies virtualize are removed from this layer's list as well.
        Dim deps = EvaluateVirtualDependencies() 'These virtualize their underlying layer
        If deps IsNot Nothing Then
            For Each d In deps
                files.RemoveRange(d.GetAllVirtualizingFiles())
            Next
        End If
        Return files
    End Function

    ''' <summary>
    ''' Scans the map's layer group for other land cover layers whose resolved dependencies include
    ''' this one and, for each, adds it and then the layers that depend on it, giving the chain of
    ''' layers affected by a change here.
    ''' </summary>
    Public Overrides Function GetLayersThatDependOnMe() As List(Of Layer)
        Dim lyrs As New List(Of Layer)
        If SharedData.RasMapper IsNot Nothing Then
            Dim lyrsGp = SharedData.RasMapper.MapLayersGroup
            For Each node In lyrsGp.Nodes
                Dim lyr = CType(node, Layer)
                If TypeOf lyr Is LandCoverLayer AndAlso lyr IsNot Me Then
                    If Not lyrs.Contains(lyr) Then
                        Dim lcyr = CType(lyr, LandCoverLayer)
                        Dim dependencies = lcyr.EvaluateVirtualDependencies()
                        If dependencies IsNot Nothing AndAlso dependencies.Contains(Me) Then
                            lyrs.Add(lyr)
                            lyrs.AddRange(lyr.GetLayersThatDependOnMe)
                        End If
                    End If
                End If
            Next
        End If
        Return lyrs
    End Function

    Public Shared Function GetVersion(filename As String) As Version
        Using hr As New H5Reader(filename)
            Return GetVersion(hr)
        End Using
    End Function

    ''' <summary>
    ''' Files without the Version attribute are read as 1.0; a present attribute must parse as a
    ''' Version or the constructor throws.
    ''' </summary>
    Public Shared Function GetVersion(hr As H5Reader) As Version
        Dim vrsnStr As String = ""
        ' read files without this tag as version 1 (the first version to include this tag is version 2)
        If hr.TryReadAttributeScalar(Of String)("/", "Version", vrsnStr) Then
            Return New Version(vrsnStr)
        Else
            Return New Version(1, 0)
        End If
    End Function


#End Region

#Region "Functions"


    ''' <summary>
    ''' Pairs each override polygon whose name is valid with its class ID in cls, walking features
    ''' from last to first; names cls maps to an ID of zero or less are dropped.
    ''' </summary>
    Private Function GetPolysAsMappedTuples(cls As IClassification) As List(Of Tuple(Of Geospatial.Vectors.Polygon, Integer))
        Dim polys = New List(Of Tuple(Of Geospatial.Vectors.Polygon, Integer))
        For f As Integer = _overridePolygonLayer.FeatureCount() - 1 To 0 Step -1 ' iterating backwards.. for no legitamate reason...
            Dim nm = _overridePolygonLayer.GetClassificationName(f)
            If IsValidClassificationName(nm) Then
                Dim id As Integer = cls.GetID(nm)
                If id > 0 Then
                    polys.Add(Tuple.Create(Converter.Convert(_overridePolygonLayer.Polygon(f)), id))
                End If
            End If
        Next
        Return polys
    End Function

    ''' <summary>
    ''' One dependency gives its own classification; two give a MergedClassification of main and
    ''' exchange classes. Nothing when the dependencies do not resolve, number other than one or
    ''' two, or have missing files.
    ''' </summary>
    Private Function GetVirtualClassification() As IClassification
        Dim dependencies = EvaluateVirtualDependencies()
        If dependencies Is Nothing Then Return Nothing
        If dependencies.Count > 2 OrElse dependencies.Count = 0 Then Return Nothing
        Dim mainLayer = dependencies(0)
        If Not mainLayer.AllSourceFilesExist() Then Return Nothing
        Dim exchangeLayer As LandCoverLayer = Nothing
        If dependencies.Length > 1 Then
            exchangeLayer = dependencies(1)
            If Not exchangeLayer.AllSourceFilesExist() Then Return Nothing
        End If
        If exchangeLayer IsNot Nothing Then
            'Merged classification
            Return New MergedClassification(mainLayer.Classification, exchangeLayer.Classification)
        Else
            Return mainLayer.Classification
        End If
    End Function

    'Evaluates the virtual dependency layers if not already evaluated
    Private Function EvaluateVirtualDependencies() As LandCoverLayer()
        ' Resolves each dependency path to a layer already in the map or a new layer, caching the
        ' array; a non-virtual layer returns Nothing.
        If _virtualLCDependencies IsNot Nothing Then Return _virtualLCDependencies
        If Not _isVirtualDependencyMode Then Return Nothing
        ReDim _virtualLCDependencies(_virtualDependencies.Count - 1)
        For f = 0 To _virtualDependencies.Count - 1
            Dim vdepFile = _virtualDependencies(f)
            ' A missing dependency file is tolerated only when the file recorded no dependency
            ' types; otherwise the handlers added so far are removed and the cache reset, so a
            ' later call tries again from the start.
            If IO.File.Exists(vdepFile) OrElse _virtualDependencyTypes Is Nothing Then 'the dependency types will Not be created if the hdf file doesn't exist.. klugey legacy work around
                _virtualLCDependencies(f) = TryFindOrCreateLayer(Of LandCoverLayer) _
                    (vdepFile,
                    SharedData.RasMapper?.MapLayersGroup,
                        Function()
                            Return New LandCoverLayer(vdepFile)
                        End Function)
            Else
                For g = 0 To f - 1
                    RemoveHandler _virtualLCDependencies(g).DataChanged, AddressOf BaseDataUpdated
                Next
                _virtualLCDependencies = Nothing
                Return Nothing
            End If
            ' Each dependency's DataChanged is routed to BaseDataUpdated, so edits in a base layer
            ' clear this layer's caches.
            AddHandler _virtualLCDependencies(f).DataChanged, AddressOf BaseDataUpdated
        Next
        Return _virtualLCDependencies
    End Function
    Private Sub BaseDataUpdated()
        _classification = Nothing
        _resampler = Nothing
        RaiseEvent DataChanged()
    End Sub

    ''' <summary>
    ''' Rasterizes the tile to class IDs and writes into paramValues either the IDs themselves
    ''' (paramName "ID") or each cell's class value for paramName. Cells whose class has no value
    ''' keep what paramValues already held, and a failed rasterization returns the array unchanged.
    ''' </summary>
    Public Function GetTileValues(paramValues As Single(), tile As RasterM, paramName As String, Optional overrideParameters As ParameterSet = Nothing) As Single()
        If overrideParameters Is Nothing Then overrideParameters = Me.Parameters

        Dim fileValues As Integer() = Nothing
        If Not Rasterize(tile, fileValues) Then Return paramValues

        If paramName = DTID Then
            For f = 0 To fileValues.Length - 1
                paramValues(f) = fileValues(f)
            Next
        Else
            For f = 0 To fileValues.Length - 1
                Dim lc = Classification.GetName(fileValues(f))
                ' paramName must name a parameter in the set; First throws otherwise. With
                ' ManningsN mapping "Grass" to 0.035, a cell of the Grass ID gets 0.035.
                Dim cpc = overrideParameters.Parameters.Where(Function(paramInParameters) paramInParameters.VariableName = paramName).First()
                If cpc.Values.ContainsKey(lc) Then
                    paramValues(f) = cpc.Values(lc)
                End If
            Next
        End If

        Return paramValues
    End Function

    ''' <summary>
    ''' Parses an edited table into a new parameter set; the current HDF is first copied to a backup
    ''' beside it, e.g. "Land.hdf" to "Land.backup.hdf", replacing any older backup.
    ''' </summary>
    Public Function TryAssigningNewParamtersUsingTable(tbl As DataTable, save As Boolean) As Boolean
        Dim c As Classification = Nothing
        Dim ParamSet As ParameterSet = Nothing
        Dim IdsToExclude As List(Of Integer) = Nothing
        If ParseClassificationTables(tbl, c, ParamSet, IdsToExclude) Then
            'create a backup of the original file in case something goes wrong 
            Dim backupFilename = IO.Path.ChangeExtension(HDFFilename, ".backup.hdf")
            Utility.Files.FileHelpers.TryDelete(backupFilename, 1000)
            IO.File.Copy(HDFFilename, backupFilename)
            'does not assign c !!!!!
            _baseParameters = ParamSet
            If save Then
                ' Saving and then re-reading makes the in-memory parameters exactly what was
                ' written to the file.
                Me.Save()
                ReadLandCoverData()
            End If
            ' Runs whether or not the data was saved, so listeners always see the new parameters.
            DataChangedInternal()
            Return True
        Else
            MessageBox.Show("Error Parsing Table")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Checks that a file can be opened as a land cover layer before building it: the tif must
    ''' exist when a raster map is present, dependency files must exist, and version 1 files need
    ''' their Names and IDs datasets.
    ''' </summary>
    Public Shared Function TryLoadLayer(hdfFilename As String, ByRef lyr As LandCoverLayer, ByRef errMessage As String, Optional type As LandCoverType = LandCoverType.LandCover) As Boolean
        If Not IO.File.Exists(hdfFilename) Then
            errMessage = hdfFilename.InSingleQuotes + " does not exist."
            Return False
        End If
        Dim layerName = IO.Path.GetFileNameWithoutExtension(hdfFilename)
        Try
            Dim performOperationAfterFileIsClosed As Action = Nothing
            Using hr As New H5Reader(hdfFilename)

                If hr.ExistsAsDataset(sRasterDataset) Then
                    Dim tiffName = IO.Path.ChangeExtension(hdfFilename, ".tif")
                    If Not IO.File.Exists(tiffName) Then
                        errMessage = "Required data file " + tiffName.InSingleQuotes() + " does not exist."
                        Return False
                    End If
                End If


                If hr.ExistsAsAttribute("/", sVirtualDependencies) Then

                    Dim vdeps As String() = Nothing
                    Dim lctypes As String() = Nothing
                    hr.ReadAttribute(Of String)("/", sVirtualDependencies, vdeps)
                    If hr.ExistsAsAttribute("/", sVirtualDependencyTypes) Then
                        hr.ReadAttribute(Of String)("/", sVirtualDependencyTypes, lctypes)
                    End If

                    vdeps = (From fn In vdeps Select Path.MakeAbsolute(fn, hdfFilename)).ToArray()

                    Dim sdeps = CType(vdeps.Clone(), String())

                    Dim Count = 0
                    For Each file In vdeps
                        ' A missing dependency fails without a message when types are recorded,
                        ' and with a message naming the file when they are not.
                        If Not IO.File.Exists(file) AndAlso lctypes IsNot Nothing Then
                            Return False
                        ElseIf Not IO.File.Exists(file) AndAlso lctypes Is Nothing Then
                            errMessage = "Required data file " + file.InSingleQuotes() + " does not exist." + vbCrLf +
                                "You should probably remake this layer, it's out of date (this message should not appear in production)"
                            Return False
                        End If

                        Count = Count + 1
                    Next


                    If Not sdeps.SequenceEqual(vdeps) Then
                        ' Rewriting the dependency attribute is deferred to a writer opened after
                        ' the Using block has disposed the reader.
                        performOperationAfterFileIsClosed = Sub()
                                                                Using hw As New H5Writer(hdfFilename)
                                                                    WriteDependencyPathNames(hw, sdeps)
                                                                End Using
                                                            End Sub
                    End If
                End If


                If GetVersion(hr).Major = 1 AndAlso Not IsCorrectlyFormatted(hr, errMessage) Then Return False
            End Using

            If performOperationAfterFileIsClosed IsNot Nothing Then performOperationAfterFileIsClosed()

            ' The layer is built only after all checks pass and every handle on the file is
            ' closed; its constructor then reads the file again in full.
            lyr = New LandCoverLayer(layerName, hdfFilename, type)
            Return True
        Catch ex As Exception
            errMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the layer's extent into a float GeoTIFF of 256 by 256 tiles, filling each tile
    ''' through the callback. Width and height round with CInt: an extent 1000 wide at cell size 3
    ''' gives 333 columns.
    ''' </summary>
    Public Sub Export(tiffExportFilename As String, cellSize As Double, getTileValues As Func(Of Single(), RasterM, Single()))
        Dim ext = Me.Extent
        Dim width = CInt(ext.Width / cellSize)
        Dim height = CInt(ext.Height / cellSize)
        Dim metadata As New TiffMetadata(Of Single)(VariableNoData, 0) 'check on the rounding value.. 0 for now
        Using w As New FloatTiffWriter(tiffExportFilename, width, height, True, metadata, "", True)
            Dim tilesWide = w.GetNumTilesWide()
            For rowT = 0 To w.GetNumTilesTall() - 1
                For colT = 0 To tilesWide - 1
                    ' Tiles are numbered row-major: with 4 tiles across, row 1 column 2 is tile 6,
                    ' starting 512 cells from the left and 256 rows down from the top.
                    Dim tileid = rowT * tilesWide + colT
                    Dim tilecol = colT * 256
                    Dim tilerow = rowT * 256
                    Dim extentLeft = ext.Left + tilecol * cellSize
                    Dim extentTop = ext.Top - tilerow * cellSize
                    Dim extentRight = extentLeft + 256 * cellSize
                    Dim extentBottom = extentTop - 256 * cellSize
                    Dim tileRaster As New RasterM(256, 256, extentRight, extentLeft, extentTop, extentBottom)
                    ' A tile holds 65536 cells (256 by 256) and starts filled with -9999, so cells
                    ' the callback leaves alone are written as NoData.
                    Dim dat = New Single(65535) {}
                    Utility.Buffers.ArraySetAllVB(dat, VariableNoData)
                    dat = getTileValues(dat, tileRaster)
                    w.WriteTile(tileid, dat)
                Next
            Next
        End Using
        ' The georeference is added once the writer has closed, using the top-left corner of the
        ' extent and the cell size.
        InterpolatedLayer.AddSRSGeorefAddo(tiffExportFilename, width, height, ext.Left, ext.Top, cellSize, False, Nothing, Nothing, Nothing)
    End Sub

#End Region

#Region "Utility Functions"


    ''' <summary>
    ''' Version 1 files must hold both the Names and IDs datasets; the message names the first one
    ''' missing.
    ''' </summary>
    Private Shared Function IsCorrectlyFormatted(hr As H5Reader, ByRef errMessage As String) As Boolean
        If Not hr.ExistsAsDataset(NAMES_HDF) Then
            errMessage = "Dataset Names does not exist."
            Return False
        ElseIf Not hr.ExistsAsDataset(IDS_HDF) Then
            errMessage = "Dataset IDs does not exist."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Hash of the tif and HDF write times plus every override polygon and its class; Nothing when
    ''' a needed file is missing, so callers can treat the data as out of date.
    ''' </summary>
    Public Function ComputeDataHash() As Byte()
        If Not IO.File.Exists(HDFFilename) Then Return Nothing
        Dim hash As New Hash()
        If _hasRasterFile Then
            If Not IO.File.Exists(TiffFilename) Then Return Nothing 'flags out of date files
            hash.Add(IO.File.GetLastWriteTime(TiffFilename))
        End If
        hash.Add(IO.File.GetLastWriteTime(HDFFilename))
        _overridePolygonLayer.HashAppend(hash)
        Return hash.HashBytes()
    End Function

    ''' <summary>
    ''' Latest write time among the layer's files: the HDF and, in virtual mode, each dependency's
    ''' own date, otherwise the tif if it has a raster. A missing HDF gives Date.MinValue.
    ''' </summary>
    Public Overrides Function DateLastModified() As Date
        If Not IO.File.Exists(HDFFilename) Then Return Date.MinValue
        Dim dtm As Date = IO.File.GetLastWriteTime(HDFFilename)
        If VirtualDependencyMode Then
            Dim dependencies = EvaluateVirtualDependencies()
            If dependencies Is Nothing Then Return dtm
            For Each virtualDep In dependencies
                Dim potentialDepModDate = virtualDep.DateLastModified()
                If potentialDepModDate > dtm Then dtm = potentialDepModDate
            Next
            Return dtm
        Else
            Dim tiffDtm As Date = DateTime.MinValue
            If HasRasterFile AndAlso IO.File.Exists(TiffFilename) Then tiffDtm = IO.File.GetLastWriteTime(TiffFilename)
            Return If(dtm > tiffDtm, dtm, tiffDtm)
        End If
    End Function

    ''' <summary>
    ''' Fills values with the class ID of each cell of raster through the resampler; False, with
    ''' ErrorMessage set, when the HDF is missing, no resampler can be built or resampling throws.
    ''' </summary>
    Public Function Rasterize(raster As RasterM, ByRef values As Integer()) As Boolean
        Try
            If Not IO.File.Exists(SourceFilename) Then
                ErrorMessage = "Unable to find file: " & SourceFilename.InSingleQuotes
                Return False
            End If
            Dim r = Resampler
            If r Is Nothing Then
                ErrorMessage = "Could not initialize reader for " & Name & ": " & SourceFilename.InSingleQuotes()
                Return False
            End If
            Dim rd = Converter.Convert(raster)
            r.Resample(New ResampleArgs(rd), values)
            Return True
        Catch ex As Exception
            ErrorMessage = "Error getting data from file: " + SourceFilename.InSingleQuotes + ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A class name must be non-empty, contain no slash or backslash and not be "NoData"; e.g.
    ''' "Forest" passes while "Forest/Dense" fails.
    ''' </summary>
    Public Shared Function IsValidClassificationName(className As String) As Boolean
        If String.IsNullOrEmpty(className) Then Return False
        'don't ever name a class with either of these symbols
        If className.Contains("/") OrElse className.Contains("\") Then Return False
        If className.RoughlyEquals("NoData") Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Set of valid names used by the override polygons; duplicates collapse, so two polygons named
    ''' "Pond" add one class.
    ''' </summary>
    Private Function GetValidClassificationNames() As HashSet(Of String)
        Dim class_names As New HashSet(Of String)
        For p = 0 To _overridePolygonLayer.FeatureCount() - 1
            Dim nm = _overridePolygonLayer.GetClassificationName(p)
            If IsValidClassificationName(nm) Then
                class_names.Add(nm)
            End If
        Next
        Return class_names
    End Function
    ''' <summary>
    ''' Prefix marking base override columns in a table; ParseClassificationTablesForBaseOverrides
    ''' strips it to get the variable name.
    ''' </summary>
    Public Const BaseOverridePrefix As String = "Base Override - "
    ''' <summary>
    ''' Table with read-only ID and Name columns followed by one Single column per parameter, one
    ''' row per class; a null classification gives only the columns.
    ''' </summary>
    Public Shared Function GetClassificationVariablesAsDataTable(classification As IClassification, parameters As ParameterSet) As DataTable
        If parameters Is Nothing Then parameters = New ParameterSet
        Dim dt As New DataTable
        Dim ColumnName As New DataColumn("Name", GetType(String))
        Dim ColumnID As New DataColumn(DTID, GetType(Integer))
        ColumnName.ReadOnly = True
        ColumnID.ReadOnly = True
        dt.Columns.Add(ColumnID)
        dt.Columns.Add(ColumnName)
        For f As Integer = 0 To parameters.Count - 1
            Dim p = parameters(f)
            dt.Columns.Add(New DataColumn(p.VariableName, GetType(Single)))
        Next
        If classification IsNot Nothing Then
            For Each ky In classification.GetAllClassifications()
                Dim r As DataRow = dt.NewRow()
                r(ColumnName) = ky.Value
                r(ColumnID) = ky.Key
                AssignColumnsInRow(r, ky.Value, parameters)
                dt.Rows.Add(r)
            Next
        End If
        Return dt
    End Function

    Private Shared Sub AssignColumnsInRow(row As DataRow, className As String, parameters As ParameterSet)
        For f = 0 To parameters.Count - 1
            Dim p = parameters(f)
            AssignColumnInRow(row, className, p, p.VariableName)
        Next
    End Sub

    Private Shared Sub AssignColumnInRow(row As DataRow, className As String, parameter As Parameter, colName As String)
        If parameter.Values.ContainsKey(className) Then
            Dim val = parameter.Values(className)
            ' The -9999 fill, the Single extremes and NaN all count as no value and show as an
            ' empty cell.
            If val = VariableNoData OrElse
                val = Single.MaxValue OrElse
                val = Single.MinValue OrElse
                Single.IsNaN(val) Then
                row(colName) = DBNull.Value 'or null or something.. or color the cell red for easy editing
            Else
                row(colName) = val
            End If
        Else
            row(colName) = DBNull.Value 'or null or something.. or color the cell red for easy editing
        End If
    End Sub

    ''' <summary>
    ''' New set with the same variable names and no values.
    ''' </summary>
    Public Shared Function CopyVariableNamesFromParameterSet(copyFrom As ParameterSet) As ParameterSet
        Return New ParameterSet(copyFrom.Select(
            Function(para)
                Return New Parameter(para.VariableName)
            End Function).ToList())
    End Function

    ''' <summary>
    ''' Adds, for each parameter, a "Base Override - " column filled from the matching parameter in
    ''' parameterValues; variables missing there leave the column empty.
    ''' </summary>
    Public Shared Function GetClassificationVariablesAsDataTable(classification As IClassification, parameterDefinitions As ParameterSet, parameterValues As ParameterSet) As DataTable
        Dim DT As DataTable = GetClassificationVariablesAsDataTable(classification, parameterDefinitions)
        Dim clone = CopyVariableNamesFromParameterSet(parameterDefinitions)
        For Each p In clone
            Dim dc = New DataColumn(BaseOverridePrefix + p.VariableName)
            DT.Columns.Add(dc)
            Dim base = parameterValues.Parameters.Find(Function(v) v.VariableName = p.VariableName)
            If base IsNot Nothing Then
                For Each r As DataRow In DT.Rows
                    Dim className = r("Name").ToString()
                    AssignColumnInRow(r, className, base, dc.ColumnName)
                Next
            End If
        Next
        Return DT
    End Function

    ''' <summary>
    ''' Reads the override columns of a table into a new parameter set: "Base Override - ManningsN"
    ''' becomes variable ManningsN, or with featureName "Reach1" the prefix is "Reach1 - ". Empty,
    ''' non-numeric and NaN cells are skipped; any exception returns False.
    ''' </summary>
    Public Shared Function ParseClassificationTablesForBaseOverrides(dt As DataTable, parameterDefinitions As ParameterSet, ByRef baseOverrideParams As ParameterSet, Optional featureName As String = Nothing) As Boolean
        Try
            If featureName Is Nothing Then
                featureName = BaseOverridePrefix
            Else
                featureName = featureName + " - "
            End If

            baseOverrideParams = New ParameterSet

            For f = 0 To dt.Columns.Count - 1
                Dim cname = dt.Columns(f).ColumnName
                If cname.RoughlyEquals("Name") OrElse cname.RoughlyEquals("ID") Then Continue For
                If cname.Contains(featureName) Then
                    cname = cname.Substring(featureName.Length)
                    baseOverrideParams.Add(New Parameter(cname))
                End If
            Next

            For Each r As DataRow In dt.Rows
                Dim cnName = TryCast(r("Name"), String)
                Dim cnID As Integer = CInt(r("ID"))

                For f = 0 To dt.Columns.Count - 1
                    Dim columnName = dt.Columns(f).ColumnName
                    If columnName.RoughlyEquals("Name") OrElse columnName.RoughlyEquals("ID") Then Continue For
                    If columnName.Contains(featureName) Then
                        columnName = columnName.Substring(featureName.Length)
                        Dim valueO = r(f)
                        If IsDBNull(valueO) OrElse String.IsNullOrEmpty(CStr(valueO)) Then Continue For
                        Dim value As Single
                        If Not [Single].TryParse(CStr(valueO), value) OrElse [Single].IsNaN(value) Then Continue For
                        baseOverrideParams.Parameters.First(Function(v) v.VariableName = columnName).Values(cnName) = value
                    End If
                Next
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Turns an edited table back into a classification and a parameter set: every column other
    ''' than Name and ID becomes a variable, each row sets its ID to its name, and empty cells are
    ''' skipped. A cell that does not convert to Single throws and the result is False.
    ''' </summary>
    Public Shared Function ParseClassificationTables(dt As DataTable, ByRef classification As Classification, ByRef vars As ParameterSet, ByRef IDsToExclude As List(Of Integer)) As Boolean
        Try

            classification = New Classification()
            vars = New ParameterSet
            IDsToExclude = New List(Of Integer)


            For f = 0 To dt.Columns.Count - 1
                Dim cname = dt.Columns(f).ColumnName
                If cname.RoughlyEquals("Name") OrElse cname.RoughlyEquals("ID") Then Continue For
                vars.Add(New Parameter(cname))
            Next

            For Each r As DataRow In dt.Rows
                Dim cnName = TryCast(r("Name"), String)
                Dim cnID As Integer = CInt(r("ID"))


                classification.Set(cnID, cnName)

                For f As Integer = 0 To dt.Columns.Count - 1
                    Dim columnName = dt.Columns(f).ColumnName
                    If columnName.RoughlyEquals("Name") OrElse columnName.RoughlyEquals("ID") Then Continue For
                    Dim valueO = r(f)
                    If IsDBNull(valueO) Then Continue For
                    Dim value = CType(valueO, Single)
                    ' Values are keyed by class name, so two rows with the same name leave the
                    ' later row's values.
                    vars.Parameters.First(Function(v) v.VariableName = columnName).Values(cnName) = value
                Next

            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns one value per class, in the order of GetNames, for the named variable; classes
    ''' without a value and every class when the variable is absent get -9999.
    ''' </summary>
    Public Function TryGetOverrideValues(variableName As String) As Single()
        Dim vals(Count - 1) As Single
        For f = 0 To Count - 1
            vals(f) = VariableNoData
        Next
        Dim manningsParam = _baseParameters?.FirstOrDefault(Function(cv) cv.VariableName.RoughlyEquals(variableName))
        If manningsParam Is Nothing Then Return vals
        Dim names = GetNames()
        For f = 0 To Count - 1
            Dim landCover = names(f)
            Dim value As Single
            If manningsParam.Values.TryGetValue(landCover, value) Then
                vals(f) = value
            Else
                vals(f) = VariableNoData
            End If
        Next
        Return vals
    End Function

    Public Function TryGetManningsOverrideValues() As Single()
        Return TryGetOverrideValues(MANNINGS_HDF)
    End Function

    Private Function TryGetLCName(id As Integer) As String
        Return Classification.GetName(id)
    End Function

    Public Function TryGetManningsN() As Parameter
        Return _baseParameters?.FirstOrDefault(Function(cv) cv.VariableName.RoughlyEquals(MANNINGS_HDF))
    End Function

    ''' <summary>
    ''' Short labels for the two LandCover variables; any other name is returned unchanged.
    ''' </summary>
    Private Function TryGetShortVariableName(varname As String) As String
        If varname.RoughlyEquals(MANNINGS_HDF) Then Return "n"
        If varname.RoughlyEquals(PERCENTIMPERV_HDF) Then Return "%I"
        Return varname
    End Function

    ''' <summary>
    ''' Looks up a named property; on a miss value is set to NaN and the result is False.
    ''' </summary>
    Public Function TryGetPropertyValue(name As String, ByRef value As Single) As Boolean
        If _properties.ContainsKey(name) Then
            value = _properties(name)
            Return True
        Else
            value = Single.NaN
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only updates properties that already exist; an unknown name is not added and returns False.
    ''' </summary>
    Public Function TrySetPropertyValue(name As String, value As Single) As Boolean
        If _properties.ContainsKey(name) Then
            _properties(name) = value
            Return True
        Else
            'the property does not exist, perhaps add the property?
            Return False
        End If
    End Function

#End Region

    Public Function GetNames() As String()
        ' Class names, in the order GetAllClassifications yields them; throws when Classification
        ' is Nothing.
        Return Classification.GetAllClassifications().Values.ToArray()
    End Function

    Public Function GetIDs() As Integer()
        Return Classification.GetAllClassifications().Keys.ToArray()
    End Function

End Class
