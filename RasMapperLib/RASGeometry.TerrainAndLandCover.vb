Imports Ras.Common.Extensions
Imports Geospatial.GDALAssist
Imports Geospatial.IO
Imports Geospatial.Rasters
Imports Geospatial.Rasters.Classifications
Imports RasMapperLib.Utilities
Imports Utility
Imports Utility.Extensions
Imports Utility.Progress
Imports TiffAssist
Imports System.Drawing

Partial Public Class RASGeometry
    Inherits Layer
    Implements Utility.Systems.IStreamableObject
#Region "Geometry Layer"

#End Region

#Region "Layout / Default layers "
#Region "Terrain"
    'This grouping of code relates to the link between a geometry layer and a terrain layer

    'It is possible to have a geometry layer with no linked terrain.  
    'This situation can arise when creating a new geometry. The Terrain does not get created until after geometry creation, but the geometry
    '  is created before the terrain.  Thus it is possible to have a geometry with no terrain.
    ''' <summary>
    ''' The terrain layer that this geometry layer is associated with.
    ''' If a terrain layer has not been specified, we do a check to see if one can be found and set.
    ''' </summary>
    ''' <returns></returns>
    Public Property Terrain() As TerrainLayer
        Get
            ' Once a terrain is set, every lookup below is skipped until the field is replaced.
            If Me._terrain IsNot Nothing Then Return Me._terrain

            'First check to see if the source file has been created.
            ' This check prevents echoing terrain missing status messages during the time that a RASGeometry is created but the HDF file has not yet been
            If Not Me.SourceFileExists Then Return Nothing
            ' The prefix only names this layer, or its results, in the messages below.
            Dim prefix As String = Name.InSingleQuotes
            If Me.IsResultFile AndAlso Results IsNot Nothing Then prefix = Results.Name.InSingleQuotes

            'Here we have two scenario.  Either we are working with the Map gui 
            If SharedData.RasMapper IsNot Nothing Then
                'Starting with ContextRas from Map.

                'Try to find the layer by the terrain layer's source filename
                Dim terr As TerrainLayer = SharedData.RasMapper.TerrainsGroup.FindTerrain(Me._terrainFilename)
                ' A terrain found by filename is cached without SetTerrain, so nothing is written
                ' back to the file.
                If terr IsNot Nothing Then
                    Me._terrain = terr
                    Return Me._terrain
                End If
                'Can't find by filename, try by name
                If terr Is Nothing Then terr = SharedData.RasMapper.TerrainsGroup.FindTerrainByName(Me._terrainLayername)

                ' The name lookup also failed, so the first terrain in the group is used.
                ' SetTerrain writes this choice to the geometry's parameters.
                If terr Is Nothing Then
                    'If we can't find the layer in the layers collection, the project might not have been set for us, so we use the first one.
                    terr = SharedData.RasMapper.TerrainsGroup.FindAllTerrains().FirstOrDefault()

                    If terr IsNot Nothing Then
                        SetTerrain(terr)
                        SharedData.ReportMessage("Geometry " & prefix & " association was set to the first available terrain " & terr.Name.InSingleQuotes, False, False)
                    End If
                Else
                    SetTerrain(terr)
                End If
                ' Runs on both paths, so when no terrain exists at all the field stays Nothing and
                ' the next Get searches again.
                Me._terrain = terr
            ElseIf IO.File.Exists(Me._terrainFilename) Then
                'In the CrossSection Editor, just load in a terrain layer and return.
                Me._terrain = New TerrainLayer("Terrain", Me._terrainFilename)
            ElseIf SharedData.RasMapDoc IsNot Nothing Then
                'HeadlessRas (non map display)
                Dim terr = RasMapperCom.GetTerrainFromXML(SharedData.RasMapDoc, Me._terrainLayername)
                If terr IsNot Nothing Then
                    SetTerrain(terr)
                Else
                    'If the Geometry is from RAS it's possible we've never seen it before or 
                    ' the layer xml is dated.  here we just try to find a project terrain file which is available.
                    Dim terrainfilenames = RasMapperCom.TerrainFilesAvailable()
                    ' Only a terrain whose source files all exist is accepted. Exit For keeps the
                    ' first such match.
                    For Each terrainFilename As String In terrainfilenames
                        Dim terrLyr As New TerrainLayer("Terrain", terrainFilename)
                        If terrLyr.AllSourceFilesExist Then
                            ' Set this terrain and warn the user
                            SetTerrain(terrLyr)
                            ' SetTerrain has already stored the terrain in _terrain, so its Name
                            ' is available here.
                            SharedData.ReportMessage("Geometry " & prefix & " association was set to the first valid terrain layer (" & Me._terrain.Name & ")", False, False)
                            Exit For
                        End If
                    Next
                End If
            End If
            Return Me._terrain

        End Get
        Set(value As TerrainLayer)
            SetTerrain(value)

        End Set
    End Property

    ''' <summary>
    ''' Returns "" when the file, the Geometry group or the attribute is missing. A stored relative
    ''' path is resolved against the geometry file's own location.
    ''' </summary>
    Public Shared Function GetAssociatedTerrainFilename(geoHDFFilename As String) As String

        If IO.File.Exists(geoHDFFilename) Then
            Using hw As New H5Assist.VB.H5Reader(geoHDFFilename)

                'First, see if we can get the answer from the HDF .... first look under geometry:
                If hw.ExistsAsGroup(sGeometry) Then
                    Dim attributeNames = hw.GetAttributeNames(sGeometry)
                    If attributeNames.Contains("Terrain Filename") Then
                        Dim attrValue = ""
                        hw.ReadAttributeScalar(Of String)(sGeometry, "Terrain Filename", attrValue)
                        Return Utilities.Path.MakeAbsolute(attrValue, geoHDFFilename)
                    End If
                End If
            End Using
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Unlike SetTerrainTemporary, this also writes the parameters, so the change persists.
    ''' </summary>
    Public Sub SetTerrain(terrain As TerrainLayer)
        Call SetTerrainTemporary(terrain)
        Call WriteParameters()
    End Sub

    ''' <summary>
    ''' Update the "Terrain Filename" in geometry and flow area HDF groups.
    ''' </summary>
    ''' <remarks>
    ''' In the RasMapperLib we don't know how RasMapper updates this file, but we do need to update the file whenver we change.
    ''' This is in then only location where the HDF file changes outside of the RasMapper program layers.
    ''' </remarks>
    Public Shared Sub UpdateAssociatedFilenames(prevFilename As String, newFilename As String)
        ' newFilename must already exist. prevFilename is used only to resolve paths that were
        ' stored relative to the old location.
        If IO.File.Exists(newFilename) = False Then Exit Sub
        Dim groupname As String = sGeometry
        Using hw As New H5Assist.VB.H5Writer(newFilename)
            If hw.ExistsAsGroup(groupname) = False Then Exit Sub

            If hw.GetAttributeNames(groupname).Contains("Terrain Filename") Then
                UpdateAssociatedFilenames(hw, prevFilename, newFilename, groupname, "Terrain Filename")
            End If
            ' Associations are updated even when no "Terrain Filename" attribute exists.
            GeometryAssociation.UpdateAssociations(hw, prevFilename, sGeometry, GeometryAssociation.AllKnownAssociationNames)

            ' Each 2D flow area can carry its own terrain path and associations, so every subgroup
            ' is re-based as well.
            groupname = "Geometry/2D Flow Areas"
            If hw.ExistsAsGroup(groupname) Then
                Dim groupNames = hw.GetGroupNames(groupname)
                For Each gname In groupNames
                    Dim fullGName = groupname & "/" & gname
                    If hw.GetAttributeNames(fullGName).Contains("Terrain Filename") Then
                        UpdateAssociatedFilenames(hw, prevFilename, newFilename, fullGName, "Terrain Filename")
                    End If
                    GeometryAssociation.UpdateAssociations(hw, prevFilename, fullGName, GeometryAssociation.AllKnownAssociationNames)
                Next
            End If

        End Using
    End Sub
    ''' <summary>
    ''' Rebases a stored path. It is made absolute against the old file location, then made relative
    ''' to the new one, and then written back.
    ''' </summary>
    Private Shared Sub UpdateAssociatedFilenames(hw As H5Assist.VB.H5Writer, prevFilename As String, newFilename As String, groupname As String, attrname As String)


        Dim tfilename = ""
        hw.ReadAttributeScalar(Of String)(groupname, attrname, tfilename)
        'now see if it's relative and if so make it absolute.
        tfilename = Utilities.Path.MakeRelative(Utilities.Path.MakeAbsolute(tfilename, prevFilename), newFilename)
        hw.WriteAttribute(Of String)(groupname, attrname, tfilename)
    End Sub

    ''' <summary>
    ''' Passing Nothing clears the layer but keeps the last filename and layer name, so the Terrain
    ''' getter can still find it again by those.
    ''' </summary>
    Public Sub SetTerrainTemporary(terrain As TerrainLayer)
        Me._terrain = terrain
        'Make sure the terrain filename property is now pointed to the proper terrain.
        If Me._terrain IsNot Nothing Then
            Me._terrainFilename = Me._terrain.SourceFilename
            Me._terrainLayername = Me._terrain.Name
        End If
    End Sub
#End Region
#Region "Classification layers, their resamplers, and their Parameters to which the classifications are associated."
#Region "N Values"

    Public ReadOnly Property NValueAssociation As GeometryAssociation
        Get
            Return Me._nValueAssociation
        End Get
    End Property

    ''' <summary>
    ''' The N-Value raster layer that supplies the N-values used in stage-flow computations
    ''' </summary>
    ''' <returns></returns>
    Public Property NValueLayer() As LandCoverLayer
        Get
            ' Returns Nothing when there is no association or when the associated layer is not a
            ' LandCoverLayer.
            Return TryCast(Me._nValueAssociation?.Layer, LandCoverLayer)
        End Get
        Set(value As LandCoverLayer)
            ' Order matters here. The association changes first, then it is persisted, and then
            ' the cached resampler is dropped so the next read rebuilds it from the new layer.
            Me._nValueAssociation?.ChangeAssociation(value)
            Me.WriteParameters()
            Me.NValueDataChanged()
        End Set
    End Property

    Public ReadOnly Property NValueResampler() As ParameterResampler
        Get
            ' Built lazily and cached until NValueDataChanged clears it. It returns Nothing, and
            ' caches nothing, when the N-value layer or its resampler is missing.
            If Me._landCoverResampler Is Nothing Then
                'Create a land cover resampler based on the Base Parameters defined in the RASLandCoverRegions layer 
                'and overrides from the LandCoverOverrideRegions layer.                
                Dim baseResampler = If(Me.NValueLayer Is Nothing, Nothing, Me.NValueLayer.Resampler)
                If baseResampler Is Nothing Then Return Nothing
                'Get a list of LandCover Override polygons and recasts the objects in way that ParameterResampler is expecting.                
                Dim polys As New List(Of ParameterizedPolygon)
                For i As Integer = 0 To Me.LandCoverRegions.FeatureCount - 1
                    Dim poly = Me.LandCoverRegions.Polygon(i)
                    ' Invalid polygons are skipped, so indexes in polys do not line up with
                    ' feature indexes.
                    If Polygon.IsValidPolygon(poly) = False Then Continue For
                    'Get the dictionary of NVal values from the landcover override region.
                    Dim regionValuesDict = Me.LandCoverRegions.GetLandCoverMapping_StripNoData(i)
                    Dim cv As New Parameter("ManningsN")
                    For Each kv In regionValuesDict
                        cv.AddOverride(kv.Key, kv.Value)
                    Next
                    Dim cvSet As New ParameterSet({cv})
                    polys.Add(New ParameterizedPolygon(RasMapperLib.Utilities.Converter.Convert(poly), cvSet))
                Next
                'The parameter set for this polygon layer is the Base NValues defined in the LandCoverRegions layer.
                Dim overrideOldCV = Me.LandCoverRegions.GetBaseNValueClassificationVariable()
                'The resulting parameter set should not contain any NoData values from the user input. This is tough to track during editing so
                'we strip it out at this point
                StripNoData(overrideOldCV)
                Dim oldParamSet As New ParameterSet({overrideOldCV})

                'First we take the oldParameterSet and override any values in the NValueLayer parameters
                Dim newParamSet = Me.NValueLayer.Parameters.OverrideWith(oldParamSet)

                _landCoverResampler = New ParameterResampler(baseResampler, newParamSet, polys)
            End If

            Return _landCoverResampler
        End Get
    End Property
    Private Shared Sub StripNoData(cv As Parameter)
        ' NaN, Single.MaxValue and -9999 all count as no-data and are removed so they cannot
        ' override real values.
        cv.Values.RemoveWhere(Function(kvp) Single.IsNaN(kvp.Value) OrElse kvp.Value = Single.MaxValue OrElse kvp.Value = -9999.0)
    End Sub

    Public ReadOnly Property NValueRasterizationLayer() As InterpretationRasterizerLayer
        Get
            Return Me._NValueRasterizationLayer
        End Get
    End Property

    ''' <summary>
    ''' Tells the rasterizer to redraw and drops the cached resampler so it is rebuilt on next use.
    ''' </summary>
    Private Sub NValueDataChanged()
        Call Me.NValueRasterizationLayer()?.NotifyDataChanged()
        Me._landCoverResampler = Nothing
    End Sub
