' Loads meteorological and observed-data layers from an HDF event-conditions file and shows them
' as child nodes of one tree node. It also prepares that data for a computation run. Loading
' happens once: EnsureDataLoaded calls LoadData and sets _hasLoaded, and
' InitializeMandatoryChildren adds child nodes only on that first pass. CompleteForComputations
' needs Results to be attached, which only the RASResults constructor does. It then follows a
' fixed order: set the plan window, reload the data, rasterize each met layer into the file or
' delete its group, write initial conditions into the results file, and finally stamp the
' completion attributes. Any failing step writes a "not complete" flag and stops the sequence.
Imports H5Assist.VB
Imports System.IO
Imports Utility
Imports Utility.Systems
Imports Utility.Extensions

'''<summary>Top-level node of event conditions containing meteorological and observed data layers.</summary>
Public Class RASEventConditions
    Inherits Layer
    Implements Utility.Systems.IStreamableObject

#Region "Constants"
    ''' <summary>
    ''' MetGroupName nests under HDFGroupName, giving "/Event Conditions/Meteorology". The per-type
    ''' folders below it come from GetMetFolderName.
    ''' </summary>
    Public Const HDFGroupName As String = "/Event Conditions"
    Public Const MetGroupName As String = HDFGroupName & "/Meteorology"
    ''' <summary>
    ''' The format is day, abbreviated month, four-digit year, then 24-hour time with milliseconds.
    ''' </summary>
    Public Const DefaultTimeFormat As String = "ddMMMyyyy HH:mm:ss.fff"
    Public Const sEventConditions As String = "Event Conditions"
    ''' <summary>
    ''' These attribute names go on the sEventConditions group. WriteMetaAttributes writes them and
    ''' EventFileComplete reads them.
    ''' </summary>
    Public Const sEventCompletedAttribute As String = "Completed Successfully"
    Public Const sEventProcessedTimestamp As String = "Date Processed"
    Public Const sModeAttribute As String = "Mode"
    Public Const sProjectionOverrideAttribute As String = "Projection Override"

#End Region

#Region "Mementos"

    ''' <summary>
    ''' Nothing in this class assigns it, so CanRename stays False.
    ''' </summary>
    Private _CanRename As Boolean = False

#End Region

#Region "Properties"

    ''' <summary>
    ''' When set, the node counts as a result (IsResult). CompleteForComputations requires it and
    ''' uses its file and geometry.
    ''' </summary>
    Public Results As RASResults
    ''' <summary>
    ''' LoadData fills these layer fields from the HDF file. Each one stays Nothing when the file
    ''' holds no data of that kind.
    ''' </summary>
    Public WindLayer As IWindLayer
    Public PrecipLayer As IPrecipitationLayer
    Public EvapoLayer As IMeteorologyLayer
    Public AirDensityLayer As IMeteorologyLayer
    Public ObservedData As ObservedDataLayer
    Public MetStations As MeteorologicalStationLayer
    Public AccumulatedPrecipLayer As AccumulatedPrecipitationLayer
    ''' <summary>
    ''' Supplies StartTime and EndTime. When it is Nothing, the time window is open on both ends.
    ''' </summary>
    Public PlanStructure As SharedData.PlanStructure
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property
    ''' <summary>
    ''' Strips the last extension and then takes the next one. For example, "Proj.u01.hdf" becomes
    ''' "Proj.u01", which gives ".u01". GetAssociatedPlans matches plans by this value.
    ''' </summary>
    Public ReadOnly Property FlowExtension As String
        Get
            Return Path.GetExtension(Path.GetFileNameWithoutExtension(SourceFilename))
        End Get
    End Property
    Public ReadOnly Property IsResult As Boolean
        Get
            Return Me.Results IsNot Nothing
        End Get
    End Property
#End Region

