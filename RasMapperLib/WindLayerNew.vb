' Reads wind forcing settings from an HDF5 file into a wind layer, and converts between
' speed/direction pairs and x/y velocity components. The shared TryParseWindLayer passes straight
' to the nested Parser. Parser first prefers computed results. Otherwise it checks the enable
' state of the speed/direction and Vx/Vy groups, then branches on mode (constant, gridded, point)
' and, for gridded data, on source (DSS or imported). Every value in these paths is scaled by a
' per-group Ratio attribute and converted to the project wind-speed units, and -9999 marks nodata
' throughout. A layer instance tracks a current band index that selects one of its profile names
' and is saved to and restored from the layer's XML metadata.
Imports H5Assist.VB
Imports Garnemex.Dss
Imports Geospatial.IO
Imports Geospatial.Rasters
Imports Geospatial.GDALAssist
Imports Geospatial.Vectors
Imports Geospatial.Rasterizers
Imports Geospatial
Imports Geospatial.PairedData
Imports Utility
Imports Utility.Extensions
Imports Utility.Units
Imports System.IO
Imports System.Xml
Imports RasMapperLib.Utilities
Imports RasMapperLib.Mapping

Public Class WindLayerNew
    Inherits Layer
    Implements IWindLayer, IVelocityLayer
    Public ReadOnly Property CanProvideVelocity As Boolean = True Implements IVelocityLayer.CanProvideVelocity

    ''' <summary>
    ''' HDF group paths under which the plan stores each wind input. The parser reads the Enabled,
    ''' Mode, Source, Ratio, Constant, DSS and projection attributes from these groups.
    ''' </summary>
    Public Const HDFWindGroupName As String = "Event Conditions/Meteorology/Wind"
    Public Const HDFWindDirectionGroupName As String = "Event Conditions/Meteorology/Wind Direction"
    Public Const HDFWindSpeedGroupName As String = "Event Conditions/Meteorology/Wind Speed"
    Public Const HDFWindVxGroupName As String = "Event Conditions/Meteorology/Wind Velocity X"
    Public Const HDFWindVyGroupName As String = "Event Conditions/Meteorology/Wind Velocity Y"

    Public Const sWindSpeed As String = "Wind Speed"
    Public Const sWindDirection As String = "Wind Direction"
    Public Const sWindVx As String = "Wind Velocity X"
    Public Const sWindVy As String = "Wind Velocity Y"

    ''' <summary>
    ''' Projection exposed through OverrideProjection. Nothing means no override.
    ''' </summary>
    Private _windOverrideProj As Geospatial.GDALAssist.Projection
    ''' <summary>
    ''' Index into _profiles of the band being shown. Any value outside 0..ProfileCount-1, including
    ''' the -1 loaded by default from XML, means no profile is selected.
    ''' </summary>
    Private _currentBandIndex As Integer
    Private _dateTimes As List(Of DateTime)
    Private _profiles As List(Of String)
    Private _xformer As ReprojectionTransformer
    Private _lastPlottedRaster As RasterM
    Private _lastPlottedValues As Single()

    ''' <summary>
    ''' Falls back to the shared null extent, so callers get an Extent object even before one has
    ''' been assigned.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            If _extent IsNot Nothing Then
                Return _extent
            Else
                Return RasMapperLib.Extent.NullExtent
            End If
        End Get
    End Property

    Public Property OverrideProjection As Geospatial.GDALAssist.Projection
        Get
            Return _windOverrideProj
        End Get
        Set(value As Geospatial.GDALAssist.Projection)
            _windOverrideProj = value
        End Set
    End Property

    ''' <summary>
    ''' Scale factor applied to wind values. It defaults to 1, meaning no scaling.
    ''' </summary>
    Public Property Ratio As Single = 1.0F Implements IMeteorologyLayer.Ratio

    Public ReadOnly Property CanProvideMinMax As Boolean Implements IVelocityLayer.CanProvideMinMax

    Public ReadOnly Property CanAnimate As Boolean = True

    Public ReadOnly Property IsProfile As Boolean Implements IVelocityLayer.IsProfile
        Get
            ' A band index counts as a profile only when it lies inside the profile list. When
            ' _profiles is Nothing, ProfileCount is 0, so this is False for every index.
            Return _currentBandIndex >= 0 AndAlso _currentBandIndex < ProfileCount
        End Get
    End Property

    Public ReadOnly Property IsMinProfile As Boolean Implements IVelocityLayer.IsMinProfile

    Public ReadOnly Property IsMaxProfile As Boolean Implements IVelocityLayer.IsMaxProfile

    Public ReadOnly Property IsNullProfile As Boolean Implements IVelocityLayer.IsNullProfile
        Get
            ' True for -1 and for any other out-of-range index. This lets CurrentProfileName avoid
            ' indexing the list.
            Return Not IsProfile
        End Get
    End Property

    Public Property CurrentProfileIndex As Integer
        Get
            Return _currentBandIndex
        End Get
        Set(value As Integer)
            ' The setter does no range check. An out-of-range value is simply reported as the null
            ' profile by IsProfile and IsNullProfile.
            _currentBandIndex = value
        End Set
    End Property

    Public ReadOnly Property CurrentProfileName As String
        Get
            ' The null-profile check comes first, so _profiles is only indexed when the index is
            ' known to be inside it. A Nothing list is covered as well, because ProfileCount is
            ' then 0.
            If IsNullProfile Then
                Return "None"
            Else
                Return _profiles(CurrentProfileIndex)
            End If
        End Get
    End Property

    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IVelocityLayer.AvailableProfiles
        Get
            Return _profiles
        End Get
    End Property

    Public ReadOnly Property ProfileCount As Integer
        Get
            ' Treats a missing profile list as empty instead of throwing.
            If AvailableProfiles Is Nothing Then
                Return 0
            Else
                Return AvailableProfiles.Count
            End If
        End Get
    End Property

    Public Property RasterInterpMode As InterpolationMode Implements IMeteorologyLayer.RasterInterpMode

    Public Function GetWindTimeSeries(pt As PointM, ByRef magnitudes As Single(), ByRef directions As Single(), ByRef times As DateTime()) As Boolean Implements IWindLayer.GetWindTimeSeries
        Return False
    End Function

    ''' <summary>
    ''' Routes the generic meteorology query to the wind-specific one. The wind magnitudes are
    ''' returned as the values and the directions are discarded.
    ''' </summary>
    Public Function GetTimeSeries(pt As PointM, ByRef values As Single(), ByRef times As DateTime()) As Boolean Implements IMeteorologyLayer.GetTimeSeries
        Dim directions As Single() = Nothing
        Return GetWindTimeSeries(pt, values, directions, times)
    End Function

    Public Sub ResampleVelocities(profileIndex As Integer, raster As RasterM, ByRef vx As Single(), ByRef vy As Single(), Optional ByRef velMag As Single() = Nothing)
    End Sub

    ''' <summary>
    ''' Converts arrays of speed and direction (in degrees) into x and y components. Both outputs
    ''' are first filled with the -9999 nodata value over mag.Length entries, so any pair where
    ''' either input is -9999 stays nodata. dir must hold at least mag.Length entries. The factor
    ''' 0.0174533 converts degrees to radians. Both components are negated, so the vector points
    ''' away from the given bearing. For example, m=10 and d=0 gives vx=0 and vy=-10, and d=90 gives
    ''' vx≈-10 and vy≈0.
    ''' </summary>
    Public Shared Sub ConvertToVxVy(mag As Single(), dir As Single(), ByRef vx As Single(), ByRef vy As Single())
        Buffers.ArraySetAllVB(vx, -9999.0F, mag.Length)
        Buffers.ArraySetAllVB(vy, -9999.0F, mag.Length)
        For i As Integer = 0 To mag.Length - 1
            Dim m As Single = mag(i)
            Dim d As Single = dir(i)
            If m <> -9999.0F AndAlso d <> -9999.0F Then
                vx(i) = CSng(Math.Sin(d * 0.0174533) * -m)
                vy(i) = CSng(Math.Cos(d * 0.0174533) * -m)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scalar form of the array conversion, using the same sign convention and the same nodata
    ''' rule. For example, mag=5 and dir=180 gives vx≈0 and vy≈5.
    ''' </summary>
    Public Shared Sub ConvertToVxVy(mag As Single, dir As Single, ByRef vx As Single, ByRef vy As Single)
        If mag = -9999.0F OrElse dir = -9999.0F Then
            vx = -9999.0F
            vy = -9999.0F
            Return
        End If
        vx = CSng(Math.Sin(dir * 0.0174533) * -mag)
        vy = CSng(Math.Cos(dir * 0.0174533) * -mag)
    End Sub

    ''' <summary>
    ''' Inverse direction of ConvertToVxVy. The magnitude is the length of the segment from the
    ''' origin to (vx, vy). The bearing from SegmentM is reflected as 360 minus the bearing, shifted
    ''' back by 90, and wrapped once in each direction. For example, a bearing of 90 becomes 270 and
    ''' then 180. If Bearing returns a value in 0..360, the result lands in 0..360 after a single
    ''' wrap.
    ''' </summary>
    Public Shared Sub ConvertToMagDir(vx As Single, vy As Single, ByRef mag As Single, ByRef dir As Single)
        If vx = -9999.0F OrElse vy = -9999.0F Then
            mag = -9999.0F
            dir = -9999.0F
            Return
        End If
        Dim seg As New SegmentM(0.0, 0.0, vx, vy)
        mag = CSng(seg.Length)
        Dim bearing As Double = seg.Bearing()
        bearing = 360.0 - bearing
        bearing -= 90.0
        If bearing < 0.0 Then bearing += 360.0
        If bearing >= 360.0 Then bearing -= 360.0
        dir = CSng(bearing)
    End Sub

    ''' <summary>
    ''' Deletes only the speed and direction groups. The Vx and Vy groups are left in the file.
    ''' </summary>
    Public Shared Sub EnsureClean(h5w As H5Writer)
        If h5w.ExistsAsGroup(HDFWindDirectionGroupName) Then h5w.Delete(HDFWindDirectionGroupName)
        If h5w.ExistsAsGroup(HDFWindSpeedGroupName) Then h5w.Delete(HDFWindSpeedGroupName)
    End Sub

    ''' <summary>
    ''' A missing group, a missing Ratio attribute, or a NaN value all give 1, so callers can
    ''' multiply by the result without any further checks.
    ''' </summary>
    Private Shared Function ReadSanitizeRatio(hr As H5Reader, grpName As String) As Single
        If Not hr.ExistsAsGroup(grpName) Then Return 1.0F
        Dim ratio As Single = hr.TryReadSingleAttributeScalar(grpName, "Ratio", Single.NaN)
        If Single.IsNaN(ratio) Then ratio = 1.0F
        Return ratio
    End Function

    Public Shared Function TryParseWindLayer(h5r As H5Reader, res As RASResults, metLayer As MeteorologicalStationLayer, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean
        Return WindLayerNew.Parser.TryParseWindLayer(h5r, res, metLayer, lyr, prog)
    End Function

    ''' <summary>
    ''' A list holding exactly MinValue then MaxValue is treated as an unbounded placeholder and
    ''' replaced by the plan's start and end times. Any other list, including an empty one, is
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function SanitizeDateTimes(dts As List(Of DateTime), res As RASResults) As List(Of DateTime)
        If dts.Count = 2 AndAlso dts(0) = DateTime.MinValue AndAlso dts(1) = DateTime.MaxValue Then
            Return New List(Of DateTime) From {res.PlanAttributes.StartTime, res.PlanAttributes.EndTime}
        End If
        Return dts
    End Function

    Public Function RasterizeSaveData(hdfFilename As String, windFolder As String, res As RASResults, Optional prog As ProgressReporter = Nothing) As Boolean Implements IMeteorologyLayer.RasterizeSaveData
        ' Substitutes a no-op reporter so the error calls below never act on Nothing.
        If prog Is Nothing Then prog = ProgressReporter.None

        Dim geom As RASGeometry = Nothing
        If res IsNot Nothing Then geom = res.Geometry
        ' Checks both results and geometry together. A Nothing result skips the Geometry access
        ' above, so this test is the only guard against it.
        If res Is Nothing OrElse geom Is Nothing Then
            prog.ReportError("Error: Result failed to load correctly.")
            Return False
        End If

        prog.ReportError("Wind code removed")
        Return False
    End Function

    Public Function ReadNativeRaster(profileIndex As Integer, ByRef vx As Single(), ByRef vy As Single()) As Boolean
        Return False
    End Function

    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        ' Runs after the base class has loaded its own metadata. A missing Metadata node leaves
        ' _currentBandIndex unchanged, and a missing BandIndex attribute loads -1, which is the
        ' null profile.
        Dim metaNode As XmlNode = xmlLayer.SelectSingleNode("Metadata")
        If metaNode IsNot Nothing Then
            _currentBandIndex = Utilities.XML.IntegerAttribute(metaNode, "BandIndex", -1)
        End If
    End Sub

    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlLayer As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)
        ' Writes a new Metadata child after the base class has saved its own. BandIndex is stored
        ' as a plain integer, so -1 round-trips to the null profile on load.
        Dim metaElem As XmlElement = doc.CreateElement("Metadata")
        xmlLayer.AppendChild(metaElem)
        metaElem.SetAttribute("BandIndex", _currentBandIndex.ToString())
    End Sub

    Public Sub SetToMaxProfile() Implements IVelocityLayer.SetToMaxProfile
    End Sub

    Public Sub SetToMinProfile() Implements IVelocityLayer.SetToMinProfile
    End Sub

    ''' <summary>
    ''' The first profile that matches under RoughlyEquals becomes current. If nothing matches, the
    ''' current index is left as it was. _profiles must already be assigned, because its Count is
    ''' read directly.
    ''' </summary>
    Public Sub TrySetProfile(profile As String) Implements IVelocityLayer.TrySetProfile
        For i As Integer = 0 To _profiles.Count - 1
            If profile.RoughlyEquals(_profiles(i)) Then
                CurrentProfileIndex = i
                Return
            End If
        Next
    End Sub

    Public Sub AlertTimeWindowChanged(startDt As DateTime, endDt As DateTime) Implements IMeteorologyLayer.AlertTimeWindowChanged
    End Sub

    ''' <summary>
    ''' Nested parser that turns the wind groups of an HDF file into an IWindLayer. Each Try method
    ''' reports problems through the progress reporter and returns False; the successful paths put
    ''' the layer in the ByRef lyr argument.
    ''' </summary>
    Private Class Parser

        Private Const LoadConstantAsWindLayerNew As Boolean = True

        Public Shared Function TryParseWindLayer(ByVal h5r As H5Reader, ByVal res As RASResults, ByVal metLayer As MeteorologicalStationLayer, ByRef lyr As IWindLayer, Optional ByVal prog As ProgressReporter = Nothing) As Boolean

            ' Substitutes a no-op reporter so the reporting calls in every branch below can run.
            If prog Is Nothing Then prog = ProgressReporter.None

            ' Results that have already been run take priority over the plan's wind input groups,
            ' and are wrapped as a layer directly.
            If res IsNot Nothing AndAlso res.HasBeenRun Then
                lyr = New ResultWindLayer(res)
                Return True
            End If

            ' Each flag is False only when its group exists and has not been marked disabled; see
            ' TryParseEnabledState.
            Dim vxyDisabled As Boolean = Not TryParseEnabledState(h5r, WindLayerNew.HDFWindDirectionGroupName)
            Dim vxyInvalid As Boolean = Not TryParseEnabledState(h5r, WindLayerNew.HDFWindSpeedGroupName)
            Dim magDirDisabled As Boolean = Not TryParseEnabledState(h5r, WindLayerNew.HDFWindVxGroupName)
            Dim magDirInvalid As Boolean = Not TryParseEnabledState(h5r, WindLayerNew.HDFWindVyGroupName)

            ' The direction and speed groups are tested first, and if both are enabled the
            ' speed/direction parser is used. The Vx/Vy parser is reached only when that pair is
            ' not fully enabled and both Vx and Vy are. Any other combination falls through.
            If Not vxyDisabled AndAlso Not vxyInvalid Then
                Return TryParseWindLayer_MagDir(h5r, res, metLayer, lyr, prog)
            ElseIf Not magDirDisabled AndAlso Not magDirInvalid Then
                Return TryParseWindLayer_VxVy(h5r, res, metLayer, lyr, prog)
            End If

            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) No wind data detected.")

            ' Having no wind data at all is not treated as a failure. The method returns True and
            ' leaves lyr untouched.
            Return True

        End Function

        Private Shared Function TryParseWindLayer_VxVy(h5r As H5Reader, res As RASResults, metLayer As MeteorologicalStationLayer, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean

            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Wind Vx/Vy data detected, parsing...")

            ' Each component has its own ratio. Any value other than 1 is reported so the user can
            ' see the data is scaled.
            Dim ratioVx As Single = ReadSanitizeRatio(h5r, WindLayerNew.HDFWindVxGroupName)
            If ratioVx <> 1 Then prog.ReportMessage("Wind Vx is being scaled by " & ratioVx.ToString())
            Dim ratioVy As Single = ReadSanitizeRatio(h5r, WindLayerNew.HDFWindVyGroupName)
            If ratioVy <> 1 Then prog.ReportMessage("Wind Vy is being scaled by " & ratioVy.ToString())

            Dim modeVx As MeteorologyMode = MetParser.ParseMeteorologyMode(h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindVxGroupName, "Mode", ""))
            Dim modeVy As MeteorologyMode = MetParser.ParseMeteorologyMode(h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindVyGroupName, "Mode", ""))

            ' Both components must use the same meteorology mode. The dispatch then uses the Vx
            ' mode alone, which is safe because the two modes are equal at that point.
            If modeVx <> modeVy Then
                prog.ReportError("Wind inputs were specified with different modes (" & modeVx.ToString() & " and " & modeVy.ToString() & "), which is not supported at this time.")
                Return False
            ElseIf modeVx = MeteorologyMode.Constant Then
                Return TryParseWindLayer_VxVy_Constant(h5r, ratioVx, ratioVy, lyr, prog)
            ElseIf modeVx = MeteorologyMode.Gridded Then
                Return TryParseWindLayer_VxVy_Gridded(h5r, ratioVx, ratioVy, lyr, prog)
            ElseIf modeVx = MeteorologyMode.Point Then
                Return TryParseWindLayer_VxVy_Point(h5r, res, metLayer, ratioVx, ratioVy, lyr, prog)
            Else
                prog.ReportError("Could not parse the Wind Mode data - exiting...")
                Return False
            End If

        End Function

        Private Shared Function TryParseWindLayer_MagDir(h5r As H5Reader, res As RASResults, metLayer As MeteorologicalStationLayer, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean

            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Wind Speed/Direction data detected, parsing...")

            Dim ratioMag As Single = ReadSanitizeRatio(h5r, HDFWindSpeedGroupName)
            If ratioMag <> 1 Then prog.ReportMessage("Wind Speed being magnified by a factor of " & ratioMag.ToString())

            ' Only the speed group contributes a ratio. The direction mode is read solely to check
            ' that it matches the speed mode.
            Dim modeMag As MeteorologyMode = MetParser.ParseMeteorologyMode(h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindSpeedGroupName, "Mode", ""))
            Dim modeDir As MeteorologyMode = MetParser.ParseMeteorologyMode(h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindDirectionGroupName, "Mode", ""))

            If modeMag <> modeDir Then
                prog.ReportError("Wind inputs were specified with different modes (" & modeMag.ToString() & " and " & modeDir.ToString() & "), which is not supported at this time.")
                Return False
            ElseIf modeMag = MeteorologyMode.Constant Then
                Return TryParseWindLayer_MagDir_Constant(h5r, ratioMag, lyr, prog)
            ElseIf modeMag = MeteorologyMode.Gridded Then
                Return TryParseWindLayer_MagDir_Gridded(h5r, ratioMag, lyr, prog)
            ElseIf modeMag = MeteorologyMode.Point Then
                Return TryParseWindLayer_MagDir_Point(h5r, res, metLayer, ratioMag, lyr, prog)
            Else
                prog.ReportError("Could not parse the Wind Mode data - exiting...")
                Return False
            End If

        End Function

        Private Shared Function TryParseWindLayer_VxVy_Constant(h5r As H5Reader, ratioVx As Single, ratioVy As Single, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Constant Vx/Vy Wind data detected.")

            Dim vx As Single
            Dim vy As Single
            Dim unitsVx As String = ""
            Dim unitsVy As String = ""
            ' The OrElse short-circuits, so if Vx is missing its attributes, Vy is never read and
            ' only one error is reported.
            If Not TryReadConstantAttributes(h5r, WindLayerNew.HDFWindVxGroupName, unitsVx, vx, prog) OrElse
                   Not TryReadConstantAttributes(h5r, WindLayerNew.HDFWindVyGroupName, unitsVy, vy, prog) Then Return False

            ' Units are compared as exact strings, so differently spelled names for the same unit
            ' are rejected.
            If unitsVx <> unitsVy Then prog.ReportError("Wind VX units don't match Wind VY units (" & unitsVx & " vs " & unitsVy & "), which is unsupported at this time.") : Return False

            ' Each value is converted to the project wind-speed units before scaling. Both steps
            ' are plain multiplications, so their order does not change the result. For example, a
            ' value of 4 with a conversion factor of 0.5 and a ratio of 2 ends up as 4.
            vx = ConvertToNative(unitsVx, vx, prog)
            vy = ConvertToNative(unitsVy, vy, prog)

            vx *= ratioVx
            vy *= ratioVy

            lyr = WindLayerNew.Parser.CreateConstantWindLayerVxVy(vx, vy)

            Return True

        End Function

        Private Shared Function TryParseWindLayer_MagDir_Constant(h5r As H5Reader, ratioMag As Single, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Constant Mag/Dir Wind data detected.")

            Dim mag As Single
            Dim dir As Single
            Dim unitsMag As String = ""
            Dim unitsDir As String = ""
            ' Both the speed and the direction need a value and a units attribute.
            If Not TryReadConstantAttributes(h5r, WindLayerNew.HDFWindSpeedGroupName, unitsMag, mag, prog) OrElse
                   Not TryReadConstantAttributes(h5r, WindLayerNew.HDFWindDirectionGroupName, unitsDir, dir, prog) Then Return False

            ' ASSERT: unitsDir must be in degrees...

            mag = ConvertToNative(unitsMag, mag, prog)

            ' Only the speed is converted and scaled. The direction is passed through unchanged.
            mag *= ratioMag

            lyr = WindLayerNew.Parser.CreateConstantWindLayerMagDir(mag, dir)

            Return True

        End Function

        Private Shared Function TryParseWindLayer_VxVy_Gridded(h5r As H5Reader, ratioVx As Single, ratioVy As Single, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind data detected")

            ' The override projection is taken from the Vx group, and the Vy group is consulted
            ' only if Vx yields none.
            Dim overrideProj As Geospatial.GDALAssist.Projection = TryGetOverrideProjection(h5r, WindLayerNew.HDFWindVxGroupName, prog)
            If overrideProj Is Nothing Then overrideProj = TryGetOverrideProjection(h5r, WindLayerNew.HDFWindVyGroupName, prog)
            If overrideProj IsNot Nothing Then prog.ReportWarning("Warning: Wind Override Projection not currently implemented.")

            ' The Source attributes of both components are compared after parsing. DSS selects the
            ' DSS reader, and any other matching source, including an unrecognised one, goes to
            ' the imported-data path.
            Dim srcMagCode As String = h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindVxGroupName, "Source", "")
            Dim srcDirCode As String = h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindVyGroupName, "Source", "")

            Dim modeVx As MeteorologyGriddedSource = MetParser.ParseMeteorologyGriddedSource(srcMagCode)
            Dim modeVy As MeteorologyGriddedSource = MetParser.ParseMeteorologyGriddedSource(srcDirCode)

            If modeVx <> modeVy Then
                prog.ReportError("Wind inputs were specified with different sources, which is not supported at this time.")
                Return False
            ElseIf modeVx = MeteorologyGriddedSource.DSS Then
                Return TryParseWindLayer_VxVy_Gridded_Dss(h5r, ratioVx, ratioVy, lyr, prog)
            Else
                Return TryParseWindLayer_VxVy_Gridded_Imported(h5r, ratioVx, ratioVy, lyr, prog)
            End If

        End Function

        Private Shared Function TryParseWindLayer_MagDir_Gridded(h5r As H5Reader, magRatio As Single, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind data detected")

            ' Same lookup order as the Vx/Vy case, with the speed group consulted first and the
            ' direction group as the fallback.
            Dim overrideProj As Geospatial.GDALAssist.Projection = TryGetOverrideProjection(h5r, WindLayerNew.HDFWindSpeedGroupName, prog)
            If overrideProj Is Nothing Then overrideProj = TryGetOverrideProjection(h5r, WindLayerNew.HDFWindDirectionGroupName, prog)
            If overrideProj IsNot Nothing Then prog.ReportWarning("Warning: Wind Override Projection not currently implemented.")

            Dim srcMagCode As String = h5r.TryReadStringAttributeScalar(HDFWindSpeedGroupName, "Source", "")
            Dim srcDirCode As String = h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "Source", "")

            Dim modeMag As MeteorologyGriddedSource = MetParser.ParseMeteorologyGriddedSource(srcMagCode)
            Dim modeDir As MeteorologyGriddedSource = MetParser.ParseMeteorologyGriddedSource(srcDirCode)

            ' Both gridded sources must agree. DSS is handled on its own, and any other matching
            ' value is treated as imported data.
            If modeMag <> modeDir Then
                prog.ReportError("Wind inputs were specified with different gridded sources, which is not supported at this time.")
                Return False
            ElseIf modeMag = MeteorologyGriddedSource.DSS Then
                Return TryParseWindLayer_MagDir_Gridded_Dss(h5r, magRatio, lyr, prog)
            Else
                Return TryParseWindLayer_MagDir_Gridded_Imported(h5r, magRatio, lyr, prog)
            End If

        End Function

        Private Shared Function TryParseWindLayer_VxVy_Point(h5r As H5Reader, res As RASResults, metLayer As MeteorologicalStationLayer, vxRatio As Single, vyRatio As Single, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean
            ' Passes the two component ratios through and marks the data as Vx/Vy.
            Return TryParseWindLayer_VxVyMagDir_Point(h5r, res, metLayer, vxRatio, vyRatio, True, lyr, prog)
        End Function

        Private Shared Function TryParseWindLayer_MagDir_Point(h5r As H5Reader, res As RASResults, metLayer As MeteorologicalStationLayer, magRatio As Single, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean
            ' The speed ratio becomes the first ratio. The direction ratio is fixed at 1, so
            ' directions are never scaled.
            Return TryParseWindLayer_VxVyMagDir_Point(h5r, res, metLayer, magRatio, 1.0F, False, lyr, prog)
        End Function

        ''' <summary>
        ''' Builds per-gauge velocity time series from station datasets. Here "a" is Vx or speed,
        ''' and "b" is Vy or direction, depending on isVxVy. The label strings only shape the
        ''' messages.
        ''' </summary>
        Private Shared Function TryParseWindLayer_VxVyMagDir_Point(h5r As H5Reader, res As RASResults, metLayer As MeteorologicalStationLayer, aRatio As Single, bRatio As Single, isVxVy As Boolean, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean

            Dim metricName As String = If(isVxVy, "Vx/Vy", "Speed/Direction")
            Dim metricNameFirst As String = If(isVxVy, "Vx", "Speed")
            Dim metricNameSecond As String = If(isVxVy, "Vy", "Direction")
            Dim nativeUnits As WindSpeed = SharedData.WindSpeedUnits

            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gauged " & metricName & " Wind data detected")

            ' With no results, series are requested from DateTime.MinValue instead of the plan
            ' start.
            Dim startDt As Date = DateTime.MinValue
            If res IsNot Nothing Then startDt = res.PlanAttributes.StartTime

            If metLayer Is Nothing Then prog.ReportError("Error loading Meteorological Stations") : Return False
            If metLayer.FeatureCount = 0 Then prog.ReportError("Error: Gauged " & metricName & " Wind selected, but no gauges have been added.") : Return False

            ' These dataset-name lists are indexed by feature position, so they must hold at least
            ' FeatureCount entries.
            Dim metDssPathXs As List(Of String)
            Dim metDssPathYs As List(Of String)
            If isVxVy Then
                metDssPathXs = metLayer.GetWindVelocityXDatasetNames
                metDssPathYs = metLayer.GetWindVelocityYDatasetNames
            Else
                metDssPathXs = metLayer.GetWindSpeedDatasetNames
                metDssPathYs = metLayer.GetWindDirectionDatasetNames
            End If

            Dim filtPathsX As New List(Of String)
            Dim filtPathsY As New List(Of String)
            Dim ptsFilt As New List(Of PointM)
            Dim gaugeNameFilt As New List(Of String)

            ' Gauges with neither dataset present are skipped silently. A gauge with only one of
            ' the pair aborts the whole parse. The four filtered lists grow together, so index i
            ' refers to the same gauge in each of them.
            For i As Integer = 0 To metLayer.FeatureCount - 1
                Dim name As String = metLayer.GetFeatureName(i)
                Dim x As String = metDssPathXs(i)
                Dim y As String = metDssPathYs(i)
                Dim xExists As Boolean = h5r.ExistsAsDataset(x)
                Dim yExists As Boolean = h5r.ExistsAsDataset(y)
                If xExists AndAlso yExists Then
                    filtPathsX.Add(x)
                    filtPathsY.Add(y)
                    ptsFilt.Add(metLayer.Point(i).PointM)
                    gaugeNameFilt.Add(name)
                ElseIf xExists AndAlso Not yExists Then
                    prog.ReportError("Error: Gauge " & name.InDoubleQuotes() & " has Wind " & metricNameFirst & " data, but no " & metricNameSecond & " data specified.")
                    Return False
                ElseIf yExists AndAlso Not xExists Then
                    prog.ReportError("Error: Gauge " & name.InDoubleQuotes() & " has Wind " & metricNameSecond & " data, but no " & metricNameFirst & " data specified.")
                    Return False
                End If
            Next

            ' Both lists of series must line up one-to-one with the filtered gauges. A mismatch in
            ' count is reported as a load failure.
            Dim aStations As List(Of MetTimeSeries) = MetParser.TryParsePointTimeSeries(h5r, filtPathsX, prog)
            Dim bStations As List(Of MetTimeSeries) = MetParser.TryParsePointTimeSeries(h5r, filtPathsY, prog)
            If aStations Is Nothing OrElse bStations Is Nothing OrElse aStations.Count <> bStations.Count Then prog.ReportError("Error loading Wind " & metricName & " time-series data.") : Return False

            Dim tseries As New List(Of IDiscreteVelocityTimeSeries)

            For i As Integer = 0 To aStations.Count - 1

                Dim aSer As MetTimeSeries = aStations(i)
                Dim bSer As MetTimeSeries = bStations(i)
                If aSer Is Nothing OrElse bSer Is Nothing Then
                    prog.ReportError("Could not load data for gauge " & gaugeNameFilt(i))
                    Return False
                End If

                Dim aVals As List(Of Single) = Nothing
                Dim aDts As List(Of DateTime) = Nothing
                ' Each series is expanded from the start time into parallel value and time lists.
                ' The two series of a gauge must have the same number of entries, and that number
                ' must be nonzero.
                aSer.GetCompleteTimeSeries(startDt, aVals, aDts)

                Dim bVals As List(Of Single) = Nothing
                Dim bDts As List(Of DateTime) = Nothing
                bSer.GetCompleteTimeSeries(startDt, bVals, bDts)

                If aVals Is Nothing OrElse aDts Is Nothing OrElse bVals Is Nothing OrElse bDts Is Nothing Then
                    prog.ReportError("Could not load any data for gauge " & gaugeNameFilt(i))
                    Return False
                End If

                If aDts.Count <> bDts.Count Then prog.ReportError("Gauge " & gaugeNameFilt(i).InDoubleQuotes() & " has a different number of entries for Wind " & metricName & ", which is not currently supported.") : Return False
                If aDts.Count = 0 Then prog.ReportError("Gauge " & gaugeNameFilt(i) & " has no valid Wind data.") : Return False

                ' The unit factor is found by converting a value of 1, so an unparseable unit
                ' leaves a factor of 1. In the speed/direction case only the speed is converted,
                ' because the direction keeps its own units.
                Dim aConvert As Single = 1
                Dim bConvert As Single = 1
                If isVxVy Then
                    aConvert = ConvertToNative(aSer.UnitString, 1, prog)
                    bConvert = ConvertToNative(bSer.UnitString, 1, prog)
                Else
                    aConvert = ConvertToNative(aSer.UnitString, 1, prog)
                End If

                If isVxVy Then
                    ' Each value is multiplied by its ratio and its unit factor. For example, a Vx
                    ' of 3 with a ratio of 2 and a factor of 0.5 becomes 3. Speed/direction pairs
                    ' are handed to FromMagnitudeDirection with the trigonometric direction
                    ' convention.
                    tseries.Add(New VelocityTimeSeries(aDts, aVals.Select(Of Double)(Function(s) s * aRatio * aConvert).ToArray, bVals.Select(Of Double)(Function(s) s * bRatio * bConvert).ToArray))
                Else
                    tseries.Add(VelocityTimeSeries.FromMagnitudeDirection(aDts, aVals.Select(Of Double)(Function(s) s * aRatio * aConvert).ToArray, bVals.Select(Of Double)(Function(s) s * bRatio).ToArray, DirectionConvention.AsTrigonometric))
                End If

            Next

            Dim pts As List(Of Geospatial.Vectors.Point) = Utilities.Converter.Convert(ptsFilt)
            ' The gauge points and series feed a TIN-based resampler that uses nearest-neighbour
            ' extrapolation outside the hull, with -9999 as its nodata value.
            Dim resample As New GaugedVelocityResampler(pts, tseries, New TinInterpolator(TinExtrapolationMethod.NearestNeighbor), -9999.0F)
            If metLayer.DefaultMetRasterization Is Nothing Then prog.ReportError("Met station layer does not have a valid default rasterization.") : Return False
            Return False

        End Function

        ''' <summary>
        ''' Reads the DSS file and pathname for both components. Both sources must hold at least one
        ''' profile, and both must hold the same number of profiles.
        ''' </summary>
        Private Shared Function TryParseWindLayer_VxVy_Gridded_Dss(h5r As H5Reader, ratioVx As Single, ratioVy As Single, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind source is DSS.")

            Dim dssFilenameX As String = ""
            Dim dssPathnameX As String = ""
            If Not TryParseDssFilePath(h5r, WindLayerNew.HDFWindVxGroupName, dssFilenameX, dssPathnameX, prog) Then Return False

            Dim dssFilenameY As String = ""
            Dim dssPathnameY As String = ""
            If Not TryParseDssFilePath(h5r, WindLayerNew.HDFWindVyGroupName, dssFilenameY, dssPathnameY, prog) Then Return False

            Dim dsX As New DssTimeSeriesRasterDataSource(dssFilenameX, dssPathnameX, False)
            Dim dsY As New DssTimeSeriesRasterDataSource(dssFilenameY, dssPathnameY, False)

            If dsX.ProfileCount = 0 Then prog.ReportError("Wind data error, could not load any data for " & dssFilenameX & ": " & dssPathnameX) : Return False
            If dsY.ProfileCount = 0 Then prog.ReportError("Wind data error, could not load any data for " & dssFilenameY & ": " & dssPathnameY) : Return False

            If dsX.ProfileCount <> dsY.ProfileCount Then prog.ReportError("Wind data error, Vx/Vy data has different number of bands. VX: " & dsX.ProfileCount.ToString() & ", VY: " & dsY.ProfileCount.ToString()) : Return False

            ' The unit factor is taken from the first Vx grid and applied to both ratios, so the
            ' Vy grids are assumed to share those units.
            Dim convert As Single = ConvertToNative(dsX.GetGrid(0).Units, 1, prog)

            ratioVx *= convert
            ratioVy *= convert

            Return False

        End Function

        Private Shared Function TryParseWindLayer_VxVy_Gridded_Imported(h5r As H5Reader, ratioVx As Single, ratioVy As Single, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind source is Imported/HDF5.")

            ProgressReporter.DebugPrint()

            prog.ReportError("Error reading imported Wind Vx/Vy data. Code removed.")
            Return False

        End Function

        ''' <summary>
        ''' Reads a WKT string from the group's Projection attribute. The parsed projection is
        ''' returned only when the project has a spatial reference set. An empty attribute, a parse
        ''' failure, or a project without a spatial reference all give Nothing, which means the data
        ''' is treated as being in the native projection.
        ''' </summary>
        Private Shared Function LoadProjection(h5r As H5Reader, folder As String, prog As ProgressReporter) As Geospatial.GDALAssist.Projection

            Dim proj As String = h5r.TryReadStringAttributeScalar(folder, "Projection", "")

            If String.IsNullOrEmpty(proj) = False Then

                Try
                    Dim wkt As New Geospatial.GDALAssist.WKTProjection(proj) ' throws an exc if error
                    If SharedData.SRSProjection Is Nothing Then
                        prog.ReportMessage("No RasMapper projection set, treating Wind data as native projection.")
                    Else
                        Return wkt
                    End If
                Catch
                    'load failed, treat as assumed projection
                    ' ASSERT: we have a projection stored the HDF file, but we couldn't create a WTKProjection from it.
                    prog.ReportError("Error parsing projection string " & proj.InDoubleQuotes & " (Treating as native projection)")
                End Try

            ElseIf SharedData.DebugMode Then
                prog.ReportMessage("(DEBUG) No Wind projection set for imported data, treating as native.")
            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Same checks as the Vx/Vy DSS path, applied to the speed and direction sources, with the
        ''' two band counts required to match.
        ''' </summary>
        Private Shared Function TryParseWindLayer_MagDir_Gridded_Dss(h5r As H5Reader, magRatio As Single, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean

            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind source is DSS.")

            Dim dssFilenameMag As String = ""
            Dim dssPathnameMag As String = ""
            If Not TryParseDssFilePath(h5r, WindLayerNew.HDFWindSpeedGroupName, dssFilenameMag, dssPathnameMag, prog) Then Return False

            Dim dssFilenameDir As String = ""
            Dim dssPathnameDir As String = ""
            If Not TryParseDssFilePath(h5r, WindLayerNew.HDFWindDirectionGroupName, dssFilenameDir, dssPathnameDir, prog) Then Return False

            Dim dsMag As New DssTimeSeriesRasterDataSource(dssFilenameMag, dssPathnameMag, False)
            Dim dsDir As New DssTimeSeriesRasterDataSource(dssFilenameDir, dssPathnameDir, False)

            If dsMag.ProfileCount = 0 Then prog.ReportError("Wind data error, could not load any data for " & dssFilenameMag & ": " & dssPathnameMag) : Return False
            If dsDir.ProfileCount = 0 Then prog.ReportError("Wind data error, could not load any data for " & dssFilenameDir & ": " & dssPathnameDir) : Return False
            If dsMag.ProfileCount <> dsDir.ProfileCount Then prog.ReportError("Wind data error, Magnitude/Direction data has different number of bands. Magnitude: " & dsMag.ProfileCount.ToString() & ", Direction: " & dsDir.ProfileCount.ToString()) : Return False

            Dim dssVersion As Integer = 0

            ' The DSS file version is captured through the reader callback, which assigns it to
            ' the local variable.
            dsMag.UseReader(Sub(dssr) dssVersion = dssr.GetDSSFileVersion)

            Return False

        End Function

        ''' <summary>
        ''' Resolves the DSS Filename attribute with MakeAbsolute against the RasMapper project
        ''' file, requires the resolved file to exist, and requires a non-empty DSS Pathname.
        ''' dssFilename is assigned even when the method fails.
        ''' </summary>
        Private Shared Function TryParseDssFilePath(h5r As H5Reader, groupname As String, ByRef dssFilename As String, ByRef dssPath As String, prog As ProgressReporter) As Boolean
            dssFilename = h5r.TryReadStringAttributeScalar(groupname, "DSS Filename", "")
            dssFilename = Utilities.Path.MakeAbsolute(dssFilename, SharedData.RasMapFilename)

            If Not File.Exists(dssFilename) Then prog.ReportError("DSS File " & dssFilename.InDoubleQuotes() & " not found.") : Return False

            dssPath = h5r.TryReadStringAttributeScalar(groupname, "DSS Pathname", "")
            If String.IsNullOrEmpty(dssPath) Then prog.ReportError("'DSS Pathname' attribute is missing from " & groupname) : Return False

            Return True
        End Function

        Private Shared Function TryParseWindLayer_MagDir_Gridded_Imported(h5r As H5Reader, magRatio As Single, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind source is Imported/HDF5.")

            prog.ReportError("Error reading imported Wind Speed/Direction data.")
            Return False
        End Function

        ''' <summary>
        ''' Both attributes are required. The OrElse means the units are not read if the value is
        ''' missing, and a single combined error covers either case.
        ''' </summary>
        Private Shared Function TryReadConstantAttributes(h5r As H5Reader, group As String, ByRef units As String, ByRef value As Single, prog As ProgressReporter) As Boolean
            If Not h5r.TryReadAttributeScalar(group, "Constant Value", value) OrElse
                    Not h5r.TryReadAttributeScalar(group, "Constant Units", units) Then
                prog.ReportError("Missing required attributes " & "Constant Value".InDoubleQuotes() & " and/or " & "Constant Units".InDoubleQuotes())
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Multiplies the value by the factor from the parsed unit to the project's wind-speed
        ''' unit. If the unit cannot be parsed, or already equals the project unit, the value is
        ''' returned unchanged; only the unparseable case raises a warning. Callers that pass 1 get
        ''' the conversion factor itself.
        ''' </summary>
        Private Shared Function ConvertToNative(vxUnits As String, ByVal vxValue As Single, prog As ProgressReporter) As Single

            Dim wind As WindSpeed = WindSpeed.TryParse(vxUnits)
            If wind Is Nothing Then

                prog.ReportWarning("Wind layer could not parse unit string " & vxUnits.InDoubleQuotes() & ". Length/Second will be assumed based on project USC/SI settings.")

            ElseIf Not (wind.Equals(SharedData.WindSpeedUnits)) Then

                Dim convert As Single = CSng(wind.ConvertTo(SharedData.WindSpeedUnits, 1))

                vxValue *= convert

                If SharedData.DebugMode Then prog.ReportMessage("DEBUG: Wind dimension converting from " & wind.Name & " to " & SharedData.WindSpeedUnits.Name & ": Factor of " & convert.ToString())

            End If

            Return vxValue

        End Function

        Public Shared Function CreateConstantWindLayerVxVy(ByVal vx As Single, ByVal vy As Single) As WindLayerNew
            Return Nothing
        End Function

        Public Shared Function CreateConstantWindLayerMagDir(ByVal mag As Single, ByVal dir As Single) As WindLayerNew
            Return Nothing
        End Function

        ''' <summary>
        ''' A missing group means disabled. A Boolean Enabled attribute is used as-is. Otherwise a
        ''' string "False" (matched with RoughlyEquals) disables the group, and anything else,
        ''' including no attribute at all, counts as enabled.
        ''' </summary>
        Private Shared Function TryParseEnabledState(h5r As H5Reader, groupName As String) As Boolean

            If Not h5r.ExistsAsGroup(groupName) Then Return False 'winds are not specified

            Dim enabled As Boolean = True

            If h5r.TryReadAttributeScalar(groupName, "Enabled", enabled) Then Return enabled

            Dim enabledString As String = h5r.TryReadStringAttributeScalar(groupName, "Enabled", "")

            If enabledString.RoughlyEquals("False") Then Return False

            Return True

        End Function

        ''' <summary>
        ''' The Projection Override attribute is treated as a path to a projection file. Nothing is
        ''' returned when the attribute is empty, when the file does not exist, or when loading the
        ''' file throws. The last two cases are also reported as errors.
        ''' </summary>
        Private Shared Function TryGetOverrideProjection(h5r As H5Reader, group As String, prog As ProgressReporter) As Geospatial.GDALAssist.Projection

            Dim overrideProjStr As String = h5r.TryReadStringAttributeScalar(group, "Projection Override", "")
            If String.IsNullOrEmpty(overrideProjStr) Then Return Nothing

            Dim overrideProj As GDALAssist.ESRIProjection = Nothing
            If Not String.IsNullOrEmpty(overrideProjStr) Then
                If File.Exists(overrideProjStr) Then
                    Try
                        overrideProj = New GDALAssist.ESRIProjection(overrideProjStr)
                        prog.ReportMessage("Override projection for Wind layer detected, using " & overrideProjStr)
                    Catch ex As Exception
                        overrideProj = Nothing
                        prog.ReportError("Override projection for Wind layer detected, but had an error: " & overrideProjStr & ", " & ex.Message)
                    End Try
                Else
                    prog.ReportError("Override projection for Wind layer detected, but file does not exist: " & overrideProjStr)
                End If
            End If

            Return overrideProj

        End Function

    End Class

End Class