#End Region

#Region "Infiltration"
    Public ReadOnly Property InfiltrationAssociation As GeometryAssociation
        Get
            Return Me._infiltrationAssociation
        End Get
    End Property
    ''' <summary>
    ''' The Infiltration raster layer that supplies the Infiltrations used in stage-flow computations
    ''' </summary>
    ''' <returns></returns>
    Public Property InfiltrationLayer() As LandCoverLayer
        Get
            Return TryCast(Me._infiltrationAssociation?.Layer, LandCoverLayer)
        End Get
        Set(value As LandCoverLayer)
            Me._infiltrationAssociation?.ChangeAssociation(value)
            Me.WriteParameters()
            Me.InfiltrationDataChanged()
        End Set
    End Property

    Public ReadOnly Property InfiltrationResampler() As ParameterResampler
        Get
            If Me._infiltrationParameterResampler Is Nothing Then
                Me._infiltrationParameterResampler = MakeDefaultParameterResampler(Me.InfiltrationLayer, Me.InfiltrationOverrideRegions)
            End If
            Return Me._infiltrationParameterResampler
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the layer or its resampler is missing. Otherwise overrideLyr must not
    ''' be Nothing, because it supplies both the polygons and the base parameters.
    ''' </summary>
    Private Shared Function MakeDefaultParameterResampler(layer As LandCoverLayer, overrideLyr As InterpretationOverrideLayer) As ParameterResampler
        If layer Is Nothing Then Return Nothing
        Dim baseResampler As IClassificationResampler = layer.Resampler
        If baseResampler Is Nothing Then Return Nothing
        Dim polys As List(Of ParameterizedPolygon) = overrideLyr.GetOverridePolygonMap()
        Return New ParameterResampler(baseResampler, overrideLyr.BaseInterpretationMergedWithLC, polys)
    End Function