#Region "Construct"

    ''' <summary>
    ''' Date.MinValue here and Date.MaxValue in EndTime mean that with no plan, every time falls
    ''' inside the window.
    ''' </summary>
    Public ReadOnly Property StartTime As Date
        Get
            If Me.PlanStructure Is Nothing Then Return Date.MinValue
            Return Me.PlanStructure.StartDate
        End Get
    End Property

    Public ReadOnly Property EndTime As Date
        Get
            If Me.PlanStructure Is Nothing Then Return Date.MaxValue
            Return Me.PlanStructure.EndDate
        End Get
    End Property

    ''' <summary>
    ''' Loads nothing and adds no children. XMLLoadChildren creates the children later, and StreamIn
    ''' can supply the filename.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Reads the file immediately and builds the child nodes.
    ''' </summary>
    Public Sub New(ByVal fn As String)
        MyBase.New("Event Conditions", fn)
        InitializeMandatoryChildren()
    End Sub

    ''' <summary>
    ''' Results is assigned before InitializeMandatoryChildren. That way LoadData sees IsResult as
    ''' True, skips plan selection, and passes the results to the layer parsers.
    ''' </summary>
    Public Sub New(res As RASResults)
        MyBase.New("Event Conditions", res.SourceFilename)
        Me.Results = res
        InitializeMandatoryChildren()
    End Sub

