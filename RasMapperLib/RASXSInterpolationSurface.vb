' Builds, stores and reads back TIN surfaces that each span the ground between an upstream and a
' downstream cross section, for reaches and around junctions. ComputeInterpolationSurface walks
' each river's cross-section crossings in pairs, then each junction's ordered faces, and asks the
' nested SurfaceFactory for a TIN in which Z runs from 1 at the upstream section to 0 at the
' downstream one and M marks lanes from -2 at the left edge to 2 at the right edge. Each TIN is
' stored as a feature row, along with its cross-section ids and the bank and edge line ids it
' followed. A second TIN with M rescaled by StreamMtoStripM is derived in memory after every load
' or compute. An MD5 hash of the river, bank, edge, cross-section and junction data is saved to
' HDF with the surfaces, so EnsureInterpolationSurface rebuilds only when those inputs change.
Imports Geospatial
Imports Geospatial.Core
Imports Geospatial.GDALAssist
Imports Geospatial.IO
Imports Geospatial.Rasters
Imports Geospatial.Rasters.Classifications
Imports Geospatial.Terrains


Imports H5Assist.VB
Imports RasMapperLib.Mapping
Imports Utility.Extensions

''' <summary>
''' A TIN feature layer in which feature index i is one surface. Its row holds the upstream and
''' downstream cross-section ids, the four bounding line ids and a derived normalized TIN. The
''' shared Geometry supplies the cross sections, rivers, junctions and lines that every computation
''' reads.
''' </summary>
Public Class RASXSInterpolationSurface
    Inherits TinFeatureLayer
    Implements IGeometryLayer
    ''' <summary>
    ''' Exposes the shared group-name constant through the interface, so callers that only know
    ''' IGeometryLayer find the same HDF group this class writes.
    ''' </summary>
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

    ''' <summary>
    ''' Column names registered in LoadDefaultAttributeColumns. The same strings are handed to
    ''' HDF5Storage when loading and saving, and are used as row keys by every getter and setter
    ''' below, so the registration, load, save and accessors must all use identical names.
    ''' </summary>
    Public Const sUSXSID As String = "USXSID"
    Public Const sDSXSID As String = "DSXSID"
    Public Const sLeftBankLineFID As String = "Left Bankline FID"
    Public Const sRightBankLineFID As String = "Right Bankline FID"
    Public Const sLeftEdgeLineFID As String = "Left Edgeline FID"
    Public Const sRightEdgeLineFID As String = "Right Edgeline FID"

    ''' <summary>
    ''' Name of the HDF attribute on the group that holds the source-data hash.
    ''' ComputeInterpolationSurface writes it and ReadStoredHash reads it back.
    ''' </summary>
    Public Const HashAttributeName As String = "Source Data Hash"
    ''' <summary>
    ''' Root group for everything this layer writes. The TIN, XSIDs, Bounding Lines, Orthogonal
    ''' Vectors, Areas and Volume Elevation paths are written out as literals with this same prefix.
    ''' Changing this constant alone would therefore move the hash and the delete target, but not
    ''' those datasets.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/Cross Section Interpolation Surfaces"

    ''' <summary>
    ''' Attribute for Tin layer that holds the TIN where M is normalized relative to each XS 
    ''' The purpose of this TIN layer is to be used with the associated generic property
    ''' tables for aggegagtion.
    ''' </summary>
    Private Const sNormalizedTIN As String = "Normalized M TIN"
    ''' <summary>
    ''' PlotOption used to plot the normalized TIN
    ''' </summary>
    Private Const sPlotNormalizedTIN = "Plot M Normalized TIN"

    ''' <summary>
    ''' Column for the per-surface channel length used for Courant numbers. It is filled lazily by
    ''' EnsureLengthsForCourant and read through GetLengthsForCourant.
    ''' </summary>
    Public Const sHiddenLengthForCourants As String = "Channel Length"

    ''' <summary>
    ''' Set once, through its backing field, in the constructor. Every computation in the class
    ''' reads cross sections, rivers, junctions and lines from here.
    ''' </summary>
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    ''' <summary>
    ''' We do not need to compute for courant once per execution
    ''' </summary>
    Private _hasComputedLengthsForCourant As Boolean = False

#Region " Problem List Cache "

    ''' <summary>
    ''' Messages built by ComputeListOfProblems. The list is cleared at the start of each rebuild
    ''' and holds at most one copy of each repeated message.
    ''' </summary>
    Private _currentProblems As New List(Of String)

    ''' <summary>
    ''' FeaturesTime of the junction, river and cross-section layers, captured each time the problem
    ''' list is rebuilt.
    ''' </summary>
    Private _currentProblemJunctionTime As DateTime = DateTime.MinValue
    Private _currentProblemRiverTime As DateTime = DateTime.MinValue
    Private _currentProbemXSTime As DateTime = DateTime.MinValue

#End Region 'Problem List Cache

    ''' <summary>
    ''' Edits go to the parent and direct editing is off, because the features are produced only by
    ''' ComputeInterpolationSurface, HDF load or Stream.
    ''' </summary>
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
    Public Overrides Property SimpleFeatureTypeName As String = "XSIS"
    Public Overrides ReadOnly Property CanExportAsShapefile As Boolean = True
    Public Overrides ReadOnly Property CanEdit As Boolean = False

    ''' <summary>
    ''' The 0 and 1 match the Z given to the downstream and upstream cross sections in
    ''' XStoXSSurface. The -2 to 2 values match the M levels of the edge, bank and centre lines.
    ''' </summary>
    Private Shared ReadOnly InterpolationDefaultValues As Double() = {0.0, 1.0}
    Private Shared ReadOnly InterpolationMDefaultValues As Double() = {-2.0, -1.0, 0.0, 1.0, 2.0}

    ''' <summary>
    ''' Takes its layer name as a literal and its source file from the geometry, so the layer reads
    ''' and writes the same HDF file as the geometry.
    ''' </summary>
    Public Sub New(ByVal geometry As RASGeometry)
        MyBase.New("Interpolation Surface", geometry.SourceFilename)

        _Geometry = geometry

    End Sub

    ''' <summary>
    ''' Adds the XS id, normalized-TIN, Courant-length and bounding-line columns after the base
    ''' columns. The normalized TIN column holds Tin objects in memory only. HDFSaveFeatureTable
    ''' never writes it, and LoadNormalizedMTIN rebuilds it instead.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Me.AddAttributeColumn(sUSXSID, GetType(Int32), Nothing, DataColumnViewState.FreeRange)
        Me.AddAttributeColumn(sDSXSID, GetType(Int32), Nothing, DataColumnViewState.FreeRange)
        Me.AddAttributeColumn(sNormalizedTIN, GetType(Tin), Nothing, DataColumnViewState.Invisible)
        Me.AddAttributeColumn(sHiddenLengthForCourants, GetType(Double), Nothing, DataColumnViewState.GrayedOut)

        Me.AddAttributeColumn(sLeftBankLineFID, GetType(Int32), Nothing, DataColumnViewState.Invisible)
        Me.AddAttributeColumn(sRightBankLineFID, GetType(Int32), Nothing, DataColumnViewState.Invisible)
        Me.AddAttributeColumn(sLeftEdgeLineFID, GetType(Int32), Nothing, DataColumnViewState.Invisible)
        Me.AddAttributeColumn(sRightEdgeLineFID, GetType(Int32), Nothing, DataColumnViewState.Invisible)

    End Sub

    ''' <summary>
    ''' Pairs an upstream and a downstream cross-section id.
    ''' </summary>
    Private Structure USDSXSID
        Dim usxsid As Integer
        Dim dsxsid As Integer
    End Structure

    ''' <summary>
    ''' Reads the TIN features first, then the XS-id and bounding-line columns into those rows.
    ''' Normalized TINs come last, because they are derived from the loaded TINs and are not stored
    ''' in the file.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        HDF5Storage.ReadTINFeatures(Me, hr, $"Geometry/Cross Section Interpolation Surfaces/TIN")
        HDF5Storage.ReadColumns(Me, hr, $"Geometry/Cross Section Interpolation Surfaces/XSIDs",
            {sUSXSID, sDSXSID})
        HDF5Storage.ReadColumns(Me, hr, $"Geometry/Cross Section Interpolation Surfaces/Bounding Lines",
            {sLeftBankLineFID, sRightBankLineFID, sLeftEdgeLineFID, sRightEdgeLineFID})

        ' Note this load procedure must be sync'd with any resampling routines. 
        ' This routine does not sync all data with a resample hot swap.
        LoadNormalizedMTIN()
    End Sub

    ''' <summary>
    ''' For every feature, builds a copy of its TIN with the same X, Y, Z and triangles but with M
    ''' remapped through StreamMtoStripM, and stores it in the hidden column. Any exception for one
    ''' feature, such as the throw from StreamMtoStripM when a Z=1 or Z=0 point near M -1, 0 or 1 is
    ''' missing, leaves that feature's normalized TIN empty. The loop then moves on to the next
    ''' feature.
    ''' </summary>
    Private Sub LoadNormalizedMTIN()
        For idx As Integer = 0 To FeatureCount() - 1

            Dim sourceTin = Me.Tin(idx)
            ' Rows without a TIN get no normalized copy, and GetNormalizedMTIN returns Nothing for
            ' them.
            If sourceTin Is Nothing Then Continue For
            Try
                Dim stripper As New StreamMtoStripM(sourceTin)
                Dim ptms As New PointMs(sourceTin.PointMCount())
                For pIndex As Integer = 0 To sourceTin.PointMCount() - 1
                    Dim ptm = sourceTin.PointM(pIndex)
                    ' Only M is rewritten. Points are added in source order, so the cloned
                    ' triangle indexes still refer to the same vertices.
                    ptm.M = stripper.MStrip(ptm)
                    ptms.Add(ptm)
                Next

                ' The triangle list is cloned, so the normalized TIN does not share its
                ' connectivity object with the source TIN.
                SetNormalizedMTIN(idx, New Tin(ptms, sourceTin.Triangles.Clone()))
            Catch ex As Exception
                ' catch everything. If we don't have an interpolation surface, it is because the XS are not arranged 
                ' in clear repeating lines like we might expect. Very fallup galery structures won't qualify.  We'll still treat them
                ' generically in geometry, but not perform this interpolation.
            End Try
        Next
    End Sub

    ''' <summary>
    ''' An empty layer removes the whole group. That drops the stored hash, orthogonal vectors and
    ''' areas with it, so a later hash check finds no stored hash to match.
    ''' </summary>
    Protected Sub HDFSaveFeatureTable(ByVal hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        If FeatureCount = 0 Then
            hw.Delete(RASXSInterpolationSurface.HDFGroupName)
            Exit Sub
        End If

        ' The group must exist before the TIN and column datasets are written beneath it.
        hw.CreateGroup(RASXSInterpolationSurface.HDFGroupName)
        HDF5Storage.WriteTINFeatures(Me, hw, $"Geometry/Cross Section Interpolation Surfaces/TIN")
        HDF5Storage.WriteColumns(Me, hw, $"Geometry/Cross Section Interpolation Surfaces/XSIDs",
            {sUSXSID, sDSXSID})
        HDF5Storage.WriteColumns(Me, hw, $"Geometry/Cross Section Interpolation Surfaces/Bounding Lines",
            {sLeftBankLineFID, sRightBankLineFID, sLeftEdgeLineFID, sRightEdgeLineFID})
    End Sub


    ''' <summary>
    ''' Binary layout: the feature count, then for each feature its TIN followed by the upstream and
    ''' downstream XS ids. Bounding-line ids, Courant lengths and normalized TINs are not part of
    ''' the stream, and the shared Stream reader must consume the fields in exactly this order.
    ''' </summary>
    Public Sub Stream(ByVal bw As System.IO.BinaryWriter)
        bw.Write(FeatureCount)
        For tIndex As Integer = 0 To FeatureCount() - 1
            Me.Tin(tIndex).Stream(bw)
            bw.Write(GetUpstreamXSID(tIndex))
            bw.Write(GetDownstreamXSID(tIndex))
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds a layer from the layout written by the instance Stream method. Each AddFeature
    ''' appends to a freshly emptied table, so the row just added is at tIndex and receives the two
    ''' ids read after it. Bounding-line columns keep their defaults, and no normalized TINs are
    ''' built.
    ''' </summary>
    Public Shared Function Stream(ByVal br As System.IO.BinaryReader, ByVal geom As RASGeometry) As RASXSInterpolationSurface
        Dim layer As New RASXSInterpolationSurface(geom)

        layer.InitializeEmptyFeatureTable()
        ' Table reloads stay suppressed while features are added one by one.
        layer.SuppressTableReload(True)
        Using New FeatureTableReloadSuppressor(layer)
            Dim count = br.ReadInt32()
            For tIndex As Integer = 0 To count - 1
                Dim streamedTin = RasMapperLib.Tin.Stream(br)
                layer.AddFeature(streamedTin)
                layer.SetUpstreamXSID(tIndex, br.ReadInt32)
                layer.SetDownstreamXSID(tIndex, br.ReadInt32)
            Next
        End Using
        Return layer
    End Function

    ''' <summary>
    ''' Passes the change straight to the base layer with no extra handling.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(ByVal args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
    End Sub

#Region " Plotting & Mapping "

#Region " Static Plot Options "

    ''' <summary>
    ''' Adds an option, off by default, for plotting the normalized TIN on top of the base layer's
    ''' options.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim options As List(Of PlotOption) = MyBase.GetStaticPlotOptions()
        options.Add(New PlotOption(sPlotNormalizedTIN, "", False))
        Return options
    End Function

#End Region 'Static Plot Options


#Region " HOTSWAP Options "

    ''' <summary>
    ''' When True, Feature serves the normalized-M TIN for each index instead of the stored TIN.
    ''' </summary>
    Private _hotSwapFeature As Boolean = False

    ''' <summary>
    ''' Every caller that reads a TIN through Feature gets the normalized copy while the flag is
    ''' set. That includes ComputeVolumeElevationTables, so the flag also decides which TIN is
    ''' rasterized there. With the flag set, a feature whose normalization failed returns Nothing.
    ''' </summary>
    Public Overrides Function Feature(ByVal fId As Integer) As Feature
        If _hotSwapFeature Then
            Return GetNormalizedMTIN(fId)
        End If

        Return MyBase.Feature(fId)
    End Function

#End Region 'HOTSWAP Options

#End Region 'Plotting & Mapping

#Region " Render Order "

    ''' <summary>
    ''' Built on the first GetRenderOrder call and then returned unchanged. This field is assigned
    ''' only inside GetRenderOrder.
    ''' </summary>
    Private _renderOrder As List(Of Integer)
    Public Function GetRenderOrder() As List(Of Integer)
        If _renderOrder Is Nothing Then _renderOrder = ComputeRenderOrder()
        Return _renderOrder
    End Function

    ''' <summary>
    ''' Maps each cross section to the surfaces below it (dsFaces, keyed by a surface's upstream XS)
    ''' and above it (usFaces, keyed by its downstream XS). Where several surfaces merge into one
    ''' section, the first surface whose upstream section is on the same river moves to the front.
    ''' The same rule applies where one section splits into several surfaces. All remaining indices
    ''' follow in plain order. Example: if XS 5 has usFaces {3, 7} and only surface 7 starts on XS
    ''' 5's river, the result begins 7, 0, 1, …
    ''' </summary>
    Private Function ComputeRenderOrder() As List(Of Integer)
        ' Sized by cross-section count. Surface ids outside 0 to count-1 are simply not indexed,
        ' because of the range checks in the next loop.
        Dim usFaces(Geometry.XS.FeatureCount() - 1) As List(Of Integer)
        Dim dsFaces(Geometry.XS.FeatureCount() - 1) As List(Of Integer)

        For idx = 0 To Geometry.XS.FeatureCount() - 1
            usFaces(idx) = New List(Of Integer)()
            dsFaces(idx) = New List(Of Integer)()
        Next


        For idx = 0 To FeatureCount() - 1
            Dim usXSID As Integer = GetUpstreamXSID(idx)
            Dim dsXSID As Integer = GetDownstreamXSID(idx)
            If (usXSID >= 0 AndAlso usXSID < dsFaces.Count()) Then dsFaces(usXSID).Add(idx)
            If (dsXSID >= 0 AndAlso dsXSID < usFaces.Count()) Then usFaces(dsXSID).Add(idx)
        Next

        Dim order As New List(Of Integer)
        ' We are looking for downstream most factory with no other US face
        For xsid = 0 To Geometry.XS.FeatureCount() - 1
            Dim us = usFaces(xsid)
            Dim ds = dsFaces(xsid)
            ' A merge point has more than one surface ending here and at most one leaving. The
            ' opposite case, a split, is handled in the ElseIf branch.
            If us.Count() > 1 AndAlso ds.Count() <= 1 Then
                Dim riverName = Geometry.XS.GetRiverName(xsid)
                Dim firstUSId As Integer = -1
                For Each usid In us
                    Dim usXS = GetUpstreamXSID(usid)
                    If Geometry.XS.GetRiverName(usXS) = riverName Then
                        firstUSId = usid
                        Exit For
                    End If
                Next

                ' If no candidate shares the river name, nothing is put in front for this section.
                If firstUSId <> -1 Then order.Add(firstUSId)
            ElseIf (ds.Count() > 1 AndAlso us.Count() <= 1) Then
                Dim riverName = Geometry.XS.GetRiverName(xsid)
                Dim firstDSId As Integer = -1
                For Each dsid In ds
                    Dim dsxs = GetDownstreamXSID(dsid)
                    If Geometry.XS.GetRiverName(dsxs) = riverName Then
                        firstDSId = dsid
                        Exit For
                    End If
                Next

                If firstDSId <> -1 Then order.Add(firstDSId)
            End If
        Next


        ' Everything else doesn't matter, let's loop through in whatever order.
        order.AddRange(Enumerable.Range(0, FeatureCount()))
        ' Distinct keeps the first occurrence. Surfaces placed in front therefore stay in front,
        ' and their later duplicates from the full range are dropped.
        Return order.Distinct().ToList()
    End Function

#End Region 'Render Order

#Region " Property Access "

    ''' <summary>
    ''' Bounding-line getters pass 0 as the fallback for an empty cell. AddInterpolationSurface
    ''' stores -1 when no existing line matched, so -1 and an empty cell read differently.
    ''' </summary>
    Public Function GetLeftBanklineFID(ByVal fid As Integer) As Integer
        Return FeatureTable().GetInteger(fid, RASXSInterpolationSurface.sLeftBankLineFID, 0)
    End Function
    Public Sub SetLeftBankLineFID(ByVal fid As Integer, ByVal lineFID As Integer)
        Me.FeatureRow(fid).Item(sLeftBankLineFID) = lineFID
    End Sub
    Public Function GetRightBanklineFID(ByVal fid As Integer) As Integer
        Return FeatureTable().GetInteger(fid, RASXSInterpolationSurface.sRightBankLineFID, 0)
    End Function
    Public Sub SetRightBankLineFID(ByVal fid As Integer, ByVal line As Integer)
        Me.FeatureRow(fid).Item(sRightBankLineFID) = line
    End Sub
    Public Function GetLeftEdgelineFID(ByVal fid As Integer) As Integer
        Return FeatureTable().GetInteger(fid, RASXSInterpolationSurface.sLeftEdgeLineFID, 0)
    End Function
    Public Sub SetLeftEdgeLineFID(ByVal fid As Integer, ByVal line As Integer)
        Me.FeatureRow(fid).Item(sLeftEdgeLineFID) = line
    End Sub
    Public Function GetRightEdgelineFID(ByVal fid As Integer) As Integer
        Return FeatureTable().GetInteger(fid, RASXSInterpolationSurface.sRightEdgeLineFID, 0)
    End Function
    Public Sub SetRightEdgeLineFID(ByVal fid As Integer, ByVal line As Integer)
        Me.FeatureRow(fid).Item(sRightEdgeLineFID) = line
    End Sub
    ''' <summary>
    ''' Reads the upstream XS id with 0 as the fallback. ComputeRenderOrder,
    ''' EnsureLengthsForCourant, XSIDsToISIDMap and the computations all key on this value.
    ''' </summary>
    Public Function GetUpstreamXSID(ByVal fid As Integer) As Integer
        Return FeatureTable().GetInteger(fid, RASXSInterpolationSurface.sUSXSID, 0)
    End Function

    Public Sub SetUpstreamXSID(ByVal fid As Integer, ByVal xsid As Integer)
        Me.FeatureRow(fid).Item(RASXSInterpolationSurface.sUSXSID) = xsid
    End Sub

    Public Function GetDownstreamXSID(ByVal fid As Integer) As Integer
        Return FeatureTable().GetInteger(fid, RASXSInterpolationSurface.sDSXSID, 0)
    End Function

    Public Sub SetDownstreamXSID(ByVal fid As Integer, ByVal xsid As Integer)
        Me.FeatureRow(fid).Item(RASXSInterpolationSurface.sDSXSID) = xsid
    End Sub

    ''' <summary>
    ''' Returns Nothing when the cell is empty, DBNull or not a Tin. That happens before
    ''' LoadNormalizedMTIN runs, or when normalization failed for this feature.
    ''' </summary>
    Public Function GetNormalizedMTIN(ByVal fid As Integer) As Tin
        Dim o = Me.FeatureRow(fid).Item(RASXSInterpolationSurface.sNormalizedTIN)
        If o Is Nothing OrElse IsDBNull(o) Then Return Nothing
        Return TryCast(o, Tin)
    End Function

    ''' <summary>
    ''' Only LoadNormalizedMTIN fills this column, after every load or compute.
    ''' </summary>
    Private Sub SetNormalizedMTIN(ByVal fid As Integer, ByVal normalizedTin As Tin)
        Me.FeatureRow(fid).Item(RASXSInterpolationSurface.sNormalizedTIN) = normalizedTin
    End Sub

#End Region 'Property Access

#Region " Length For Courant "

    ''' <summary>
    ''' Runs only for result files with surfaces, and only once per layer instance. First, each
    ''' surface gets its upstream section's channel length. Then, if junctions exist, surfaces that
    ''' cross a junction are given reach-end distances from the river map. Example: an incoming
    ''' reach with GetDownstreamXSDistance 120 and an outgoing reach with GetUpstreamXSDistance 80
    ''' give the surface joining their end sections a length of 200.
    ''' </summary>
    Public Sub EnsureLengthsForCourant()
        If Not Geometry.IsResultFile Then Exit Sub
        If FeatureCount() = 0 Then Exit Sub
        If _hasComputedLengthsForCourant Then Exit Sub
        ' The flag is set before any work starts. A failure later in the junction pass is
        ' therefore not retried, and the first-pass lengths remain.
        _hasComputedLengthsForCourant = True
        For tIndex As Integer = 0 To FeatureCount() - 1
            Dim usXSID As Integer = GetUpstreamXSID(tIndex)
            SetLengthsForCourant(tIndex, Geometry.XS.GetChannelLength(usXSID))
        Next

        ' Now result attributes have partially computed lengths
        ' Here we need to loop through all junctions and all of the XS's affected, and compute a length.
        ' This will not work well if there are multiple reaches between XS to use centerline length, so we'll have to ignore that.
        ' So best we can do is use the channel length.
        If Geometry.Junctions.FeatureCount() = 0 Then Exit Sub

        Try
            Dim rm = Geometry.CreateRiverMap(True)

            For Each river In rm.Rivers
                For Each r In river.Reaches
                    If r.ID = -1 Then Continue For ' We don't want to add this length to a tin, it messes up the reach drawn.

                    ' The most downstream section of the incoming reach is the upstream side of
                    ' any surface that crosses the junction, hence the name.
                    Dim us = r.DownstreamCrossSection()
                    If us.ID < 0 Then Continue For
                    Dim usid = us.ID

                    'Now we need the downstream reaches and set the pairs for those reaches between journctions.
                    Dim downstreamJunction = TryCast(r.DownstreamConnection(), RasMapperLib.Mapping.RiverMap.Junction)
                    If downstreamJunction IsNot Nothing Then
                        ' Tracks the surfaces already given a two-reach length, so the fallback
                        ' loop below does not overwrite them.
                        Dim pairedSurfaces As New HashSet(Of Integer)
                        For Each r2 In downstreamJunction.DSReaches
                            If r2 Is Nothing Then Continue For
                            If r2.ID < 0 Then Continue For
                            Dim ds = r2.UpstreamCrossSection()
                            If ds Is Nothing Then Continue For
                            If ds.ID < 0 Then Continue For
                            Dim dsid = ds.ID

                            For idx As Integer = 0 To FeatureCount() - 1
                                Dim us2 = GetUpstreamXSID(idx)
                                Dim ds2 = GetDownstreamXSID(idx)
                                ' Only the first surface matching this upstream/downstream pair is
                                ' updated.
                                If us2 = usid AndAlso ds2 = dsid Then
                                    SetLengthsForCourant(idx, Geometry.River.GetDownstreamXSDistance(r.ID) + Geometry.River.GetUpstreamXSDistance(r2.ID))
                                    pairedSurfaces.Add(idx)
                                    Exit For
                                End If
                            Next
                        Next


                        'Last we should handle the Upstream XS's for reaches that are heading into a junction.
                        Dim length As Double = Geometry.River.GetDownstreamXSDistance(r.ID)
                        ' Other surfaces leaving this section across the junction are given only
                        ' the incoming reach's distance.
                        For idx As Integer = 0 To FeatureCount() - 1
                            If GetUpstreamXSID(idx) = usid AndAlso Not pairedSurfaces.Contains(idx) Then
                                SetLengthsForCourant(idx, length)
                            End If
                        Next
                    End If
                Next
            Next
        Catch ex As Exception
            'We will ignore the errors with this relatively advanced pass.
        End Try

    End Sub

    ''' <summary>
    ''' Triggers the lazy computation first. It returns NaN when the cell was never filled, for
    ''' example in a non-result geometry, where EnsureLengthsForCourant exits without writing.
    ''' </summary>
    Public Function GetLengthsForCourant(ByVal fid As Integer) As Double
        EnsureLengthsForCourant()
        Return FeatureTable().GetDouble(fid, RASXSInterpolationSurface.sHiddenLengthForCourants, Double.NaN)
    End Function

    Public Sub SetLengthsForCourant(ByVal fId As Integer, ByVal len As Double)
        Me.FeatureRow(fId).Item(sHiddenLengthForCourants) = len
    End Sub
#End Region 'Length For Courant

#Region " Computations "

    ''' <summary>
    ''' Order matters: surfaces are brought up to date first, then the association tables are
    ''' cleaned, then the infiltration and percent-impervious associations are resampled against the
    ''' surface polygons. It stops and returns False at the first step that fails. An empty layer
    ''' returns True once cleaning is done.
    ''' </summary>
    Public Function CompleteForComputations(ByVal prog As Utility.Progress.ProgressReporter) As Boolean
        If Not EnsureInterpolationSurface() Then Return False

        CleanAssociationPropertyTables()

        If FeatureCount() = 0 Then Return True

        If Not ProcessAssociationForComputations(Geometry.InfiltrationAssociation, Geometry.InfiltrationResampler, prog) Then Return False
        If Not ProcessAssociationForComputations(Geometry.PercentImperviousAssociation, Geometry.PercentImperviousResampler, prog) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Recomputes and writes to HDF only when the current source hash differs from the stored one.
    ''' Otherwise it returns True, and deletes any stale group when the geometry has no cross
    ''' sections.
    ''' </summary>
    Public Function EnsureInterpolationSurface() As Boolean
        If HashNeedToRecompute() Then Return ComputeInterpolationSurface(True)

        If Geometry.XS.FeatureCount = 0 Then
            Using hw As New H5Writer(SourceFilename)
                hw.Delete(HDFGroupName)
            End Using
        End If
        Return True
    End Function

    ''' <summary>
    ''' No current hash (no geometry, no cross sections, no river, or a result file) means no
    ''' recompute. Otherwise the answer is the inverse of the byte comparison with the stored hash.
    ''' </summary>
    Private Function HashNeedToRecompute() As Boolean
        Dim currentHash = ComputeSourceDataHash()
        If currentHash Is Nothing Then Return False
        Dim storedHash = ReadStoredHash()
        If Utilities.Hash.HashEquals(currentHash, storedHash) Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Appends the river, bank lines, edge lines, cross sections and junctions to one MD5 in a
    ''' fixed order, then a literal tag. Changing any of those inputs, their order or the tag gives
    ''' a different hash, and the next EnsureInterpolationSurface rebuilds.
    ''' </summary>
    Private Function ComputeSourceDataHash() As Byte()
        Dim geom = Me.Geometry
        If geom Is Nothing Then Return Nothing
        If geom.XS.FeatureCount() = 0 Then Return Nothing
        If geom.River.FeatureCount() = 0 Then Return Nothing
        If geom.IsResultFile Then Return Nothing

        Dim junctions = geom.Junctions
        Dim river = geom.River
        Dim xss = geom.XS

        Dim hash As New Utilities.Hash()
        geom.River.MD5HashAppend(hash)
        geom.BankLines.MD5HashAppend(hash)
        geom.EdgeLines.MD5HashAppend(hash)

        geom.XS.MD5HashAppend(hash)

        geom.Junctions.MD5HashAppend(hash)
        ' Changing this literal makes every stored hash stale, forcing each geometry to recompute
        ' once.
        hash.Add("1.2")

        Return hash.HashBytes()
    End Function

    ''' <summary>
    ''' Returns Nothing when the file, the group or the attribute is missing, or when the attribute
    ''' cannot be read as bytes.
    ''' </summary>
    Private Function ReadStoredHash() As Byte()
        If Not System.IO.File.Exists(Me.SourceFilename) Then Return Nothing

        Using hr As New H5Reader(Me.SourceFilename)

            If hr.ExistsAsGroup(RASXSInterpolationSurface.HDFGroupName) AndAlso
                hr.ExistsAsAttribute(RASXSInterpolationSurface.HDFGroupName, RASXSInterpolationSurface.HashAttributeName) Then
                Dim bytes As Byte() = Nothing
                If hr.TryReadAttribute(Of Byte)(RASXSInterpolationSurface.HDFGroupName, RASXSInterpolationSurface.HashAttributeName, bytes) Then
                    Return bytes
                End If
            End If
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds _currentProblems from the stored rows. An empty table, or one missing either XS-id
    ''' column, gives a single message. Otherwise each row is checked: a negative id means "not in
    ''' geometry", and an id at or above the XS count means bad references. Valid rows mark both
    ''' their cross sections as covered, and every uncovered section is then listed by river, reach
    ''' and station.
    ''' </summary>
    Private Sub ComputeListOfProblems()
        Dim ft = Me.FeatureTable

        _currentProblems.Clear()

        Dim geom = Me.Geometry

        Dim junctions = geom.Junctions
        Dim river = geom.River
        Dim xss = geom.XS

        Dim xsTable = xss.FeatureTable


        ' Little performance issue, let's store the time we computed this, just in case. 
        ' Performance isn't a big deal up to this point but computing the sorted class key below right on a property set can introduced a 1 sec delay.
        _currentProblemJunctionTime = junctions.FeaturesTime
        _currentProblemRiverTime = river.FeaturesTime
        _currentProbemXSTime = xss.FeaturesTime

        ' Without cross sections the list stays empty and the layer has no problems to report.
        If xss.FeatureCount = 0 Then Exit Sub
        'After XS import, we can just assume this needs to be fixed.
        If ft.Rows.Count = 0 Then
            _currentProblems.Add($"There are no stored interpolation surface")
            Exit Sub
        End If

        Dim XSIDOrdinal = ft.Columns.IndexOf(RASXSInterpolationSurface.sUSXSID)
        Dim DSXSIDOrdinal = ft.Columns.IndexOf(RASXSInterpolationSurface.sDSXSID)
        If XSIDOrdinal = -1 OrElse DSXSIDOrdinal = -1 Then
            _currentProblems.Add($"Interpolation surface layer does not have proper XS reference attributes")
            Exit Sub
        End If
        Dim count = xss.FeatureCount()

        Dim xsids(count - 1) As Boolean
        For Each f As DataRow In ft.Rows
            ' Integer.MinValue as the fallback makes an empty id cell count as negative, so it is
            ' reported as not in geometry.
            Dim usxsid = Utilities.Form.DataRowItemToInteger(f, XSIDOrdinal, Integer.MinValue)
            Dim dsxsid = Utilities.Form.DataRowItemToInteger(f, DSXSIDOrdinal, Integer.MinValue)
            If usxsid < 0 OrElse dsxsid < 0 Then
                ' Each kind of row problem is reported once, however many rows have it.
                If Not _currentProblems.Contains("Interpolation surface not in geometry") Then _currentProblems.Add("Interpolation surface not in geometry")
            ElseIf usxsid >= count OrElse dsxsid >= count Then
                If Not _currentProblems.Contains("Interpolation surface has XS(s) with incorrect fID references") Then _
                    _currentProblems.Add("Interpolation surface has XS(s) with incorrect fID references")
            Else
                xsids(usxsid) = True
                xsids(dsxsid) = True
            End If
        Next

        ' Missing XS IDs:
        Dim missingXSIDs As New List(Of Integer)
        For fid As Integer = 0 To xss.FeatureCount() - 1
            If Not xsids(fid) Then
                missingXSIDs.Add(fid)
            End If
        Next
        If missingXSIDs.Count > 0 Then
            _currentProblems.Add("Stored Interpolation Surface does not contain XS'(s) at:")

            Dim idxRiver As Integer = xsTable.Columns.IndexOf("River")
            Dim idxReach As Integer = xsTable.Columns.IndexOf("Reach")
            Dim idxRS As Integer = xsTable.Columns.IndexOf("River Station")
            For idx As Integer = 0 To missingXSIDs.Count() - 1
                Dim fid = missingXSIDs(idx)
                Dim row = xsTable.Rows(fid)
                Dim riverName As String = Utilities.Form.DataRowItemToString(row, idxRiver)
                Dim reach As String = Utilities.Form.DataRowItemToString(row, idxReach)
                Dim rs As String = Utilities.Form.DataRowItemToString(row, idxRS)
                ' River and reach are padded to 18 characters each, so the station lines up in a
                ' column.
                _currentProblems.Add($"   {riverName.PadRight(18)}{reach.PadRight(18)}{rs}")

                ' The check runs after an entry is added, so the entry at idx 11 is followed by
                ' the ellipsis and the loop stops. At most twelve sections are listed.
                If idx > 10 Then
                    _currentProblems.Add("   ...")
                    Exit Sub
                End If
            Next
        End If
    End Sub



#Region " Association "

    ''' <summary>
    ''' Opens a writer on the geometry's source file for the overload below and disposes it
    ''' afterwards.
    ''' </summary>
    Private Sub CleanAssociationPropertyTables()

        Using hw As New H5Writer(Me.SourceFilename)
            CleanAssociationPropertyTables(hw)
        End Using


    End Sub
    ''' <summary>
    ''' Returns at once when the group is absent. Otherwise it enumerates the fully qualified group
    ''' names under it without acting on them.
    ''' </summary>
    Private Sub CleanAssociationPropertyTables(ByVal hw As H5Writer)
        ' Clean association tables
        If Not hw.ExistsAsGroup(HDFGroupName) Then Exit Sub
        For Each oldTable In hw.GetFullyQualifiedGroupNames(HDFGroupName)
            ' do nothing, deprecated
        Next

    End Sub

    ''' <summary>
    ''' Hands RASGeometry.ProcessPolygonAssociations one polygon per surface, in feature order,
    ''' together with the association, its resampler and a message builder. The builder names the
    ''' failing surface by index and the association in parentheses. The result is returned as is.
    ''' </summary>
    Private Function ProcessAssociationForComputations(
            ByVal association As GeometryAssociation,
            ByVal resampler As Geospatial.Rasters.Classifications.ParameterResampler,
            ByVal reporter As Utility.Progress.ProgressReporter) As Boolean

        Using hw As New H5Writer(Me.SourceFilename)

            'Since we store the hashes already with the actual gridded data, this is taken care of in the resampling step
            Dim polys = Tins().Select(Function(t) InterpolationSurfaceAsPolygon(t)).ToList()

            Return RASGeometry.ProcessPolygonAssociations(hw, RASXSInterpolationSurface.HDFGroupName, polys,
                association, resampler, Function(idx) $"Fatal resampling error for Interpolation Surface {Me.GetFeatureName(idx)} {association.AssociationName.InParentheses()}", reporter)
        End Using

    End Function

#End Region 'Association

    ''' <summary>
    ''' Polygon of the feature at index fid, built through the Tin overload below.
    ''' </summary>
    Private Function InterpolationSurfaceAsPolygon(ByVal fid As Integer) As Polygon
        Dim featureTin = Me.Tin(fid)
        Return InterpolationSurfaceAsPolygon(featureTin)
    End Function

    ''' <summary>
    ''' The ring of the TIN's perimeter edges; holes are not kept.
    ''' </summary>
    Private Function InterpolationSurfaceAsPolygon(ByVal surfaceTin As Tin) As Polygon
        ' The TIN is converted to the other geometry type to take its polygon hull, and that hull
        ' is converted back to this library's Polygon.
        Dim hull = Utilities.Converter.Convert(surfaceTin).GetPolygonHull()
        Dim underlying = Utilities.Converter.Convert(hull)
        Return underlying
    End Function

#Region " ComputeGenericInterpolationSurface "

    Public Shared Sub ComputeGenericInterpolationSurface(ByVal centerline As Polyline, ByVal crossSectionRadius As Single,
        Optional ByVal filterToleranceTIN As Double = 0.1)

        Dim leftOffset As PointMs = Nothing
        Dim rightOffset As PointMs = Nothing

        centerline.GetOffsetPolygon(crossSectionRadius * 2, leftOffset, rightOffset)

        Dim ptms As New PointMs

        ptms.Add(leftOffset.First)
        ptms.Add(centerline.First)
        ptms.Add(rightOffset.Last)

        Dim midptms As New PointMs

        ptms.Add(leftOffset.Last)
        ptms.Add(centerline.Last)
        ptms.Add(rightOffset.First)

    End Sub


#End Region 'ComputeGenericInterpolationSurface


    ''' <summary>
    ''' Returns true if computed, false if an error occured, 
    ''' if writeToHDF and geometry is empty, it will delete the interpolation surface layer in the HDF.
    ''' </summary>
    Public Function ComputeInterpolationSurface(Optional ByVal writeToHDF As Boolean = True) As Boolean
        ' Steps in order: delete and fail if there are no cross sections or no river; make sure
        ' bank and edge lines exist; clear the table; add one surface per consecutive pair of
        ' crossings on each river; add one surface per upstream/downstream face pair around each
        ' junction; derive normalized TINs; save the table; then, when writeToHDF is set, write
        ' the hash, mean orthogonal vectors and areas. Any exception inside is reported and turned
        ' into False.
        Dim geom = Me.Geometry
        Dim junctions = geom.Junctions
        Dim river = geom.River
        ' With nothing to interpolate, the stored group is removed so stale surfaces cannot be
        ' read back, and the result is False.
        If geom.XS.FeatureCount = 0 OrElse river.FeatureCount() = 0 Then
            If writeToHDF Then
                Using hw As New H5Writer(Me.SourceFilename)
                    hw.Delete(RASXSInterpolationSurface.HDFGroupName)
                End Using
            End If
            Return False
        End If

        Try

            ' No need to check river for banks and edges, we have an online generation process now.
            geom.BankLines.EnsureBankLines()
            geom.EdgeLines.EnsureEdgeLines() ' online generation of us/ds edges permitted.

            Using New FeatureTableReloadSuppressor(Me)

                ' Every earlier surface is dropped. Surface indices from before a recompute do not
                ' carry over.
                Me.ResetFeatureTable()

                ' Progress goes to standard output as key=value lines, LAYER= first and PROGRESS=
                ' fractions after it.
                Console.WriteLine($"LAYER={Me.Name}")
                SharedData.ReportMessage("Computing XS Interpolation Surface", False, False)

                Dim sw As Stopwatch = Stopwatch.StartNew
                Dim factory As New SurfaceFactory(geom)

                'Create the time series interpolation surface
                Dim xsrFactories As New List(Of List(Of PolylineIntersection))
                Dim totalXSIntersects As Integer = 0
                ' All crossings are gathered first so the total is known before the first PROGRESS
                ' line.
                For rIndex As Integer = 0 To river.FeatureCount - 1
                    ' ' Need to maintain order). 
                    ' ' We'll start with the best looking (2 points on mid for interpolation) and then add the other ends 
                    ' ' (for cases where we have 3 way XS intersections.
                    Dim riverXS = geom.RiverXSIntersections(rIndex)
                    ' The total counts crossings, not pairs. Two rivers with 5 and 4 crossings
                    ' give 9, and their 7 pairs report 7/9 ≈ 0.78 before any junction faces are
                    ' counted.
                    totalXSIntersects += riverXS.Count
                    xsrFactories.Add(riverXS)
                Next

                Dim ISProcessedCount = 0

                ' Each of these buffers is reloaded with SetXS for every pair, and the point
                ' streams are refilled before each use, so one set serves the whole loop.
                Dim usBankData As New XSInterpolationData(geom) 'must be reintialized due to the current way that XS info is held
                Dim dsBankData As New XSInterpolationData(geom)
                Dim XSStream As New PointMs
                Dim LBStream As New PointMs
                Dim RBStream As New PointMs

                For rIndex = 0 To river.FeatureCount() - 1
                    Dim rp = river.GetPolyline(rIndex)
                    Dim riverXS = xsrFactories(rIndex)
                    ' Starting at 1 pairs each crossing with the one before it in the river's
                    ' list. n crossings give n-1 candidate surfaces.
                    For pIndex As Integer = 1 To riverXS.Count - 1
                        Dim us As PolylineIntersection = riverXS(pIndex - 1)
                        Dim ds As PolylineIntersection = riverXS(pIndex)
                        ' The part of the river line between the two crossings becomes the centre
                        ' stream of the surface.
                        rp.PointSubsection(us.APointOnPolyline, ds.APointOnPolyline, XSStream)
                        XSStream.FilterXY(geom.FilterToleranceTIN)
                        Dim usxsid As Integer = us.BPolylineIndex
                        Dim dsxsid As Integer = ds.BPolylineIndex
                        ' Consecutive crossings of the same cross section would give a zero-width
                        ' surface and are skipped, though they still count towards progress.
                        If usxsid <> dsxsid Then
                            usBankData.SetXS(usxsid)
                            dsBankData.SetXS(dsxsid)

                            'us, ds, bnk offset, edge offset
                            Dim LBLine As Integer = -1
                            Dim RBLine As Integer = -1
                            Dim LELine As Integer = -1
                            Dim RELine As Integer = -1
                            Dim surfaceTin = factory.XStoXSSurface(usxsid, dsxsid, XSStream, us, ds, usBankData, dsBankData,
                                LBLine, RBLine, LELine, RELine, Nothing, Nothing)

                            ' The factory returns Nothing when its TIN has no triangles, and no
                            ' feature is added for that pair.
                            If surfaceTin IsNot Nothing Then
                                AddInterpolationSurface(surfaceTin, usxsid, dsxsid, LBLine, RBLine, LELine, RELine)
                            End If
                        End If
                        ISProcessedCount += 1
                        Console.WriteLine($"PROGRESS={ISProcessedCount / totalXSIntersects}")
                    Next
                Next

                ' Remaining faces around internal junctions
                If junctions IsNot Nothing AndAlso junctions.FeatureCount > 0 Then
                    For jp As Integer = 0 To junctions.FeatureCount() - 1
                        ' The connections around the junction are treated as a ring: xsB is the
                        ' entry before xsA, wrapping from 0 to the last index.
                        Dim xss As List(Of XStoJunction) = junctions.XSsAroundJunction(jp)

                        Dim LineOffset(xss.Count - 1) As PointMs
                        For xsA = 0 To xss.Count - 1
                            Dim xsB = xsA - 1
                            If xsB < 0 Then xsB = xss.Count() - 1
                            Dim xsAToJunction = xss(xsA)
                            Dim xsBToJunction = xss(xsB)
                            ' A: B-to-A b-to-b
                            ' B: b-to-A A-to-A
                            XSStream.Clear()
                            XSStream.AddRange(xsAToJunction.XStoJunction)
                            XSStream.AddRangeReverse(xsBToJunction.XStoJunction)
                            XSStream.FilterXY(geom.FilterToleranceTIN)

                            ' Two points that bridge the junction-side end of section A to the
                            ' facing end of its ring neighbour B. The upstream flag chooses which
                            ' end of each polyline lies toward the junction.
                            Dim LinePoints As New PointMs 'Calcualtes bankline endpoints
                            If xsAToJunction.XSupstreamOfJunction Then
                                LinePoints.Add(xsAToJunction.XSPolyline.FirstPointM)
                            Else
                                LinePoints.Add(xsAToJunction.XSPolyline.LastPointM)
                            End If
                            If xsBToJunction.XSupstreamOfJunction Then
                                LinePoints.Add(xsBToJunction.XSPolyline.LastPointM)
                            Else
                                LinePoints.Add(xsBToJunction.XSPolyline.FirstPointM)
                            End If
                            LineOffset(xsA) = LinePoints
                        Next

                        ' Every ordered pair of a section upstream of the junction with one
                        ' downstream of it becomes a face. Three incoming and one outgoing section
                        ' give three surfaces.
                        For xsA = 0 To xss.Count - 1
                            For xsB = 0 To xss.Count - 1
                                If xsA = xsB Then Continue For
                                Dim upstreamFace = xss(xsA)
                                Dim downstreamFace = xss(xsB)
                                If upstreamFace.XSupstreamOfJunction AndAlso downstreamFace.XSupstreamOfJunction = False Then
                                    ' Now we have an upstream face (0) and a downstream face (1)
                                    LBStream.Clear()
                                    LBStream.AddRange(LineOffset(xsA))
                                    Dim idx As Integer = xsA
                                    Do
                                        idx -= 1
                                        If idx = -1 Then idx = xss.Count - 1
                                        If idx = xsB Then Exit Do

                                        Dim idxXS = xss(idx)
                                        If idxXS.XSupstreamOfJunction Then
                                            LBStream.AddRangeReverse(idxXS.XSPolyline)
                                        Else
                                            LBStream.AddRange(idxXS.XSPolyline)
                                        End If
                                        LBStream.AddRange(LineOffset(idx))
                                    Loop
                                    LBStream.FilterXY(geom.FilterToleranceTIN)

                                    ' The right constraint walks forwards from A to B, adding
                                    ' reversed bridges and sections, then B's own bridge reversed.
                                    ' In the ring 0, 1, 2 with A=0, B=1, it holds only the
                                    ' reversed bridge of 1.
                                    Dim idx2 As Integer = xsA
                                    RBStream.Clear()
                                    Do
                                        idx2 += 1
                                        If idx2 = xss.Count Then idx2 = 0
                                        If idx2 = xsB Then Exit Do

                                        RBStream.AddRangeReverse(LineOffset(idx2))

                                        Dim idx2XS = xss(idx2)
                                        If idx2XS.XSupstreamOfJunction Then
                                            RBStream.AddRange(idx2XS.XSPolyline)
                                        Else
                                            RBStream.AddRangeReverse(idx2XS.XSPolyline)
                                        End If
                                    Loop
                                    RBStream.AddRangeReverse(LineOffset(xsB))
                                    RBStream.FilterXY(geom.FilterToleranceTIN)

                                    Dim usIntersect = upstreamFace.Intersection
                                    Dim dsIntersect = downstreamFace.Intersection

                                    ' XS P in interpolation
                                    Dim usxsid = usIntersect.BPolylineIndex
                                    Dim dsxsid = dsIntersect.BPolylineIndex
                                    usBankData.SetXS(usxsid)
                                    dsBankData.SetXS(dsxsid)

                                    'us, ds, bnk offset, edge offset
                                    XSStream.Clear()
                                    ' The centre stream runs from the upstream section to the
                                    ' junction, then back out along the downstream section's path,
                                    ' reversed.
                                    XSStream.AddRange(upstreamFace.XStoJunction)
                                    XSStream.AddRangeReverse(downstreamFace.XStoJunction)
                                    XSStream.FilterXY(geom.FilterToleranceTIN)

                                    Dim LBLine As Integer = -1
                                    Dim RBLine As Integer = -1
                                    Dim LELine As Integer = -1
                                    Dim RELine As Integer = -1
                                    ' Same call as the reach pass, plus the two ring constraints,
                                    ' which XStoXSSurface merges into its edge streams.
                                    Dim surfaceTin = factory.XStoXSSurface(usxsid, dsxsid, XSStream, usIntersect, dsIntersect, usBankData, dsBankData,
                                        LBLine, RBLine, LELine, RELine, LBStream, RBStream)

                                    If surfaceTin IsNot Nothing Then
                                        AddInterpolationSurface(surfaceTin, usxsid, dsxsid, LBLine, RBLine, LELine, RELine)
                                    End If

                                    ISProcessedCount += 1
                                    Console.WriteLine($"PROGRESS={ISProcessedCount / totalXSIntersects}")
                                End If
                            Next
                        Next
                    Next
                End If

                sw.Stop()
                SharedData.ReportMessage($"XS Interpolation Surface generated in {sw.ElapsedMilliseconds} ms", True, False)

                ' Normalized TINs are rebuilt from the new surfaces. ResetFeatureTable dropped the
                ' old ones.
                LoadNormalizedMTIN()

                ' Make sure that the layer table is up-to-date with the feature table
                SaveFeatureTable() ' This fires an HDFSave event that writes the main feature tables that hod the TINs

                ' ''''''''''''' Orthogonal Vectors                
                Dim OV(FeatureCount() - 1, 1) As Single
                For idx As Integer = 0 To FeatureCount() - 1
                    Dim usxs As Integer = GetUpstreamXSID(idx)
                    Dim dsxs As Integer = GetDownstreamXSID(idx)
                    If usxs = -1 OrElse dsxs = -1 Then Continue For
                    Dim ovus = geom.XS.ComputeOrthogonalVector(usxs)
                    Dim ovds = geom.XS.ComputeOrthogonalVector(dsxs)
                    If ovus.IsUndefined() OrElse ovds.IsUndefined() Then Continue For
                    Dim meanVector As New PointM((ovus.X + ovds.X) / 2.0, (ovus.Y + ovds.Y) / 2.0)
                    OV(idx, 0) = CSng(meanVector.X)
                    OV(idx, 1) = CSng(meanVector.Y)
                Next

                ' Planimetric area of each TIN, stored as Single in feature order, alongside the
                ' vectors.
                Dim areas(FeatureCount() - 1) As Single
                For fid As Integer = 0 To FeatureCount() - 1
                    Dim featureTin = Me.Tin(fid)
                    Dim area As Double = featureTin.Area
                    areas(fid) = CSng(area)


                Next


                If writeToHDF Then
                    Using hw As New H5Writer(Me.SourceFilename)

                        ' The hash is written only after the surfaces are saved. A later
                        ' EnsureInterpolationSurface then matches it and skips recomputation until
                        ' the inputs change.
                        hw.WriteAttribute(Of Byte)(RASXSInterpolationSurface.HDFGroupName, RASXSInterpolationSurface.HashAttributeName, ComputeSourceDataHash())

                        hw.WriteArray(Of Single)($"Geometry/Cross Section Interpolation Surfaces/Orthogonal Vectors", OV)
                        hw.WriteArray(Of Single)($"Geometry/Cross Section Interpolation Surfaces/Areas", areas)

                    End Using
                End If
                Console.WriteLine("PROGRESS=1")
                Return True
            End Using


        Catch ex As Exception
            ' Surfaces added before the failure stay in the table, but no hash is written, so the
            ' next EnsureInterpolationSurface tries again.
            SharedData.ReportMessage("Error generating interpolation surface", False, False)
            SharedData.ReportMessage($"  {ex.Message}", False, False)
            Return False
        End Try


        Return True
    End Function

    ''' <summary>
    ''' For each surface: sample the terrain on a grid of about 100000 cells over its extent, keep
    ''' cells inside the TIN, bin their elevations into cumulative area, scale that to the TIN area,
    ''' and integrate to volume. After filtering, it writes (Elevation, Volume) rows plus a start
    ''' index and count per surface. Any failure is reported and returns False.
    ''' </summary>
    Private Function ComputeVolumeElevationTables(ByVal hw As H5Writer, Optional ByVal reporter As Utility.Progress.ProgressReporter = Nothing) As Boolean

        Dim DZ_Inc As Single = 0.01F
        Dim DA_Inc As Single = 0.01F

        ' One elevation slot and one inside flag per cell, sized to the cell count passed to
        ' ComputeRasterM.
        Dim area(99999) As Single
        Dim valid(area.Length - 1) As Boolean
        Dim segs As List(Of SegmentM) = Nothing

        Dim elevationHistogram As New Histogram(2560)


        Dim arr As New Point2DCollection()
        Dim filtered As New Point2DCollection()


        Dim terrain As TerrainLayer = Geometry.Terrain


        Try

            'Create Area-Volume Elevation Property table
            Dim xs = Geometry.XS

            Using hr As New H5Reader(terrain.SourceFilename)

                Dim tFiles As New Dictionary(Of String, TiffBinaryReader.TiffFile)
                ' Every terrain raster is opened up front. A missing file closes those already
                ' opened before throwing, and the outer catch reports the message.
                For tIndex As Integer = 0 To terrain.RasterFileCount() - 1
                    Dim tfile As String = terrain(tIndex)
                    If Not System.IO.File.Exists(tfile) Then
                        tFiles.DisposeAll()
                        Throw New Exception($"Error resampling terrain. File '{tfile}' does not exist.")
                    End If
                    tFiles.Add(tfile, New TiffBinaryReader.TiffFile(tfile, Nothing))
                Next
                Try


                    ' Properties table writers
                    Using hwInfo As New HDFBufferedWriter(Of Integer)(hw, $"Geometry/Cross Section Interpolation Surfaces/Volume Elevation Info", FeatureCount(), 2, "Interpoation Surface", {"Starting Index", "Count"})
                        Using hwValues As New HDFBufferedWriter(Of Single)(hw, $"Geometry/Cross Section Interpolation Surfaces/Volume Elevation Values", 0, 2, "row", {"Elevation", "Volume"})

                            Dim sw As New Stopwatch()

                            Dim modulo = Utilities.Math.ProgressMod(FeatureCount())

                            For count As Integer = 0 To FeatureCount() - 1
                                ' Read through Feature, so the hot-swap flag decides which TIN is
                                ' rasterized.
                                Dim featureTin As Tin = TryCast(Me.Feature(count), Tin)
                                Dim usxsid As Integer = GetUpstreamXSID(count)
                                Dim dsxsid As Integer = GetDownstreamXSID(count)
                                Dim surfArea As Double = featureTin.Area


                                arr.Clear()
                                ' Inside flags are cleared per surface, because Rasterize only
                                ' marks cells and never unmarks them.
                                Array.Clear(valid, 0, valid.Count)


                                Dim raster As RasterM = RasterM.ComputeRasterM(100000, featureTin.MaxX, featureTin.MinX, featureTin.MaxY, featureTin.MinY)

                                terrain.Resample(raster, area, segs, hr.Filename, tFiles)
                                featureTin.Rasterize(raster, valid)

                                Dim maxZ As Single = Single.MinValue
                                Dim minZ As Single = Single.MaxValue
                                For idx As Integer = 0 To raster.Cols * raster.Rows - 1
                                    If valid(idx) = False Then Continue For
                                    Dim elev As Single = area(idx)
                                    ' -9999 cells are treated as no data and left out of both the
                                    ' range and the histogram.
                                    If elev = -9999 Then Continue For
                                    If elev > maxZ Then maxZ = elev
                                    If elev < minZ Then minZ = elev
                                Next
                                ' A surface with no valid cells, or with all cells at one
                                ' elevation, skips the curve. It keeps only (0, minZ), which the
                                ' cross-section minimum below may lower.
                                If maxZ > minZ Then
                                    elevationHistogram.Reset(minZ, maxZ)
                                    Dim recordArea As Double = raster.CellSize * raster.CellSize
                                    Dim currentElevation As Single = Single.MinValue
                                    Dim elevCount As Integer = 0
                                    ' Runs of equal elevation in cell order are added as one area.
                                    ' Cells 10, 10, 11 give AddArea(10, 2·cell²) and then
                                    ' AddArea(11, cell²) after the loop. The first call adds zero
                                    ' area at Single.MinValue.
                                    For idx As Integer = 0 To raster.Cols * raster.Rows - 1
                                        Dim elev As Single = area(idx)
                                        If valid(idx) = False Then Continue For
                                        If elev = -9999 Then Continue For

                                        If elev = currentElevation Then
                                            elevCount += 1
                                        Else
                                            elevationHistogram.AddArea(currentElevation, recordArea * elevCount)
                                            currentElevation = elev
                                            elevCount = 1
                                        End If
                                    Next
                                    elevationHistogram.AddArea(currentElevation, recordArea * elevCount)

                                    elevationHistogram.ComputeCumulativeValues(arr)

                                    ' This scales the cumulative profile from histogram bin counts to actual ground area.
                                    Dim lastFraction As Single = surfArea / arr.Last.X
                                    'Note - we don't use the ArcGIS standard in our assignment of adjacent categories.
                                    'We assume that the values is the max value for the bin "including the current value"
                                    arr.RatioX(lastFraction)

                                    'Do some checking / filtering repair to arr.
                                    filtered.Clear()
                                    'Pass 0: First point is always zero.
                                    filtered.Add(0, minZ)


                                    'Pass 1: Filter X by ElevInc..
                                    Dim currentX As Single = 0.0F
                                    ' Trapezoid integration over elevation: each step adds the
                                    ' rise times the mean area. Areas 100 and 300 over a 0.5 rise
                                    ' add 0.5 × 200 = 100 to the volume.
                                    For idx As Integer = 1 To arr.Count() - 1
                                        ' Elevation increment is held at the volume level
                                        ' for this one.
                                        Dim midX As Single = 0.5 * (arr(idx - 1).X + arr(idx).X)

                                        Dim deltaZ As Single = arr(idx).Y - arr(idx - 1).Y
                                        Dim dVolume As Single = deltaZ * midX
                                        currentX += dVolume

                                        filtered.Add(currentX, arr(idx).Y)
                                    Next

                                    'Pass 2: Filter Y
                                    ' Filter ( imposing y mono increase and x decrease and retaining elev (y) values.
                                    If DZ_Inc > 0 Then
                                        filtered = filtered.Filter(DZ_Inc, Nothing)
                                    End If

                                    'Nov 22, 2023 - Filter out shallow slopes (A, Z) values if they are below an angle) or
                                    'if they add less than 0.01 (ft^3) of volume at elevation (variable)

                                    If DA_Inc > 0 Then
                                        ' The threshold is 1% of the surface area. Starting at
                                        ' point 1, each point's volume divided by its height above
                                        ' point 0 is compared with it. At the first point that
                                        ' exceeds it, if that point is not point 1, the shallow
                                        ' run before it is replaced by the crossing of that
                                        ' segment with the line V = (Z − Z0) × threshold. Example:
                                        ' area 5000 gives 50; volumes 30 at +1 and 120 at +2 stop
                                        ' at the second point.
                                        Dim fractionDecimalPlace As Double = surfArea * DA_Inc
                                        'Starting at the second point, 
                                        For idx As Integer = 1 To filtered.Count - 1
                                            Dim dX As Double = filtered(idx).X
                                            Dim dy As Double = (filtered(idx).Y - filtered(0).Y)
                                            Dim slope As Double = dX / dy
                                            If slope > fractionDecimalPlace Then
                                                If idx = 1 Then Exit For 'slope is good, so stop filtering

                                                'Now we interpolate to find the intersection of between idx and idx-1
                                                Dim m1 = New SegmentM(filtered(idx - 1).X, filtered(idx - 1).Y,
                                                    filtered(idx).X, filtered(idx).Y)
                                                Dim m2 = New SegmentM(0, filtered(0).Y,
                                                                      (filtered(idx).Y - filtered(0).Y) * fractionDecimalPlace,
                                                                      filtered(idx).Y)
                                                Dim intersectX As Double, intersectY As Double
                                                If m1.Intersects(m2, intersectX, intersectY, 0.01) = False Then Exit For
                                                ' Removing indexes 1 to idx-2 leaves the old point
                                                ' idx-1 at index 1 and the old point idx at index 2.
                                                ' For idx 4, the old points 1 and 2 go.
                                                If idx > 2 Then
                                                    filtered.RemoveRange(1, idx - 2)
                                                End If
                                                ' The crossing replaces point 1 only when it lies
                                                ' more than DZ_Inc below the next point. Otherwise
                                                ' point 1 is simply dropped.
                                                If filtered(2).Y - intersectY > DZ_Inc Then
                                                    'Here, we replace the second point with the intersection point
                                                    filtered(1) = New Point2D(CSng(intersectX), CSng(intersectY))
                                                Else
                                                    filtered.RemoveAt(1)
                                                End If
                                                Exit For

                                            End If
                                        Next
                                    End If
                                Else
                                    filtered.Clear()
                                    filtered.Add(0, minZ)
                                End If

                                'Here we ensure that for each XS in the interp surface, the min upstream elevation is less than or equal to the 
                                'depth represented in the area/volume table at elev 0.
                                If filtered.Count > 0 Then
                                    Dim minElev As Single = Single.MaxValue
                                    minElev = Math.Min(xs.GetProfile(usxsid).MinElevation(), minElev)
                                    minElev = Math.Min(xs.GetProfile(dsxsid).MinElevation(), minElev)
                                    If minElev < filtered(0).Y Then
                                        filtered.AssignY(0, minElev)
                                    End If
                                End If

                                ' Starting row is the number of value rows already written, so the
                                ' surfaces' blocks lie end to end in the values table.
                                hwInfo.AddRow(hwValues.RowsWritten, filtered.Count)
                                For Each pt In filtered
                                    ' Columns are written as (Elevation, Volume), which is Y
                                    ' before X of each filtered point.
                                    hwValues.AddRow(pt.Y, pt.X)
                                Next
                            Next
                        End Using
                    End Using
                Catch ex As Exception
                    reporter.ReportError($"Property Tables error: {ex.Message}")
                    Return False
                Finally
                    'Close HDFReaders...
                    tFiles.DisposeAll()
                End Try
            End Using

        Catch ex As Exception
            reporter.ReportError($"Property Tables error: {ex.Message}")
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Appends the TIN as a new feature and fills its XS-id and bounding-line columns on the row
    ''' AddFeature returns.
    ''' </summary>
    Private Sub AddInterpolationSurface(ByVal surfaceTin As Tin, ByVal usxsid As Integer, ByVal dsxsid As Integer,
        ByVal leftBankLineFID As Integer, ByVal rightBankLineFId As Integer,
        ByVal leftEdgeLineFID As Integer, ByVal rightEdgeLineFID As Integer)

        Dim dr = AddFeature(surfaceTin)
        dr.Item(RASXSInterpolationSurface.sUSXSID) = usxsid
        dr.Item(RASXSInterpolationSurface.sDSXSID) = dsxsid
        dr.Item(RASXSInterpolationSurface.sLeftBankLineFID) = leftBankLineFID
        dr.Item(RASXSInterpolationSurface.sRightBankLineFID) = rightBankLineFId
        dr.Item(RASXSInterpolationSurface.sLeftEdgeLineFID) = leftEdgeLineFID
        dr.Item(RASXSInterpolationSurface.sRightEdgeLineFID) = rightEdgeLineFID
    End Sub


    ''' <summary>
    ''' Holds one cross section at a time. SetXS loads its polyline, bank points and sorted bank and
    ''' edge intersections, and must come before ComputeParts. ComputeParts splits the polyline at
    ''' the banks and at the river crossing into four pieces. Along the whole section, M then runs
    ''' -2 at the first point, -1 at the left bank, 0 at the crossing, 1 at the right bank and 2 at
    ''' the last point, with Z held at the given value.
    ''' </summary>
    Private Class XSInterpolationData
        Private ReadOnly _geom As RASGeometry
        Private ReadOnly _filterTolerance As Double
        Private ReadOnly _xs As RASXS
        Private _xsid As Integer
        Private _row As DataRow
        Private _polyline As Polyline
        Private _banks As BankProperties

        Public Sub New(ByVal geom As RASGeometry)
            _geom = geom
            _xs = geom.XS
            _filterTolerance = geom.FilterToleranceTIN
        End Sub

        ''' <summary>
        ''' The intersection lists are sorted with PolylineIntersection.CompareB after loading.
        ''' </summary>
        Public Sub SetXS(ByVal crossSectionId As Integer)
            _xsid = crossSectionId
            _polyline = _xs.GetPolyline(crossSectionId)
            _banks = _geom.XS.GetBankProperties(crossSectionId)
            BankIntersections = _geom.XSIntersectBanks(crossSectionId)
            EdgeIntersections = _geom.XSIntersectEdges(crossSectionId)
            BankIntersections.Sort(AddressOf PolylineIntersection.CompareB)
            EdgeIntersections.Sort(AddressOf PolylineIntersection.CompareB)
        End Sub

        Public LOB As New PointMs
        Public LCh As New PointMs
        Public RCh As New PointMs
        Public ROB As New PointMs

        ''' <summary>
        ''' The four point lists are shared fields, so each call replaces what the previous section
        ''' left in them. Every piece is filtered at the TIN tolerance before its Z and M are set.
        ''' </summary>
        Public Sub ComputeParts(ByVal z As Double, ByVal IntersectPoint As PointOnPolyline)
            _polyline.PointsBeforePoP(_banks.LeftBankPoint, LOB)
            _polyline.PointSubsection(_banks.LeftBankPoint, IntersectPoint, LCh)
            _polyline.PointSubsection(IntersectPoint, _banks.RightBankPoint, RCh)
            _polyline.PointsAfterPoP(_banks.RightBankPoint, ROB)

            LOB.FilterXY(_filterTolerance)
            LCh.FilterXY(_filterTolerance)
            RCh.FilterXY(_filterTolerance)
            ROB.FilterXY(_filterTolerance)
            LOB.SetLinearZM(z, z, -2.0, -1.0)
            LCh.SetLinearZM(z, z, -1.0, 0.0)
            RCh.SetLinearZM(z, z, 0.0, 1.0)
            ROB.SetLinearZM(z, z, 1.0, 2.0)

        End Sub

        Public ReadOnly Property XSID As Integer
            Get
                Return _xsid
            End Get
        End Property

        Public ReadOnly Property Polyline As Polyline
            Get
                Return _polyline
            End Get
        End Property

        Public ReadOnly Property Banks As BankProperties
            Get
                Return _banks
            End Get
        End Property

        Public BankIntersections As List(Of PolylineIntersection)
        Public EdgeIntersections As List(Of PolylineIntersection)


        'Here add, river, reach anad river station
        Public Function Description() As String
            ' Used in the exception text from XStoXSSurface to name both sections of a failed
            ' surface.
            Return $"River: {River()}  Reach: {Reach()}  River Station: {RS()}"
        End Function

        Public Function River() As String
            Return _xs.GetRiverName(_xsid)

        End Function

        Public Function Reach() As String
            Return _xs.GetReachName(_xsid)
        End Function

        Public Function RS() As String
            Return _xs.GetRiverStationName(_xsid)
        End Function

    End Class


    ''' <summary>
    ''' Builds one TIN between two sections. Its stream and scratch lists are fields reused on every
    ''' call, so each result depends only on the arguments of that call, and one instance serves a
    ''' whole compute run.
    ''' </summary>
    Private Class SurfaceFactory

        Private osf As OffsetStreamLinesFactory
        Private filterToleranceTIN As Double
        Private Banks As RASBankLines
        Private Edges As RASEdgeLines

        Public Sub New(ByVal geom As RASGeometry)
            filterToleranceTIN = geom.FilterToleranceTIN
            Banks = geom.BankLines
            Edges = geom.EdgeLines
            ' The offset-line factory works at twice the geometry's XY filter tolerance.
            osf = New OffsetStreamLinesFactory(geom.FilterToleranceXY * 2.0)
        End Sub


        Private Rstream As New PointMs
        Private RBstream As New PointMs
        Private LBstream As New PointMs
        Private Lstream As New PointMs
        Private perimeterPointMs As New PointMs


        Private intersections As New List(Of PointIntersect)
        Private region As New PointMs()
        Private merged As New PointMs()


        ''' <summary>
        ''' Sets Z to 1 on the upstream section and 0 on the downstream one. Each of the four side
        ''' streams (left and right bank, left and right edge) follows an existing line when one
        ''' crosses both sections near the matching points, and is otherwise built as an offset.
        ''' Junction constraints are merged into the edges, lane M values are applied, and a
        ''' constrained Delaunay or ribbon TIN is chosen. The result is cleaned and solved for Z and
        ''' M.
        ''' </summary>
        Public Function XStoXSSurface(ByVal usxsid As Integer, ByVal dsxsid As Integer, ByVal centerStream As PointMs,
            ByVal usIntersect As PolylineIntersection, ByVal dsIntersect As PolylineIntersection,
            ByVal us As XSInterpolationData, ByVal ds As XSInterpolationData,
            ByRef leftBankLineFID As Integer, ByRef rightBankLineFID As Integer,
            ByRef leftEdgeLineFID As Integer, ByRef rightEdgeLineFID As Integer,
            Optional ByVal leftConstraint As PointMs = Nothing,
            Optional ByVal rightConstraint As PointMs = Nothing) As Tin

            ''Receives two cross-sections, intersect_point A and B
            us.ComputeParts(1.0, usIntersect.BPointOnPolyline)
            ' StreamMtoStripM looks for points whose Z is exactly 1.0 or 0.0, so these two values
            ' must stay as they are.
            ds.ComputeParts(0.0, dsIntersect.BPointOnPolyline)

            ' A match reports the bank line's feature id through leftBankLineFID. With no match
            ' the id keeps the caller's value.
            If GetExistingStreamLinePoints(us.Banks.LeftBankPoint, ds.Banks.LeftBankPoint,
                                           us.BankIntersections, ds.BankIntersections, Banks, LBstream, leftBankLineFID) Then
                'Need to shift, because Points check for equality.
                LBstream.FilterXY(filterToleranceTIN)
            Else
                'Compute using OFL
                osf.ComputeOffset(centerStream, usIntersect.BPointOnPolyline, dsIntersect.BPointOnPolyline,
                                    us.Polyline, us.Banks.LeftBankPoint, ds.Polyline, ds.Banks.LeftBankPoint, LBstream)
            End If
            If GetExistingStreamLinePoints(us.Banks.RightBankPoint, ds.Banks.RightBankPoint,
                                           us.BankIntersections, ds.BankIntersections, Banks, RBstream, rightBankLineFID) Then
                'Need to shift, because Points check for equality.
                RBstream.FilterXY(filterToleranceTIN)
            Else
                'Compute using OFL
                osf.ComputeOffset(centerStream, usIntersect.BPointOnPolyline, dsIntersect.BPointOnPolyline,
                                    us.Polyline, us.Banks.RightBankPoint, ds.Polyline, ds.Banks.RightBankPoint, RBstream)
            End If

            ' The edge streams start from the first and last points of each section rather than
            ' from bank points.
            If GetExistingStreamLinePoints(us.Polyline.FirstPointOnPolyline, ds.Polyline.FirstPointOnPolyline,
                                           us.EdgeIntersections, ds.EdgeIntersections, Edges, Lstream, leftEdgeLineFID) Then
                'Need to shift, because Points check for equality.
                Lstream.FilterXY(filterToleranceTIN)
            Else
                'Compute using OFL
                osf.ComputeOffset(centerStream, usIntersect.BPointOnPolyline, dsIntersect.BPointOnPolyline,
                                        us.Polyline, us.Polyline.FirstPointOnPolyline, ds.Polyline, ds.Polyline.FirstPointOnPolyline, Lstream)
            End If

            If GetExistingStreamLinePoints(us.Polyline.LastPointOnPolyline, ds.Polyline.LastPointOnPolyline,
                                           us.EdgeIntersections, ds.EdgeIntersections, Edges, Rstream, rightEdgeLineFID) Then
                'Need to shift, because Points check for equality.
                Rstream.FilterXY(filterToleranceTIN)
            Else
                'Compute using OFL
                osf.ComputeOffset(centerStream, usIntersect.BPointOnPolyline, dsIntersect.BPointOnPolyline,
                                    us.Polyline, us.Polyline.LastPointOnPolyline, ds.Polyline, ds.Polyline.LastPointOnPolyline, Rstream)
            End If

            ' Only junction faces pass constraints. The left edge keeps the part with positive
            ' loop area, the right edge the part with negative loop area.
            If (leftConstraint IsNot Nothing) Then
                MergeAtIntersections(Lstream, leftConstraint, True)
            End If
            If (rightConstraint IsNot Nothing) Then
                MergeAtIntersections(Rstream, rightConstraint, False)
            End If

            ' Side streams get fixed lane M values and NaN Z, to be solved later. Only the centre
            ' stream carries Z, falling linearly from 1 upstream to 0 downstream at M 0.
            Lstream.SetZM(Double.NaN, -2.0)
            LBstream.SetZM(Double.NaN, -1.0)
            centerStream.SetLinearZM(1.0, 0.0, 0.0, 0.0)
            RBstream.SetZM(Double.NaN, 1.0)
            Rstream.SetZM(Double.NaN, 2.0)

            ' A centre line of 400 with sections of 1000 and 800 gives max(200, 125, 100) = 200 as
            ' the longest TIN edge.
            Dim maxEdge As Double = Utilities.Math.Max3(centerStream.ComputeLength() / 2.0,
                                                        us.Polyline.Length() / 8.0,
                                                        ds.Polyline.Length() / 8.0)
            Dim minEdge As Double = filterToleranceTIN * 2


            Dim perimeter As Polygon

            Dim developmentTin As DevelopmentTin = Nothing
            Try
                ' If any of the five streams strays from its end-to-end chord by more than
                ' minEdge, the Delaunay path with line constraints is used. Otherwise the two
                ' sections are stitched directly as a ribbon.
                If (Not MostlyStraight(LBstream, minEdge)) OrElse
                (Not MostlyStraight(RBstream, minEdge)) OrElse
                (Not MostlyStraight(centerStream, minEdge)) OrElse
                (Not MostlyStraight(Lstream, minEdge)) OrElse
                (Not MostlyStraight(Rstream, minEdge)) Then


                    ' Reversals make one closed ring: left edge downstream, downstream section
                    ' left to right, right edge back upstream, then upstream section right to
                    ' left.
                    Rstream.Reverse()
                    us.ROB.Reverse()
                    us.RCh.Reverse()
                    us.LCh.Reverse()
                    us.LOB.Reverse()

                    perimeterPointMs.Clear()
                    perimeterPointMs.AddRange(Lstream, False, True)
                    perimeterPointMs.AddRange(ds.LOB)
                    perimeterPointMs.AddRange(ds.LCh, True, False)
                    perimeterPointMs.AddRange(ds.RCh, True, False)
                    perimeterPointMs.AddRange(ds.ROB, True, False)
                    perimeterPointMs.AddRange(Rstream, True, True)
                    perimeterPointMs.AddRange(us.ROB)
                    perimeterPointMs.AddRange(us.RCh, True, False)
                    perimeterPointMs.AddRange(us.LCh, True, False)
                    perimeterPointMs.AddRange(us.LOB, True, False)

                    ' The two bank streams and the centre stream become internal constraint lines,
                    ' so their lanes survive triangulation.
                    Dim midline As New List(Of Polyline)
                    midline.Add(New Polyline(LBstream))
                    midline.Add(New Polyline(centerStream))
                    midline.Add(New Polyline(RBstream))

                    Dim d1 = LBstream.First.DistanceTo(RBstream.First)
                    Dim d2 = LBstream.Last.DistanceTo(RBstream.Last)
                    ' Half the shorter bank-to-bank distance at the two ends. End widths of 60 and
                    ' 40 give 20.
                    Dim lpt As Double = Math.Min(d1, d2) * 0.5

                    Dim tinFactory As New DelaunayTINFactory(filterToleranceTIN)

                    'Note - this version allows lines to be shpat specifec variable but not xs station specfic variable.

                    perimeter = New Polygon(perimeterPointMs)
                    developmentTin = tinFactory.ComputeTIN(perimeter,
                                                                   midline, Nothing, Nothing, True,
                                                                   maxEdge,
                                                                   Nothing, Nothing, Nothing, lpt, False)

                Else
                    ' The ribbon joins the full upstream and downstream sections, each ordered
                    ' left to right from overbank through channel.
                    Dim l1 As New PointMs
                    l1.AddRange(us.LOB)
                    l1.AddRange(us.LCh, True, False)
                    l1.AddRange(us.RCh, True, False)
                    l1.AddRange(us.ROB, True, False)
                    Dim l2 As New PointMs
                    l2.AddRange(ds.LOB)
                    l2.AddRange(ds.LCh, True, False)
                    l2.AddRange(ds.RCh, True, False)
                    l2.AddRange(ds.ROB, True, False)
                    developmentTin = RibbonTINFactory.CreateTIN(New List(Of IPoints) From {l1, l2}, filterToleranceTIN)

                End If


            Catch ex As Exception
                ' The error names both sections. ComputeInterpolationSurface catches it, reports
                ' it and ends the whole computation with False.
                Throw New Exception($"Error creating TIN for region between XS's:{vbCr}{us.Description}{vbCr}{ds.Description}{vbCr}error = {ex.Message}")
            End Try

            ' An empty triangulation yields Nothing, and the caller adds no feature.
            If developmentTin IsNot Nothing AndAlso developmentTin.Triangles.Count > 0 Then
                Return developmentTin.MakeCleanTin().SolveLaplaceZM()
            End If

            Return Nothing

        End Function


        ''' <summary>
        ''' Fewer than three points always counts as straight. Otherwise any interior point farther
        ''' than the tolerance from the chord fails. Example: chord (0, 0)–(100, 0) with a point at
        ''' (50, 0.3) fails a 0.2 tolerance.
        ''' </summary>
        Private Function MostlyStraight(ByVal points As PointMs, ByVal tolerance As Double) As Boolean
            If points.Count < 3 Then Return True
            Dim seg As New SegmentM(points.First, points.Last)
            For i = 1 To points.Count - 2
                Dim pt As PointM = points(i)
                Dim relPos As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined
                Dim d As Double = seg.DistanceToPoint(pt, relPos)
                If d > tolerance Then
                    Return False
                End If
            Next
            Return True

        End Function

        Private Function GetExistingStreamLinePoints(ByVal usPoint As PointOnPolyline, ByVal dsPoint As PointOnPolyline,
                                                     ByVal usIntersections As List(Of PolylineIntersection),
                                                     ByVal dsIntersections As List(Of PolylineIntersection),
                                                     ByVal layer As PolylineFeatureLayer,
                                                     ByVal streamline As PointMs, ByRef foundLineFID As Integer) As Boolean

            ' Search radius is 100 times the TIN tolerance. A tolerance of 0.1 accepts
            ' intersections up to 10 units from the target point.
            Dim tolerance As Double = filterToleranceTIN * 100

            ' Picks the intersection nearest the upstream point within the radius. It then picks
            ' the intersection nearest the downstream point that lies on the same line, by
            ' APolylineIndex. On success it copies the part of that line between the two crossings
            ' into streamline.
            If usIntersections IsNot Nothing AndAlso dsIntersections IsNot Nothing Then
                Dim usPointOnLine As PolylineIntersection
                Dim dsPointOnLine As PolylineIntersection
                Dim minDistance As Double = Double.MaxValue
                For Each intersection In usIntersections
                    If (intersection.Point.CloseTo(usPoint.PointM, tolerance)) Then
                        Dim d = intersection.Point.DistanceTo(usPoint.PointM)
                        If d < minDistance Then
                            minDistance = d
                            usPointOnLine = intersection
                        End If
                    End If
                Next

                If minDistance <> Double.MaxValue Then
                    minDistance = Double.MaxValue
                    For Each intersection In dsIntersections
                        If usPointOnLine.APolylineIndex = intersection.APolylineIndex Then
                            If (intersection.Point.CloseTo(dsPoint.PointM, tolerance)) Then
                                Dim d = intersection.Point.DistanceTo(dsPoint.PointM)
                                If d < minDistance Then
                                    minDistance = d
                                    dsPointOnLine = intersection
                                End If

                            End If
                        End If
                    Next

                    ' foundLineFID and streamline are written only when both ends match. On False
                    ' the caller falls back to an offset line.
                    If minDistance <> Double.MaxValue Then
                        foundLineFID = usPointOnLine.APolylineIndex

                        layer.GetPolyline(usPointOnLine.APolylineIndex).PointSubsection(usPointOnLine.APointOnPolyline, dsPointOnLine.APointOnPolyline, streamline)
                        Return True
                    End If


                End If

            End If

            Return False
        End Function


        ''' <summary>
        ''' Given a polyline, take a second point set b that is sourced from a point set begin/end (a). For every
        ''' self intersection in b, pick the intersection that maximizes the specified y.
        ''' </summary>
        ''' <param name="a">Polyline</param>
        ''' <param name="b"> Polyline begin/end sourced in a</param>
        ''' <param name="takeRight">True to favor areas with positive X values, false for negative.</param>
        ''' <remarks>Assumes that end class matches</remarks>
        Private Sub MergeAtIntersections(ByVal a As PointMs, ByVal b As PointMs, ByVal takeRight As Boolean)
            ' Runs only when both lists share their first and last XY points and cross at least
            ' twice. Between each pair of consecutive crossings, the loop formed by the piece of a
            ' and the reversed piece of b is measured. The signed area and takeRight decide which
            ' piece is kept, and a is replaced by the kept pieces.
            If b.Count = 0 Then Exit Sub
            If a.First.EqualXY(b.First) = False OrElse a.Last.EqualXY(b.Last) = False Then Exit Sub
            a.Intersections(b, intersections)
            If intersections.Count <= 1 Then Exit Sub

            merged.Clear()

            For idx As Integer = 1 To intersections.Count() - 1
                Dim pt0 As PointIntersect = intersections(idx - 1)
                Dim pt1 As PointIntersect = intersections(idx)

                region.Clear()

                region.AddRange(a, pt0.APointOnPolyline, pt1.APointOnPolyline)
                region.AddRangeReverse(b, pt0.BPointOnPolyline, pt1.BPointOnPolyline)

                Dim area = region.ComputeArea()
                ' takeRight True keeps a's piece where the loop area is positive, otherwise b's.
                ' False reverses the sign test.
                If (takeRight And area > 0) Or (Not takeRight And area < 0) Then
                    merged.AddRange(a, pt0.APointOnPolyline, pt1.APointOnPolyline)
                Else
                    merged.AddRange(b, pt0.BPointOnPolyline, pt1.BPointOnPolyline)
                End If
            Next

            a.Clear()
            a.AddRange(merged)
        End Sub

    End Class


    ''' <summary>
    ''' Rescales M across the channel so the river crossing no longer sits at 0. From the points
    ''' with Z exactly 1 (upstream) and 0 (downstream), it finds those with M nearest -1, 0 and 1,
    ''' and turns their distances into a crossing position between -1 and 1 for each section. A
    ''' section missing any of the six points throws, and LoadNormalizedMTIN catches that throw.
    ''' </summary>
    Public Class StreamMtoStripM
        Private _usM0 As Single
        Private _dsM0 As Single

        Public Sub New(ByVal tin As Tin)
            Dim pl_us_left As Integer = -1
            Dim pl_us_right As Integer = -1
            Dim pl_us_center As Integer = -1
            Dim pl_ds_left As Integer = -1
            Dim pl_ds_right As Integer = -1
            Dim pl_ds_center As Integer = -1
            For pIndex As Integer = 0 To tin.Count - 1
                Dim pt As PointM = tin.PointM(pIndex)
                If pt.Z = 1.0 Then
                    If pl_us_center = -1 OrElse Math.Abs(pt.M) < Math.Abs(tin.M(pl_us_center)) Then pl_us_center = pIndex
                    If pl_us_left = -1 OrElse Math.Abs(pt.M + 1) < Math.Abs(tin.M(pl_us_left) + 1) Then pl_us_left = pIndex
                    If pl_us_right = -1 OrElse Math.Abs(pt.M - 1) < Math.Abs(tin.M(pl_us_right) - 1) Then pl_us_right = pIndex
                ElseIf pt.Z = 0.0 Then
                    If pl_ds_center = -1 OrElse Math.Abs(pt.M) < Math.Abs(tin.M(pl_ds_center)) Then pl_ds_center = pIndex
                    If pl_ds_left = -1 OrElse Math.Abs(pt.M + 1) < Math.Abs(tin.M(pl_ds_left) + 1) Then pl_ds_left = pIndex
                    If pl_ds_right = -1 OrElse Math.Abs(pt.M - 1) < Math.Abs(tin.M(pl_ds_right) - 1) Then pl_ds_right = pIndex
                End If
            Next
            If pl_us_left = -1 OrElse pl_us_center = -1 OrElse pl_us_right = -1 OrElse pl_ds_left = -1 OrElse pl_ds_center = -1 OrElse pl_ds_right = -1 Then
                Throw New Exception("Bad interpolation surface.")
            End If

            Dim lb As Single = CSng(tin.PointM(pl_us_center).DistanceTo(tin.PointM(pl_us_left)))
            Dim rb As Single = CSng(tin.PointM(pl_us_center).DistanceTo(tin.PointM(pl_us_right)))
            Dim leB As Single = CSng(tin.PointM(pl_ds_center).DistanceTo(tin.PointM(pl_ds_left)))
            Dim reB As Single = CSng(tin.PointM(pl_ds_center).DistanceTo(tin.PointM(pl_ds_right)))
            ' Where the crossing lies between the banks, mapped to -1..1. Left and right bank
            ' distances of 30 and 70 give 0.3 × 2 − 1 = -0.4.
            _usM0 = CSng(((lb / (lb + rb)) * 2.0 - 1.0))
            _dsM0 = CSng(((leB / (leB + reB)) * 2.0 - 1.0))
        End Sub

        ''' <summary>
        ''' Overbank M, at or beyond ±1, is returned unchanged. In the channel, -1 stays -1 and 1
        ''' stays 1, while 0 moves to the section's crossing position. Example: with both positions
        ''' at -0.4, M -0.5 maps to -0.5 × 0.6 − 0.4 = -0.7.
        ''' </summary>
        Public Function MStrip(ByVal pt As PointM) As Double
            If pt.M <= -1 Then
                Return pt.M
            ElseIf pt.M >= 1 Then
                Return pt.M
            ElseIf pt.M < 0 Then
                Dim usM As Double = pt.M * (_usM0 + 1.0) + _usM0
                Dim dsM As Double = pt.M * (_dsM0 + 1.0) + _dsM0
                ' Blends the two section results by Z: Z 1 gives the upstream mapping, Z 0 the
                ' downstream one, and Z 0.5 their mean.
                Dim m1 As Double = usM * pt.Z + dsM * (1.0 - pt.Z)
                Return m1
            Else
                'Special business for XS
                Dim usM As Double = pt.M * (1.0 - _usM0) + _usM0
                Dim dsM As Double = pt.M * (1.0 - _dsM0) + _dsM0
                Dim m1 As Double = usM * pt.Z + dsM * (1.0 - pt.Z)
                Return m1
            End If
        End Function
    End Class

#End Region 'ComputeInterpolationSurface

    ''' <summary>
    ''' Introduced to lower memory use.
    '''  Assumeds ResetFeatureTable is called by requesting parent layer
    '''  Assumes SaveFeatureTable is called by requesting parent layer
    ''' </summary>
    Public Sub XSIDsToISIDMap(ByRef usISID() As Integer, ByRef dsISID() As Integer)
        ' Returns, per cross section, the surface upstream of it (usISID) and the surface
        ' downstream of it (dsISID), with -1 where there is none. With no cross sections the
        ' arrays are left as passed in. Stored ids are used directly as indexes, so each must lie
        ' from 0 to XS count − 1. When several surfaces share a section, the highest surface index
        ' wins.
        Dim xs = Geometry.XS
        If xs.FeatureCount = 0 Then Exit Sub

        ReDim usISID(xs.FeatureCount - 1)
        ReDim dsISID(xs.FeatureCount - 1)
        Utility.Buffers.ArraySetAllVB(Of Integer)(usISID, -1)
        Utility.Buffers.ArraySetAllVB(Of Integer)(dsISID, -1)

        For tIndex As Integer = 0 To FeatureCount() - 1
            Dim row = FeatureRow(tIndex)
            Dim usxsid As Integer = GetUpstreamXSID(tIndex)
            Dim dsxsid As Integer = GetDownstreamXSID(tIndex)
            dsISID(usxsid) = tIndex
            usISID(dsxsid) = tIndex
        Next


    End Sub
End Class