#Region "Infiltration Override Layer and Rasterizer Layer"
    Public ReadOnly Property InfiltrationOverrideRegions As InterpretationOverrideLayer
        Get
            Return Me._InfiltrationOverrideRegions
        End Get
    End Property

    Public ReadOnly Property InfiltrationRasterizer() As InterpretationRasterizerLayer
        Get
            Return Me._InfiltrationRasterizer
        End Get
    End Property

    Private Sub InfiltrationDataChanged()
        Call Me.InfiltrationRasterizer()?.NotifyDataChanged()
        Me._infiltrationParameterResampler = Nothing
    End Sub

#End Region
#End Region

#Region "PercentImpervious"
    Public ReadOnly Property PercentImperviousAssociation As GeometryAssociation
        Get
            Return Me._impervAssociation
        End Get
    End Property
    ''' <summary>
    ''' The PercentImpervious raster layer that supplies the PercentImperviouss used in stage-flow computations
    ''' </summary>
    ''' <returns></returns>
    Public Property PercentImperviousLayer() As LandCoverLayer
        Get
            Return TryCast(Me._impervAssociation?.Layer, LandCoverLayer)
        End Get
        Set(value As LandCoverLayer)
            Me._impervAssociation?.ChangeAssociation(value)
            Me.WriteParameters()
            Me.PercentImperviousDataChanged()
        End Set
    End Property

    Public ReadOnly Property PercentImperviousResampler() As ParameterResampler
        Get
            If Me._impervParameterResampler Is Nothing Then
                Me._impervParameterResampler = MakeDefaultParameterResampler(Me.PercentImperviousLayer, Me.PercentImperviousOverrideRegions)
            End If
            Return Me._impervParameterResampler
        End Get
    End Property