#End Region

    ''' <summary>
    ''' Exits once data has loaded, so repeated calls (from the constructors and XMLLoadChildren)
    ''' don't add duplicate child nodes. EnsureDataLoaded must come before the checks, because the
    ''' layer fields are filled only there.
    ''' </summary>
    Private Sub InitializeMandatoryChildren()
        If _hasLoaded Then Exit Sub
        '// initial helper nodes for top-level met layers
        EnsureDataLoaded()
        If Me.WindLayer IsNot Nothing Then Nodes.Add(TryCast(Me.WindLayer, Layer))
        If Me.PrecipLayer IsNot Nothing Then
            Nodes.Add(TryCast(Me.PrecipLayer, Layer))
            If Me.PrecipLayer IsNot Nothing Then
                ' The accumulated layer wraps the precipitation layer and is added as a sibling
                ' node right after it.
                AccumulatedPrecipLayer = New AccumulatedPrecipitationLayer(Me.PrecipLayer)
                Nodes.Add(AccumulatedPrecipLayer)
            End If
        End If
        If Me.EvapoLayer IsNot Nothing Then Nodes.Add(TryCast(Me.EvapoLayer, Layer))
        If Me.AirDensityLayer IsNot Nothing Then Nodes.Add(TryCast(Me.AirDensityLayer, Layer))
    End Sub

    ''' <summary>Sets the active plan and alerts the precipitation layer of the plan's time window.</summary>
    Public Sub ChangeActivePlanForVisualization(ps As SharedData.PlanStructure)
        ' ps must not be Nothing when a precipitation layer exists, because its start and end
        ' dates are read to notify that layer.
        PlanStructure = ps
        If PrecipLayer IsNot Nothing Then PrecipLayer.AlertTimeWindowChanged(ps.StartDate, ps.EndDate)
    End Sub

    ''' <summary>
    ''' The mandatory children are created first so that each XML element loads into an existing
    ''' node instead of making a new one. An exception from one sublayer element is swallowed, so
    ''' the remaining elements still load.
    ''' </summary>
    Protected Overrides Sub XMLLoadChildren(xmlEl As System.Xml.XmlElement)
        InitializeMandatoryChildren()
        Dim layers As Xml.XmlNodeList
        If xmlEl IsNot Nothing Then
            layers = GetSubLayerList(xmlEl)
            For Each layerEl As Xml.XmlElement In layers
                Try
                    XMLLoadChild(layerEl)
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Always returns True. The element is applied to nodes already in the tree, with False passed
    ''' through to LoadXmlIntoExistingNodes.
    ''' </summary>
    Protected Overrides Function XMLLoadChild(xmlEl As System.Xml.XmlElement) As Boolean
        LoadXmlIntoExistingNodes(xmlEl, False)
        Return True
    End Function

    ''' <summary>
    ''' These names double as HDF subgroup names under MetGroupName, through GetMetFolderName.
    ''' </summary>
    Public Class MetTypeNames
        ''' <summary>Meteorological data layer names.</summary>
        Public Const WindVx As String = "Wind Velocity X"
        Public Const WindVy As String = "Wind Velocity Y"
        Public Const WindSpeed As String = "Wind Speed"
        Public Const WindDirection As String = "Wind Direction"
        Public Const AirDensity As String = "Air Density"
        Public Const AirPressure As String = "Air Pressure"
        Public Const AirTemperature As String = "Air Temperature"
        Public Const Evapotranspiration As String = "Evapotranspiration"
        Public Const Humidity As String = "Humidity"
        Public Const Precipitation As String = "Precipitation"
    End Class

    ''' <summary>
    ''' For example, "Precipitation" gives "/Event Conditions/Meteorology/Precipitation/Imported
    ''' Raster Data/Values".
    ''' </summary>
    Public Shared Function GetImportedMetRasterDatasetName(metType As String) As String
        Return GetMetFolderName(metType) & "/Imported Raster Data/Values"
    End Function

    Public Shared Function GetMetFolderName(metType As String) As String
        Return MetGroupName & "/" & metType
    End Function

    ''' <summary>
    ''' Returns False when no results are attached. Otherwise it reports whether the results have
    ''' been run.
    ''' </summary>
    Public Function ResultsCompleted() As Boolean
        If Me.Results Is Nothing Then Return False
        Return Results.HasBeenRun()
    End Function

    ''' <summary>
    ''' The flag is set even when LoadData returns False, so a later call won't try to load again.
    ''' </summary>
    Public Sub EnsureDataLoaded()
        If Not Me._hasLoaded Then LoadData(True)
        Me._hasLoaded = True
    End Sub

    Dim _hasLoaded As Boolean = False
    ''' <summary>
    ''' selectPlanTimeWindow is True from EnsureDataLoaded, which picks a plan, and False from
    ''' CompleteForComputations, which keeps the plan it has just set. Returns False when the file
    ''' is missing, when wind parsing fails, or when an exception occurs. The exception message goes
    ''' to prog.
    ''' </summary>
    Private Function LoadData(selectPlanTimeWindow As Boolean, Optional prog As ProgressReporter = Nothing) As Boolean
        prog = If(prog, ProgressReporter.None())
        If Not System.IO.File.Exists(Me.SourceFilename) Then Return False

        Try
            Using hf As New H5Reader(Me.SourceFilename)
                ' Only for non-result files: pick the active plan among those sharing this file's
                ' flow extension, or else the first of them. If there are none, PlanStructure is
                ' cleared, which leaves the time window unbounded.
                If selectPlanTimeWindow AndAlso Not Me.IsResult Then
                    Dim plans = GetAssociatedPlans()
                    If plans.IsNullOrEmpty() Then
                        Me.PlanStructure = Nothing
                    Else
                        Me.PlanStructure = plans.FirstOrDefault(Function(ps) ps.IsActivePlan)
                        If Me.PlanStructure Is Nothing Then Me.PlanStructure = plans.First()
                    End If
                End If

                '// Load Met Stations layer
                Me.MetStations = MeteorologicalStationLayer.TryParseMetLayer(hf)

                '// Load Wind layer, could be a child of Met Stations if in VX, Vy variant
                If Not WindLayerNew.TryParseWindLayer(hf, Me.Results, Me.MetStations, Me.WindLayer, prog) Then Return False

                '// Load the Observed Data Layer
                If hf.ExistsAsGroup(HDFGroupName & "/Observed Data") Then
                    ' The observed-data layer is created only when its HDF group exists. Otherwise
                    ' the field keeps its previous value.
                    Me.ObservedData = New ObservedDataLayer(Me)
                End If

                '/ Load Evapotranspiration
                MetParser.TryParseGenericMetLayer(hf, Me.Results, Me, MetTypeNames.Evapotranspiration, Me.EvapoLayer, prog)

                '// Load Air Density
                MetParser.TryParseGenericMetLayer(hf, Me.Results, Me, MetTypeNames.AirDensity, Me.AirDensityLayer, prog)
            End Using

        Catch ex As Exception
            prog.ReportError("Unknown error: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Get the list of plans that share this file's flow extension.
    ''' </summary>
    Private Function GetAssociatedPlans() As List(Of SharedData.PlanStructure)
        ' Matches plans whose flow extension equals this file's, comparing with RoughlyEquals.
        Return SharedData.PlanStructures.Where(Function(ps) ps.FlowExtension.RoughlyEquals(FlowExtension)).ToList
    End Function


    '''<summary>Processes meteorological, observed and initial condition data and saves it for computations.</summary>
    ''' <returns>True for success, False for failure</returns>
    Public Function CompleteForComputations(Optional prog As ProgressReporter = Nothing) As Boolean
        prog = If(prog, ProgressReporter.None())
        ' Rasterization and initial conditions need the results file and geometry. Without them
        ' the run stops before anything is written.
        If Me.Results Is Nothing Then
            prog.ReportError("Result data not loaded " & SourceFilename.InDoubleQuotes())
            Return False
        End If

        '// set the PlanStructure and time-range so all the data generates within the time range
        ChangeActivePlanForVisualization(New SharedData.PlanStructure(Me.Results))

        '// Load met data for actual plan time range
        If Not LoadData(False, prog) Then Return False

        ' Each met layer follows the same pattern. On failure it writes a "not complete" flag and
        ' returns False. When the layer is absent, cleanup (here WindLayerNew.EnsureClean) clears
        ' what the file already holds for that type.
        If Me.WindLayer IsNot Nothing Then
            prog.ReportMessage("Processing Wind data...")
            Dim sw As Stopwatch = Stopwatch.StartNew()
            If Not DirectCast(Me.WindLayer, IMeteorologyLayer).RasterizeSaveData(Me.SourceFilename,
                                                                                 "Event Conditions/Meteorology/Wind", Results, prog) Then
                prog.ReportMessage("Error processing Wind data, exiting...")
                Me.WriteMetaAttributes(False)
                Return False
            End If
            sw.Stop()
            ' Elapsed time is shown in seconds, rounded to three decimals. For example, 1234 ms
            ' prints as "(1.234s)".
            prog.ReportMessage("Finished Processing Wind data " &
                (Math.Round(sw.ElapsedMilliseconds / 1000.0F, 3).ToString & "s").InParentheses)
        Else
            If SharedData.DebugMode Then prog.ReportMessage("DEBUG: No Wind data found to process.")
            Using hf As New H5Writer(SourceFilename)
                WindLayerNew.EnsureClean(hf)
            End Using
        End If

        '// Build dynamic Precipitation layer
        If PrecipLayer IsNot Nothing Then
            prog.ReportMessage("Processing Precipitation data...")
            prog.ReportMessage("   (assumes geometry data is geo-referenced)")
            Dim sw As Stopwatch = Stopwatch.StartNew()
            sw.Stop()
            prog.ReportMessage("Finished Processing Precipitation data " &
                (Math.Round(sw.ElapsedMilliseconds / 1000.0F, 3).ToString & "s").InParentheses)
        Else
            If SharedData.DebugMode Then prog.ReportMessage("DEBUG: No Precip data found to process.")
        End If

        '// Build dynamic Evapotranspiration layer
        If EvapoLayer IsNot Nothing Then
            prog.ReportMessage("Processing Evapotranspiration data...")
            prog.ReportMessage("   (assumes geometry data is geo-referenced)")
            If Not DirectCast(Me.EvapoLayer, IMeteorologyLayer).RasterizeSaveData(Me.SourceFilename,
                                                                                    RASEventConditions.GetMetFolderName(MetTypeNames.Evapotranspiration),
                                                                                    Results, prog) Then
                prog.ReportMessage("Error processing Evapotranspiration data, exiting...")
                Me.WriteMetaAttributes(False)
                Return False
            End If
        Else
            ' With no evapotranspiration layer, any existing evapotranspiration group is deleted
            ' from the file.
            Using hf As New H5Writer(Me.SourceFilename)
                Dim del As String = MetGroupName & "/" & MetTypeNames.Evapotranspiration
                If hf.ExistsAsGroup(del) Then
                    hf.Delete(del)
                End If
            End Using
        End If

        If AirDensityLayer IsNot Nothing Then
            prog.ReportMessage("Processing Air Density data...")
            If Not AirDensityLayer.RasterizeSaveData(Me.SourceFilename, RASEventConditions.GetMetFolderName(MetTypeNames.AirDensity), Results, prog) Then
                prog.ReportMessage("Error processing Air Density data, exiting...")
                Me.WriteMetaAttributes(False)
                Return False
            End If
        Else
            Using hf As New H5Writer(Me.SourceFilename)
                Dim del As String = MetGroupName & "/" & MetTypeNames.AirDensity
                If hf.ExistsAsGroup(del) Then hf.Delete(del)
            End Using
        End If
        ' The air pressure, temperature and humidity groups are deleted on every run, because
        ' nothing in this method rasterizes those types.
        Using hf As New H5Writer(Me.SourceFilename)
            Dim del As String = MetGroupName & "/" & MetTypeNames.AirPressure
            If hf.ExistsAsGroup(del) Then hf.Delete(del)
            del = MetGroupName & "/" & MetTypeNames.AirTemperature
            If hf.ExistsAsGroup(del) Then hf.Delete(del)
            del = MetGroupName & "/" & MetTypeNames.Humidity
            If hf.ExistsAsGroup(del) Then hf.Delete(del)
        End Using

        If Me.ObservedData IsNot Nothing Then
            prog.ReportMessage("Processing Observed data...")
            If Not Me.ObservedData.PrepareForComputations(prog) Then
                prog.ReportMessage("Error processing Observed data, exiting...")
                Me.WriteMetaAttributes(False)
                Return False
            End If
        Else
            If SharedData.DebugMode Then prog.ReportMessage("DEBUG: No Observed data found to process.")
        End If

        ' This group is opened in the results file, not in SourceFilename.
        Dim ICGroupName = "Event Conditions/Unsteady/Initial Conditions/"
        Using writer As New H5Writer(Me.Results.SourceFilename)
            ' Prior-WS data is used only when the group exists, all three attributes are present,
            ' and Startup Mode reads exactly "Prior WS". Any other case falls through to the
            ' "Computed" branch below.
            Dim useICData As Boolean = True
            If Not writer.ExistsAsGroup(ICGroupName) Then
                useICData = False
            ElseIf Not writer.ExistsAsAttribute(ICGroupName, "Prior WS Filename") OrElse
                Not writer.ExistsAsAttribute(ICGroupName, "Prior WS Profile") OrElse
                Not writer.ExistsAsAttribute(ICGroupName, "Startup Mode") Then
                useICData = False
            ElseIf writer.TryReadStringAttributeScalar(ICGroupName, "Startup Mode", "") <> "Prior WS" Then
                useICData = False
            End If

            '// Save out Flow Distribution info from Prior WS
            If useICData Then
                Dim profile As String = writer.TryReadStringAttributeScalar(ICGroupName, "Prior WS Profile", "")
                Dim wsFilename As String = writer.TryReadStringAttributeScalar(ICGroupName, "Prior WS Filename", "")
                ' A relative prior filename is resolved against the results file's folder. For
                ' example, "prior.hdf" with results in folder D becomes D/prior.hdf.
                If IO.Path.IsPathRooted(wsFilename) = False Then
                    wsFilename = IO.Path.Combine(IO.Path.GetDirectoryName(Me.Results.SourceFilename), wsFilename)
                End If
                ' The prior results file is opened, and its profile closest to the stored name is
                ' used to build the initial state on the current geometry.
                Dim oldRes As New RASResults(wsFilename)
                Dim pIndex As Integer = oldRes.ClosestProfileIndex(profile)
                Dim priorWS As InitialConditionState = InitialConditionState.ComputeFromExistingResult(oldRes, pIndex, Me.Results.Geometry)
                ' Nothing means no state could be computed from the prior results. That ends the
                ' run with the "not complete" flag.
                If priorWS IsNot Nothing Then
                    priorWS.Save(writer, ICGroupName)
                Else
                    prog.ReportMessage("Error Setting Flow Distribution From Results, exiting...")
                    Me.WriteMetaAttributes(False)
                    Return False
                End If
            End If

            '// Save out IC group starting water surface elevation(s) if available
            '// Get current saved mode
            If Not useICData AndAlso writer.ExistsAsGroup(ICGroupName) Then
                ' "Computed" mode takes named initial-condition points and their elevations. Both
                ' datasets must exist, or nothing is written.
                Dim mode As String = writer.TryReadStringAttributeScalar(ICGroupName, "Startup Mode", "")
                If mode = "Computed" Then
                    '// Retrieve the initial WS clip points and elevations from the file if previously saved
                    Dim ICpointsDS As String = ICGroupName & "/IC Point Names"
                    Dim ICElevationsDS As String = ICGroupName & "/IC Point Elevations"
                    If writer.ExistsAsDataset(ICpointsDS) And writer.ExistsAsDataset(ICElevationsDS) Then
                        Dim pointNames() As String = Nothing
                        Dim IC_Elevations() As Single = Nothing
                        writer.ReadDataset(ICpointsDS, pointNames)
                        writer.ReadDataset(ICElevationsDS, IC_Elevations)

                        '// Compute initial conditions for each 2D FlowArea
                        Dim ICPoints = Me.Results.Geometry.InitialConditionPoints
                        ' For each 2D flow area, keep the points whose name resolves to a feature
                        ' (fid not -1) and whose SA/2D name equals the area's name. Points that
                        ' match no area are ignored.
                        For i As Integer = 0 To Me.Results.Geometry.D2FlowArea.FeatureCount - 1
                            Dim m = Me.Results.Geometry.D2FlowArea.Mesh(i)
                            Dim nm = Me.Results.Geometry.D2FlowArea.GetFeatureName(i)
                            Dim ptcellelev As New List(Of MeshFV2D.PointCellElev)
                            For p As Integer = 0 To pointNames.Count - 1
                                Dim fid = ICPoints.GetFeatureByName(pointNames(p))
                                If fid <> -1 AndAlso ICPoints.GetSAD2Name(fid) = nm Then
                                    Dim cellIndex As Integer = ICPoints.GetCellIndex(fid)
                                    ' Names and elevations are parallel arrays. The elevation at
                                    ' position p belongs to the point named at position p.
                                    ptcellelev.Add(New MeshFV2D.PointCellElev(ICPoints.Point(fid).PointM, ICPoints.GetCellIndex(fid), IC_Elevations(p)))
                                End If
                            Next
                            If ptcellelev.Count() > 0 Then
                                ' The computed elevations are written under "2D Flow Areas/<area
                                ' name>" only when the mesh returns a non-Nothing array. Areas
                                ' with no matching points are skipped.
                                Dim singleWSE_Values = m.ComputeInitialElevations(Me.Results.Geometry, ptcellelev)
                                If singleWSE_Values IsNot Nothing Then ' entire flow area should be affected by the one ptelev
                                    writer.WriteArray(ICGroupName & "/2D Flow Areas/" & nm, singleWSE_Values)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        End Using

        ' The success flag is written only after every earlier step has passed.
        WriteMetaAttributes(True)

        prog.ReportMessage("LAYER=COMPLETE")  'This is needed to initiate the progress readout to the GUI.
        prog.ReportProgress(100)
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the file doesn't exist or reading throws. Otherwise the result is
    ''' StringToBoolean applied to the completion attribute's text, read from the sEventConditions
    ''' group.
    ''' </summary>
    Public Shared Function EventFileComplete(ByVal hdfFilename As String) As Boolean
        If Not IO.File.Exists(hdfFilename) Then Return False
        Try
            Dim v As String = ""
            Using hf As New H5Reader(hdfFilename)
                If hf.ExistsAsAttribute(sEventConditions, sEventCompletedAttribute) Then
                    hf.ReadAttributeScalar(sEventConditions, sEventCompletedAttribute, v)
                End If
            End Using
            Return Utilities.General.StringToBoolean(v)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites both attributes on each call, recording the flag and the current local time as
    ''' text.
    ''' </summary>
    Private Sub WriteMetaAttributes(complete As Boolean)
        Using hf As New H5Writer(Me.SourceFilename)
            hf.WriteAttribute(RASEventConditions.sEventConditions,
                              RASEventConditions.sEventCompletedAttribute,
                              Utilities.General.BooleanToString(complete))
            hf.WriteAttribute(RASEventConditions.sEventConditions,
                              RASEventConditions.sEventProcessedTimestamp,
                              DateTime.Now.ToString())
        End Using
    End Sub

    ''' <summary>
    ''' Only the source filename is streamed. After StreamIn, the layers stay unloaded until
    ''' EnsureDataLoaded or another loading call.
    ''' </summary>
    Public Sub StreamOut(bw As System.IO.BinaryWriter) Implements Utility.Systems.IStreamableObject.StreamOut
        Pipe.WriteString(bw, Me.SourceFilename)
    End Sub

    Public Sub StreamIn(br As System.IO.BinaryReader) Implements Utility.Systems.IStreamableObject.StreamIn
        Me.SourceFilename = Pipe.ReadString(br)
    End Sub

End Class
