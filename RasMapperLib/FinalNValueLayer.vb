Imports System.Text.Json.Serialization
Imports Geospatial.Core
Imports H5Assist.VB
Imports H5Assist.VB.Interop
Imports PipeClient

''' <summary>
''' Final n raster for the geometry: 2D flow-area n values first, then land-cover/region table
''' values, then cross-section n tables on 1D-mapped cells. Each later stage overwrites the earlier
''' ones.
''' </summary>
Public Class FinalNValueLayer
  Inherits InterpolatedLayer
  Implements IGeometryLayer

  Public Const HDFGroupName As String = "Geometry/Land Cover (Manning's n)"
  Public Const RegionAttributeName As String = "Manning's n Region Data Date"
  Public Const ValuesAttributeName As String = "Manning's n Values Data Date"
  ''' <summary>
  ''' Must differ from -1, which GetManningsFromTable reads as "outside every region".
  ''' </summary>
  Private Const CrossSectionSentinal As Integer = -2  '(some unique value not used for IDs)

  Private _dataReadTime As Date = Nothing
  Private _landCoverNames() As String = Nothing    'list of cover types for each row of BaseManningsN
  Private _lcBaseManningsN() As Single = Nothing   'manning's N for each land-cover type
  Private _regionManningsN(,) As Single = Nothing  'For each land-cover type, a manning's N value for each region.
  Private _landCoverLayer As LandCoverLayer = Nothing
  Protected _bmp As Bitmap = Nothing
  Private _regionFIDRaster() As Integer = Nothing
  Private _landCoverID() As Integer = Nothing
  ''' <summary>
  ''' Indexed directly by land-cover ID, so IDs must lie in 0..255. An entry of -1 means the ID has
  ''' no row in _landCoverNames.
  ''' </summary>
  Private _landCoverIDtoRow(0 To &HFF) As Integer
  Private _Geometry As RASGeometry

  Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    Get
      Return _Geometry
    End Get
  End Property


  Private _ForwardEditRequestsToParent As Boolean = True
  Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
    Get
      Return _ForwardEditRequestsToParent
    End Get
  End Property

  Public Const sLandCoverManningsN As String = "Final n Values"

  Public Overrides ReadOnly Property DefaultLayerName As String
    Get
      Return sLandCoverManningsN
    End Get
  End Property

  Public Sub New(geometry As RASGeometry)
    MyBase.New(sLandCoverManningsN, geometry.SourceFilename)
    _Geometry = geometry
  End Sub

  Public Overrides ReadOnly Property Extent As Extent
    Get
      Return Geometry.Extent
    End Get
  End Property

  Public Overrides Function LayerHasData(Optional hr As H5Reader = Nothing) As Boolean
    Dim nLayer = Geometry.NValueLayer
    Return nLayer IsNot Nothing AndAlso nLayer.SourceFileExists
  End Function

  Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
    Get
      Return HDFGroupName
    End Get
  End Property

  Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
  End Sub

  Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
  End Sub

  ''' <summary>
  ''' Same layering as Resample, but without the cross-section stage.
  ''' </summary>
  Private Sub Export(tiffFilename As String, cellSize As Double)
    Dim lcNValueLayer = Geometry.NValueLayer
    If lcNValueLayer Is Nothing Then
      MessageBox.Show("No associated land-cover layer found")
      Return
    End If
    If Not lcNValueLayer.AllSourceFilesExist Then
      MessageBox.Show("Associated land-cover has missing files.")
      Return
    End If
    EnsureCurrentData()
    lcNValueLayer.Export(tiffFilename, cellSize,
      Function(mann As Single(), tile As RasterM) As Single()
        ' Set the final n to the hdf n for d2 flow areas
        With Geometry.D2FlowArea
          For fID As Integer = 0 To .FeatureCount - 1
            Dim d2Mesh = .Mesh(fID)
            If d2Mesh.IsComplete Then
              Dim meshN As Single = .GetManningsN(fID)
              ' Zero is accepted here, unlike IsValidNValue, which requires n > 0.
              If meshN >= 0 AndAlso meshN <> Single.MaxValue AndAlso Not Single.IsNaN(meshN) Then
                d2Mesh.Perimeter.RasterizeOnto(tile, mann, meshN)
              End If
            End If
          Next
        End With
        Dim lcIDRaster() As Integer = Nothing
        ' Table values are written after the mesh values, so they win wherever the lookup returns
        ' a value that Resample would also accept.
        lcNValueLayer.Rasterize(tile, lcIDRaster)
        Dim regionFIDRaster() As Integer = Geometry.LandCoverRegions.Rasterize(tile)
        For i As Integer = 0 To regionFIDRaster.Length - 1
          Dim n As Single = GetManningsFromTable(lcIDRaster(i), regionFIDRaster(i))
          If n <> Single.MaxValue AndAlso n <> -9999.0F AndAlso n >= 0 Then
            mann(i) = n
          End If
        Next
        Return mann
      End Function)
  End Sub

  Public Sub EnsureCurrentData()

    ' Without a source file the cached tables are kept as they are.
    If Not IO.File.Exists(SourceFilename) Then Return

    'Check if EnsureCurrentData is called multipe times, but the source file hasn't changed.
    If _landCoverLayer Is Geometry.NValueLayer AndAlso
       _dataReadTime = SourceFileDate AndAlso
       If(_lcBaseManningsN?.SequenceEqual(_Geometry.LandCoverRegions.GetOverriddenNValues), True) Then
      Return
    End If

    ' The date and layer are recorded before reading, so the cache check above compares against
    ' this read.
    _dataReadTime = SourceFileDate
    _landCoverLayer = Geometry.NValueLayer
    ' With no layer, all tables are cleared, and GetManningsFromTable cannot be used until a layer
    ' exists.
    If _landCoverLayer Is Nothing Then
      _landCoverNames = Nothing
      _lcBaseManningsN = Nothing
      _regionManningsN = Nothing
      Return
    End If

    _landCoverNames = _landCoverLayer.GetNames()
    'Get the base data that land cover n values (not region masked yet).
    _lcBaseManningsN = _landCoverLayer.TryGetManningsOverrideValues()
    If _landCoverNames IsNot Nothing Then
      If _lcBaseManningsN Is Nothing OrElse
         _lcBaseManningsN.Count <> _landCoverNames.Count Then
        ' If the override values are missing or their count differs from the name count, the base
        ' n values become zeros. Zero is invalid, so only valid region overrides below can give
        ' such a type a usable base value.
        ReDim _lcBaseManningsN(_landCoverNames.Count - 1)
      End If
      'Any value <= 0, absurdly high or NaN is an
      'invalid n value, not to be considered at all.
      Dim IsValidNValue As Func(Of Single, Boolean) =
        Function(v As Single) As Boolean
          Return v > 0S AndAlso
                 v <> Single.MaxValue AndAlso
                 Not Single.IsNaN(v)
        End Function

      Dim regionNames() As String = Geometry.LandCoverRegions.GetLCNames
      Dim regionNValues() As Single = Geometry.LandCoverRegions.GetOverriddenNValues
      Dim regionCount As Integer = Geometry.LandCoverRegions.FeatureCount
      If regionNames Is Nothing Then regionNames = New String() {}
      If regionNValues Is Nothing Then regionNValues = New Single() {}
      ' With zero regions the second dimension is empty, and only base values are used.
      ReDim _regionManningsN(_landCoverNames.Count - 1, regionCount - 1)
      For landCoverRowIndex As Integer = 0 To _landCoverNames.Count - 1
        For regionFID As Integer = 0 To regionCount - 1
          'Use float.MaxValue as the sentinal for corner cases
          '<=0 and NoData should be overridden (more info as to what the overrides mean later).
          _regionManningsN(landCoverRowIndex, regionFID) = Single.MaxValue
        Next
      Next
      'For each land-cover type...
      If regionNames IsNot Nothing Then
        For i As Integer = 0 To regionNames.Count - 1
          Dim thisNName As String = regionNames(i)
          Dim nValue As Single = regionNValues(i)
          For landCoverID As Integer = 0 To _landCoverNames.Count - 1
            Dim lcName = _landCoverNames(landCoverID)
            ' Names match case-insensitively in the current culture. The first matching land-cover
            ' type takes the value (see Exit For).
            If String.Equals(thisNName, lcName, StringComparison.CurrentCultureIgnoreCase) Then
              If IsValidNValue(nValue) Then
                _lcBaseManningsN(landCoverID) = nValue
              End If

              For regionFID As Integer = 0 To regionCount - 1
                Dim lookup = Geometry.LandCoverRegions.GetLandCoverMapping(regionFID)
                Dim optNValue As Single = Nothing
                ' A region's mapping is keyed by the land-cover name. Missing or invalid entries
                ' leave Single.MaxValue, which later falls back to the base value.
                If lookup.TryGetValue(thisNName, optNValue) AndAlso IsValidNValue(optNValue) Then
                  _regionManningsN(landCoverID, regionFID) = optNValue
                End If
              Next
              Exit For
            End If
          Next
        Next
      End If
      With Geometry.NValueLayer
        Dim lcID() As Integer = .GetIDs
        Dim lcName() As String = .GetNames
        ' Reset to -1 first so IDs absent from this layer map to no row. Array.IndexOf also gives
        ' -1 for a name not in _landCoverNames.
        Utility.Buffers.ArraySetAllVB(_landCoverIDtoRow, -1)
        For i As Integer = 0 To lcID.Count - 1
          Dim id As Integer = lcID(i)
          Dim name As String = lcName(i)
          Dim row As Integer = Array.IndexOf(_landCoverNames, name)
          _landCoverIDtoRow(id) = row
        Next
      End With
    End If
  End Sub

  ''' <summary>
  ''' The base n value of a land cover, outside any region.
  ''' </summary>
  Public Function GetManningsN(landCoverID As Integer) As Single
    Return GetManningsFromTable(landCoverID, -1)
  End Function

  Public Function GetManningsFromTable(landCoverID As Integer, regionFID As Integer) As Single
    ' Land-cover ID 0 outside every region yields NoData instead of a table lookup.
    If landCoverID = 0 AndAlso regionFID = -1 Then Return NoData
    Dim lcRowIndex As Integer = _landCoverIDtoRow(landCoverID)
    If lcRowIndex = -1 Then Return NoData
    If _regionManningsN Is Nothing Then
      If _lcBaseManningsN Is Nothing Then Return NoData
      Return _lcBaseManningsN(lcRowIndex)
    End If

    If regionFID < 0 Then Return _lcBaseManningsN(lcRowIndex)
    'Here we have a known landCoverType AND a known region. Get the nvalue from that table.
    Dim regionValue = _regionManningsN(lcRowIndex, regionFID)
    'If the region offers no n value (e.g. cell was inside a region but the lcrExclude property set
    'then the n value for the region will either a) not be set or be some invalid value.
    'BUT, if the LCType, without the region exclusion, would have had a valid n value, we want that.
    'So, if we pick up an invalid n-value, let's try again without the region mask. 
    'We'll stick with uglyness and use float.MaxValue which is, of course, invalid.
    If regionValue = Single.MaxValue OrElse regionValue <= 0 Then
      Return _lcBaseManningsN(lcRowIndex)
    End If
    Return regionValue
  End Function

  Private Sub ResampleInternal(landCover As LandCoverLayer,
                               raster As RasterM,
                               ByRef nValues() As Single,
                               ByRef landCoverIDRaster() As Integer,
                               ByRef regionFIDRaster() As Integer)

    Utility.Buffers.EnsureArraySize(nValues, raster.CellCount)
    ' Cells no stage writes to stay NoData.
    Utility.Buffers.ArraySetAllVB(nValues, NoData)

    If landCover.Rasterize(raster, landCoverIDRaster) = False Then
      ErrorMessage = "Error resampling associated Land Cover Layer: " & landCover.ErrorMessage
      Return
    End If

    regionFIDRaster = Geometry.LandCoverRegions.Rasterize(raster)

    ' Set the final n to the hdf n for d2 flow areas
    With Geometry.D2FlowArea
      For fID As Integer = 0 To .FeatureCount - 1
        Dim d2Mesh = .Mesh(fID)
        'Do not apply any mannings values if this is not a valid mesh
        If d2Mesh.IsComplete Then
          Dim mann As Single = .GetManningsN(fID)
          If mann >= 0 AndAlso mann <> Single.MaxValue AndAlso Not Single.IsNaN(mann) Then
            d2Mesh.Perimeter.RasterizeOnto(raster, nValues, mann)
          End If
        End If
      Next
    End With

    ' The interpolation surface must exist before map points are computed and before
    ' upstream/downstream lookups below.
    If Geometry.IsResultFile = False Then Geometry.XSInterpolationSurface.EnsureInterpolationSurface()
    Dim mpList As Mapping.RASGeometryMapPoints = New Mapping.RASGeometryMapPoints(Geometry)
    mpList.ComputeFor1D(raster)
    Dim is2dCell = mpList.MappedPixels
    ' These are the same arrays the caller passed ByRef. The sentinel writes below therefore reach
    ' _landCoverID and _regionFIDRaster.
    Dim regionIDs = landCoverIDRaster
    Dim regionFIDs = regionFIDRaster
    Dim finalNValues = nValues

    'For each pixel in the stream network that is inside 
    'of a 1-d cross section
    Utility.Parallel.SmartFor(raster.CellMaxIndex,
                              Sub(start, fin)
                                For i As Integer = start To fin
                                  ' Cells mapped by the 1D cross sections are skipped here; they
                                  ' get their n from the cross-section tables below.
                                  If is2dCell IsNot Nothing AndAlso is2dCell(i) Then
                                    regionFIDs(i) = CrossSectionSentinal
                                    regionIDs(i) = 0 ' Sentinel allowed
                                    Continue For
                                  End If
                                  Dim mann = GetManningsFromTable(regionIDs(i), regionFIDs(i))
                                  ' A rejected value leaves the mesh value or NoData already in
                                  ' the cell.
                                  If mann <> Single.MaxValue AndAlso mann <> -9999.0F AndAlso mann >= 0 Then
                                    finalNValues(i) = mann
                                  End If
                                Next
                              End Sub, 4000)
    ' Set the n value for d1 cross sections
    With Geometry.XS
      Dim interpSurface = Geometry.XSInterpolationSurface
      Dim manningsTable(.FeatureCount - 1) As Point2DCollection

      ' For each cross section
      For xsIdx As Integer = 0 To .FeatureCount - 1
        ' Compute Stations for the mannings table, note: the mannings table stores station values
        Dim nValueTable = .GetManningsN(xsIdx)
        manningsTable(xsIdx) = New Point2DCollection(nValueTable.Count)
        For nIdx As Integer = 0 To nValueTable.Count - 1
          ' Stations are converted with ComputeM so they compare in the same measure as each map
          ' point's M.
          Dim s = .ComputeM(xsIdx, nValueTable(nIdx).X)
          manningsTable(xsIdx).Add(New Point2D(s, nValueTable(nIdx).Y))
        Next
        ' This sentinel is used for the upstream side of station 0 and the
        ' downstream aspect of the last station.
        manningsTable(xsIdx).Add(New Point2D(Single.MaxValue, 0))
      Next

      ' Ensure that each 1D mesh point gets the nValue
      For Each mpXSIS In mpList.MappedXSISs
        Dim xsID = mpXSIS.ID
        Dim upXSID = interpSurface.GetUpstreamXSID(xsID)
        Dim dnXSID = interpSurface.GetDownstreamXSID(xsID)

        For mpIdx As Integer = 0 To mpXSIS.MapPoints.Count - 1
          Dim mp = mpXSIS.MapPoints(mpIdx)
          ' Z above 0.5 uses the upstream cross section's table; otherwise the downstream one's.
          If mp.Z > 0.5 Then
            Dim nTable = manningsTable(upXSID)
            If nTable.Count = 0 Then Continue For

            ' Try to find the station that is > our station, then use the previous point's N-Value
            ' e.g. 0=>.56,100=>.5547 Then any point between 0 => 100, should be .56
            For nIdx As Integer = 1 To nTable.Count - 1
              ' The Single.MaxValue entry makes points past the last station take the last real n.
              ' Example: 0→0.06, 100→0.04; M=50 gives 0.06, M=150 gives 0.04. A point before the
              ' first station also takes the first n.
              If nTable(nIdx).X > mp.M Then
                nValues(mp.Index) = nTable(nIdx - 1).Y
                Exit For
              End If
            Next
          Else
            Dim nTable = manningsTable(dnXSID)
            If nTable.Count = 0 Then Continue For

            For nIdx As Integer = 1 To nTable.Count - 1
              If nTable(nIdx).X > mp.M Then
                nValues(mp.Index) = nTable(nIdx - 1).Y
                Exit For
              End If
            Next
          End If
        Next
      Next
    End With

  End Sub

  Public Overrides Function Resample(raster As RasterM, ByRef values() As Single) As Boolean
    'Apply defaults and such.
    If Geometry.NValueAssociation.HasAssociation = False Then
      ErrorMessage = "* Geometry not associated with a Manning's n Value layer"
      Return False
    End If
    If Geometry.IsEditingData Then
      ErrorMessage = "Cannot display Final n Values in Edit Mode"
      Return False
    End If

    Dim lcLayer = Geometry.NValueLayer
    If lcLayer Is Nothing Then
      ErrorMessage = "Error loading associated Manning's n layer"
      Return False
    End If
    ErrorMessage = ""
    EnsureCurrentData()

    ' A failed land-cover rasterize shows up only in ErrorMessage, because True is still returned.
    ResampleInternal(lcLayer, raster, values, _landCoverID, _regionFIDRaster)

    Return True 'Always true
  End Function

End Class