#Region "PercentImpervious Override Layer and Rasterizer Layer"
    Public ReadOnly Property PercentImperviousOverrideRegions As InterpretationOverrideLayer
        Get
            Return Me._PercentImperviousOverrideRegions
        End Get
    End Property

    Public ReadOnly Property PercentImperviousRasterizer() As InterpretationRasterizerLayer
        Get
            Return Me._PercentImperviousRasterizer
        End Get
    End Property

    Private Sub PercentImperviousDataChanged()
        Call Me.PercentImperviousRasterizer()?.NotifyDataChanged()
        Me._impervParameterResampler = Nothing
    End Sub

#End Region
#End Region

#Region "Sediment Soils"
    Public ReadOnly Property SedimentSoilsAssociation As GeometryAssociation
        Get
            Return Me._sedimentSoilsAssociation
        End Get
    End Property

    ''' <summary>
    ''' The Sediment Soils (aka Erodibilities) layer that supplies the sediment erodibility values used in sediment computations
    ''' </summary>
    ''' <returns></returns>
    Public Property SedimentSoilsLayer As LandCoverLayer
        Get
            Return TryCast(Me._sedimentSoilsAssociation?.Layer, LandCoverLayer)
        End Get
        Set(value As LandCoverLayer)
            Me._sedimentSoilsAssociation.ChangeAssociation(value)
            Me.WriteParameters()
        End Set
    End Property


    ''' <returns>A ParameterResampler, data built from the assigned SedimentSoilLayer and its various override layers set at Geometry level</returns>
    Public ReadOnly Property SedimentSoilsResampler As ParameterResampler
        Get
            ' Not cached, so each call builds a new resampler with an empty parameter set.
            Dim baseResampler As IClassificationResampler = Me.SedimentSoilsLayer?.Resampler
            Return If(baseResampler Is Nothing, Nothing, New ParameterResampler(baseResampler, New ParameterSet))
        End Get
    End Property

#End Region
#End Region
#End Region
#Region "Geometry Building Code - Cross Section Terrains"

    Public Sub CreateXSGeoTiff(includeOverbanks As Boolean, cellSize As Double, newFilename As String, Optional reporter As Utility.Progress.ProgressReporter = Nothing)

        If reporter Is Nothing Then reporter = Utility.Progress.ProgressReporter.None
        ' Progress is split three ways: writing tiles takes 0-50, the histogram 50-75 and
        ' georeferencing 75-100.
        Dim prog = reporter.WithProgressModifier(0, 0.5F)

        'Create the TileIndex Layer which provides us the information needed to create the raster tiles.
        'The Xsectionsurface on which terrain will be interpolated should now be correctly registered as composing this tile index.
        Call XS.FeatureTable()
        With XSInterpolationSurface
            .EnsureInterpolationSurface()
            .FeatureTable()
            Dim extent = .Extent()


            'First construct the TiffMetadata
            Dim tileSize As Integer = 256 'pixels

            ' Checked before the divisions below so that a zero or negative cell size never
            ' reaches Math.Ceiling.
            If cellSize <= 0.0 Then
                MessageBox.Show("Cell size must be greater than zero.")
                Exit Sub
            End If

            ' Despite the names, these are pixel counts, not tile counts. For example, DeltaY 1000
            ' with cellSize 2 gives 500 rows. Math.Ceiling makes a partial cell at the edge count
            ' as a whole one.
            Dim NumTileRows As Integer = Math.Ceiling(extent.DeltaY / cellSize)
            Dim NumTileColumns As Integer = Math.Ceiling(extent.DeltaX / cellSize)
            If NumTileRows < 2 Then
                MessageBox.Show("Cross Section vertical range is " & Format(extent.DeltaY) & " and with specified cell size " _
                                & Format(cellSize) & " results in less than one row. Reduce cell size and try again.")
                Exit Sub
            End If
            If NumTileColumns < 2 Then
                MessageBox.Show("Cross Section horizontal range is " & Format(extent.DeltaX) & " and with specified cell size " _
                                & Format(cellSize) & " results in less than one row. Reduce cell size and try again.")
                Exit Sub
            End If

            ' Top-left corner of the raster, at minimum X and maximum Y, because rows run downward
            ' from the top.
            Dim tlz As Double = extent.MinX
            Dim tlm As Double = extent.MaxY

            ' The -9999 no-data value here must match the fill value used for the tile buffer
            ' below, or uncovered cells would read as real elevations.
            Dim tiffMetadata As New TiffMetadata(Of Single)(-9999.0F, Geospatial.Rasters.RoundTo.Zero)
            tiffMetadata.DataType = "Elevation"
            tiffMetadata.DataUnits = SharedData.LengthUnits
            tiffMetadata.TileHeight = tileSize
            tiffMetadata.TileWidth = tileSize

            Using gridwr As New FloatTiffWriter(newFilename, NumTileColumns, NumTileRows, True, tiffMetadata, "", True)
                Dim numTilesWide = gridwr.GetNumTilesWide
                Dim numTilesTall = gridwr.GetNumTilesTall
                Dim totalNumTiles As Integer = numTilesWide * numTilesTall
                ' The tile grid covers whole 256-pixel tiles, so it can reach past the data
                ' extent. For example, with 2 tiles wide and cellSize 2, brX = MinX + 2 * 2 * 256
                ' = MinX + 1024.
                Dim brX = tlz + (numTilesWide * cellSize * tileSize)
                Dim brY = tlm - (numTilesTall * cellSize * tileSize)
                ' A raster whose cells are tiles. CellIndex gives the tile number the writer
                ' expects, and SetCellTileRasterM fills t with that tile's own pixel grid.
                Dim br As New RasterM(numTilesTall, numTilesWide, brX, tlz, tlm, brY)
                Dim t As New RasterM()
                ' One buffer is reused for every tile. It is refilled with -9999 before each tile
                ' so that cells no triangle covers stay no-data instead of keeping the previous
                ' tile's heights.
                Dim tileDataBuffer(tileSize * tileSize - 1) As Single
                For i As Integer = 0 To numTilesTall - 1
                    For j As Integer = 0 To numTilesWide - 1
                        Dim tileNum = br.CellIndex(i, j)
                        br.SetCellTileRasterM(tileNum, tileSize, t)
                        Utility.Buffers.ArraySetAllVB(tileDataBuffer, -9999.0F)
                        ' Passes True because EnsureInterpolationSurface already ran once above,
                        ' which avoids re-checking the surface for every tile.
                        Call GenerateXSTerrain(t, tileDataBuffer, includeOverbanks, True)
                        'Write the Tile to file.
                        gridwr.WriteTile(tileNum, tileDataBuffer)
                        If tileNum Mod 50 = 0 Then
                            prog.ReportProgress(CInt((100 * tileNum / totalNumTiles)))
                        End If
                    Next
                Next

            End Using

            '=============================================================================================================

            prog = reporter.WithProgressModifier(50, 0.25F)
            Call InterpolatedLayer.AddHistogram(newFilename, Nothing, prog)

            'Add Georeference 
            prog = reporter.WithProgressModifier(75, 0.25F)
            Dim addoProgress As New GDALProgressTracker
            Dim addoProgressAction As Action(Of Char) = Sub(c)
                                                            Dim p = addoProgress.ParseGDALStdOut(c)
                                                            If p.HasValue Then reporter.ReportProgress(p.Value)
                                                        End Sub
            ' Georeferencing uses the pixel counts and the top-left corner, not the tile-padded
            ' bounds, so padding pixels lie outside the declared raster.
            InterpolatedLayer.AddSRSGeorefAddo(newFilename, NumTileColumns, NumTileRows, tlz, tlm, cellSize, False, addoProgressAction, Nothing, Nothing)

        End With


    End Sub
    ''' <summary>
    ''' values must hold one entry per cell of raster. Only cells under a triangle are written, and
    ''' all other entries keep whatever the caller put there.
    ''' </summary>
    Public Sub GenerateXSTerrain(raster As RasterM, values As Single(), includeOverbanks As Boolean, Optional xsisAlreadyValid As Boolean = False)

        Dim rasterizer As New RasterizeTriangle(raster)


        'Ensure that We can access the XS Station elevations.
        Dim xs = Me.XS
        ' Station values and the cached profile table must be ready before GetProfile is called
        ' inside the cell callback.
        xs.EnsureBanklineCenterStationValues()
        xs.FeatureTable() 'ensures that we will have a cached featuretable of XSprofiles
        Dim xsiSurf = Me.XSInterpolationSurface
        'Forces rebuild of the surface only if it's structurally invalid.
        If Not xsisAlreadyValid Then
            xsiSurf.EnsureInterpolationSurface()
        End If

        'We iterate over every Tin as they don't overlap (much/if at all). This makes it possible to properly compute the tin 
        ' ridge-line elevations which must be interpolated between two different adjacent XSProfiles (because the highest/lowest
        ' elevation for an entire tin cannot be known from a single XS perimeter... too much is in the flow path.
        For i As Integer = 0 To xsiSurf.FeatureCount - 1
            Dim tin = xsiSurf.Tin(i)
            'test for overlap
            If Not raster.Overlaps(tin) Then Continue For 'If we are not overlapping then we can skip 
            Dim upstreamXSID = xsiSurf.GetUpstreamXSID(i)
            Dim downstreamXSID = xsiSurf.GetDownstreamXSID(i)
            Dim upstreamXSProfile = xs.GetProfile(upstreamXSID)
            Dim downstreamXSProfile = xs.GetProfile(downstreamXSID)
            ' Each triangle is rasterized separately, so cells where triangles overlap take the
            ' value from the triangle drawn last.
            For j As Integer = 0 To tin.TriangleCount - 1
                Dim pm1 As PointM
                Dim pm2 As PointM
                Dim pm3 As PointM
                tin.TrianglePointMs(j, pm1, pm2, pm3)
                rasterizer.ComputeCellsZM(pm1, pm2, pm3, _
                                          Sub(cellIdx, z, m)
                                              'This function gets called for each cell which contains the triangle.
                                              'CellIdx is position in a vector
                                              'in our rasterize triangle we are rasterizing the elevation so m gets unused
                                              Dim pt As New PointM(z, m)
                                              Dim dist As Double = 0
                                              Dim xsDist As Double = 0
                                              Dim totalPaths As Integer = 0
                                              Dim downstreamXSPath As Double = 0
                                              Dim upstreamXSPath As Double = 0
                                              totalPaths = downstreamXSProfile.GetObsveredXSEndToEndDistanceFromInterpolatedPoint(pt)
                                              'This is the distance from the upstream xs"
                                              downstreamXSPath = BreakLine.Offset(downstreamXSProfile.MainCutLine, pt)
                                              'This is the distance from the downstream xs
                                              upstreamXSPath = totalPaths - downstreamXSPath
                                              Dim pathRatio As Double = upstreamXSPath / totalPaths
                                              xsDist = downstreamXSPath + (pathRatio * (totalPaths - downstreamXSPath))

                                              ' Blends the two cross-section heights by the leaf
                                              ' distances. For example, downstreamHeight 100,
                                              ' upstreamHeight 110, upStreamDist 30 and
                                              ' downstreamDist 10 give 100 + 10 * 10 / 40 = 102.5.
                                              Dim upstreamHeight As Double = upstreamXSProfile.GetHeightOnLeafs(pt)
                                              Dim upStreamDist As Double = upstreamXSProfile.GetDistanceOnLeaf(pt)
                                              Dim downstreamHeight As Double = downstreamXSProfile.GetHeightOnLeafs(pt)
                                              Dim downstreamDist As Double = downstreamXSProfile.GetDistanceOnLeaf(pt)
                                              dist = upStreamDist + downstreamDist
                                              Dim newHeight As Double = downstreamHeight + (upstreamHeight - downstreamHeight) * (downstreamDist / dist)
                                              'set the height for the corresponding cell index
                                              values(cellIdx) = newHeight
                                          End Sub)
            Next
        Next

    End Sub
#End Region

#Region "Geometry Bounds Polygons"
    ''' <summary>
    ''' Order of the list is 2D flow area perimeters, then storage areas, then merged cross-section
    ''' surfaces. Surfaces that fail to merge are left out.
    ''' </summary>
    Public Function GetGeometryRegionPolygons() As List(Of Polygon)

        Dim tol = Me.FilterToleranceXY
        'First ensure that the interpolation surface is valid.
        Me.XSInterpolationSurface.EnsureInterpolationSurface()

        ' The capacity is only a size hint. The merged-surface count can come out lower.
        Dim polyList As New List(Of Polygon)(Me.D2FlowArea.FeatureCount + Me.StorageArea.FeatureCount + Me.XSInterpolationSurface.FeatureCount)

        For Each fa2d In Me.D2FlowArea.Meshes
            polyList.Add(fa2d.Perimeter)
        Next

        For Each sa In Me.StorageArea.Polygons
            polyList.Add(sa)
        Next

        For Each xsSurf In Me.XSInterpolationSurface.Tins
            'The highest resolution tin (the cross-section surfaces) Might be able to get away with zero tolerance here.
            Dim rgn = GeoProcessing.MergeTin(xsSurf, tol, 1000)
            If rgn IsNot Nothing Then polyList.Add(rgn)
        Next

        Return polyList

    End Function

#End Region

#Region "Reduce terrain based on geometry"

    Public Sub ReduceTerrain(sender As Object, e As EventArgs)
        Dim answer = MessageBox.Show("Do you want to reduce the terrain data to only cover the current geometry?", "GARNEMEX-RAS", MessageBoxButtons.YesNo)
        If answer = vbYes Then
            Dim terr As TerrainLayer = Me.Terrain
        End If
    End Sub
#End Region

#Region "StreamableObject"
#Region "Conditional calculations"
    ''' <summary>
    ''' Determines whether the interpolated terrain exists and if it 
    ''' it is necessary to calculate it.
    ''' </summary>
    ''' <returns></returns>
    Private Function HashNeedToRecompute() As Boolean
        ' No hash can be computed when there are no cross sections or rivers, or when this is a
        ' results file. In that case this reports no recompute needed.
        Dim currentHash = Me.ComputeSourceDataHash
        If currentHash Is Nothing Then Return False
        Dim keepHash = Me.ReadStoredHash
        If RasMapperLib.Utilities.Hash.HashEquals(currentHash, keepHash) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Creates the MD5 Hash Code before returning MD5 Hash Code,
    ''' serves mainly to check whether cross-section bathymetry grids
    ''' require recalculation.
    ''' </summary>
    ''' <returns>MD5 Hash Code of all XS related geometry layers including XS Layer</returns>
    ''' <remarks>This function must be called before CutMergedTerrainByXSSurface</remarks>
    Private Function ComputeSourceDataHash() As Byte()
        'Check to make sure we have some records before proceeding to read the HDF file
        If Me.XS.FeatureCount = 0 Then
            'We don't have the critical layers so return nothing.
            Return Nothing
        ElseIf Me.River.FeatureCount = 0 Then
            Return Nothing
        ElseIf Me.IsResultFile Then
            Return Nothing
        End If
        With Me
            Dim junctions = .Junctions
            Dim rivers = .River
            Dim crosssections = .XS
            ' Append order sets the hash value. Reordering these calls changes every hash, so
            ' every stored hash would stop matching and a recompute would follow.
            Dim hash As New RasMapperLib.Utilities.Hash
            'Use order of NameType enum
            .River.MD5HashAppend(hash)
            .BankLines.MD5HashAppend(hash)
            .EdgeLines.MD5HashAppend(hash)
            .XS.MD5HashAppend(hash)
            .IneffectiveFlowAreas.MD5HashAppend(hash)
            .BlockedObstructions.MD5HashAppend(hash)
            .Junctions.MD5HashAppend(hash)
            Return hash.HashBytes
        End With

    End Function
    Private Function ReadStoredHash() As Byte()

        If Not IO.File.Exists(Me.SourceFilename) Then
            Return Nothing
        End If

        ' The stored hash is kept as the "Source Data Hash" attribute on the cross-section
        ' interpolation surface group. If the file or the attribute is missing, Nothing is
        ' returned.
        Using hr As New H5Assist.VB.H5Reader(Me.SourceFilename)

            Dim hash As Byte() = Nothing

            'we use the other function, which checks for existance of attribute.  
            Dim res = Me.XSInterpolationSurface
            If hr.TryReadAttribute(Of Byte)("Geometry/Cross Section Interpolation Surfaces",
                  "Source Data Hash", hash) = False Then
                Return Nothing
            End If
            Return hash
        End Using


    End Function
#End Region

#Region "IStreamableInterface"
    ''' <summary>
    ''' Checks to make sure the geometry is ready to compute.
    ''' </summary>
    ''' <param name="forceRecompute">If True this method will force a recompute of any computable objects</param>
    ''' <returns></returns>
    Public Function CompleteForComputations(Optional forceRecompute As Boolean = False,
                                            Optional prog As Utility.Progress.ProgressReporter = Nothing) As Boolean

        ' The checks run in this fixed order. The first failure marks the file incomplete and
        ' returns, so none of the later steps run.
        Try

            If prog Is Nothing Then prog = Utility.Progress.ProgressReporter.None
            If Me.BankLines.EnsureBankLines() = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.IneffectiveFlowAreas.EnsureIneffectiveFlowAreas() = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.BlockedObstructions.EnsureBlockedObstructions = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.EdgeLines.EnsureEdgeLines = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.XS.CompleteForComputations(prog) = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.XSInterpolationSurface.CompleteForComputations(prog) = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.StorageArea.CompleteForComputations(prog) = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.D2FlowArea.EnsurePropertyTables(forceRecompute, True, False, Nothing) = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.BoundaryConditionLines.EnsureConnectivity(prog) = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.ReferenceLines.ComputeConnectivity(prog) = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            'Make sure the interior points have been written to file.
            If Me.InitialConditionPoints.EnsureInitialConditions = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.CulvertBarrels.EnsureConnectivity(prog) = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.GateOpenings.EnsureConnectivity(prog) = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.Pumps.EnsureConnectivity(prog) = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.StructureTimeSeries.EnsureConnectivity() = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If
            If Me.StructureRatingCurves.EnsureConnectivity() = False Then
                Me.GeometryCompletionProblem(prog)
                Return False
            End If

            ' The complete flag is written only after every step above has passed.
            Me.WriteMetaAttributes(True)
            prog.ReportMessage("LAYER=COMPLETE")
            prog.ReportProgress(100)

            Return True
        Catch ex As Exception
            ' An exception anywhere in the sequence also leaves the file marked incomplete.
            Me.WriteMetaAttributes(False)
            prog.ReportError("Error completing geometry for computations:")
            prog.ReportError(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Listeners get the "LAYER=Error" message, then progress 0 followed by -100 as the failure
    ''' signal.
    ''' </summary>
    Private Sub GeometryCompletionProblem(prog As Utility.Progress.ProgressReporter)
        Me.WriteMetaAttributes(False)
        prog.ReportMessage("LAYER=Error")
        prog.ReportProgress(0)
        prog.ReportProgress(-100)
    End Sub

    ''' <summary>
    ''' Writes the complete flag as a string and the spatial reference every time. Executable file
    ''' dates are written only when the flag is being set to incomplete.
    ''' </summary>
    Private Sub WriteMetaAttributes(complete As Boolean)
        Using hw As New H5Assist.VB.H5Writer(Me.SourceFilename)

            hw.WriteAttribute(Of String)(sGeometry, sGeometryCompleteAttribute,
                              Utilities.General.BooleanToString(complete))
            SharedData.HDFWriteSRS(hw)

            'Write attributes to file indicating date and version of the Ras Application used.
            'try to write details of the paths to the different version  of Ras.Mapper and Ras.exe
            Try
                'First write the details for this version of Ras.Mapper
                If Not complete Then
                    Dim rasMapperPath = System.Reflection.Assembly.GetExecutingAssembly.Location
                    'We want to resolve the static path to the Ras.exe folder     
                    Dim rasMapperFolder = IO.Path.GetDirectoryName(rasMapperPath)
                    ' In a 64-bit process, Ras.exe is looked for one folder above the one holding
                    ' this assembly.
                    If Environment.Is64BitProcess Then
                        'Debug/Win64/RASMapper  folder, go up one to get debug/win64 folder
                        rasMapperFolder = IO.Directory.GetParent(rasMapperFolder).FullName
                    End If
                    If IO.File.Exists(rasMapperPath) Then
                        Dim mapper As New System.IO.FileInfo(rasMapperPath)
                        hw.WriteAttribute(Of String)(sGeometry, IO.Path.GetFileName(rasMapperPath) & " Date", mapper.LastWriteTime.ToString)
                    End If
                    Dim rasExePath = IO.Path.Combine(rasMapperFolder, "Ras.exe")
                    If IO.File.Exists(rasExePath) Then
                        Dim fInfo As New System.IO.FileInfo(rasExePath)
                        hw.WriteAttribute(Of String)(sGeometry, IO.Path.GetFileName(rasExePath) & " Date", fInfo.LastWriteTime.ToString)

                    End If
                End If

            Catch ex As Exception

            End Try


            End Using

    End Sub
#End Region

    ''' <summary>
    ''' Determines whether the geometry file has been marked complete for computations.
    ''' </summary>
    Public Shared Function GeometryFileComplete(hdfFilename As String) As Boolean
        ' A missing file or any read error gives False, so callers treat an unreadable file as not
        ' complete.
        If Not IO.File.Exists(hdfFilename) Then Return False
        Try
            Dim complete As String = ""

            Using hr As New H5Assist.VB.H5Reader(hdfFilename)
                'Read the complete attribute within the geometry group
                If hr.ExistsAsAttribute(sGeometry, RASGeometry.sGeometryCompleteAttribute) Then
                    hr.ReadAttributeScalar(Of String)(sGeometry, RASGeometry.sGeometryCompleteAttribute, complete)
                End If
            End Using
            Return RasMapperLib.Utilities.General.StringToBoolean(complete)

        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region
End Class
