' A map layer for wind that turns wind settings stored in HDF groups into an IWindLayer and
' converts between speed/direction and X/Y velocity components. TryParseWindLayer checks that the
' direction and speed groups agree on presence, the Enabled flag, mode and source, then builds a
' ResultWindLayer or ConstantWindLayer. The shared ConvertTo* methods do the vector math and treat
' -9999 as a missing value in either input. The selected profile is a plain index into the profile
' list; it is valid only when it lies in range, and it is saved to and restored from the layer XML
' as "BandIndex".
Imports System.Xml
Imports RasMapperLib.Utilities
Imports System.IO
Imports Geospatial.GDALAssist
Imports Utility.Math
Imports H5Assist.VB
Imports Utility.Extensions
Imports System.Runtime.InteropServices

Public Class WindLayer
    Inherits Layer
    Implements IWindLayer
    Implements IVelocityLayer
    Public ReadOnly Property CanProvideVelocity As Boolean = True Implements IVelocityLayer.CanProvideVelocity
    ''' <summary>
    ''' HDF group paths shared by EnsureClean and TryParseWindLayer; the last four are children of
    ''' the Wind group path above.
    ''' </summary>
    Public Const HDFWindGroupName As String = "Event Conditions/Meteorology/Wind"
    Public Const HDFWindDirectionGroupName As String = "Event Conditions/Meteorology/Wind Direction"
    Public Const HDFWindSpeedGroupName As String = "Event Conditions/Meteorology/Wind Speed"
    Public Const HDFWindVxGroupName As String = "Event Conditions/Meteorology/Wind Velocity X"
    Public Const HDFWindVyGroupName As String = "Event Conditions/Meteorology/Wind Velocity Y"

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Extent As RasMapperLib.Extent
        Get
            ' Falls back to Extent.NullExtent when no extent has been set, so callers never
            ' receive Nothing.
            Return If(_extent, Extent.NullExtent)
        End Get
    End Property

    Public Const sWindSpeed As String = "Wind Speed"
    Public Const sWindDirection As String = "Wind Direction"

    Private _windOverrideProj As Projection


    Public Property OverrideProjection As Projection
        Get
            Return _windOverrideProj
        End Get
        Set(value As Projection)
            _windOverrideProj = value
        End Set
    End Property

    Private _Ratio As Single = 1
    ''' <summary>
    ''' Speed multiplier taken from the HDF "Ratio" attribute of the speed group; TryParseWindLayer
    ''' copies it onto the layer it builds.
    ''' </summary>
    Public Property Ratio As Single Implements IWindLayer.Ratio
        Get
            Return _Ratio
        End Get
        Set(value As Single)
            _Ratio = value
        End Set
    End Property


    Private _CanProvideMinMax As Boolean = False
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IVelocityLayer.CanProvideMinMax
        Get
            Return False
        End Get
    End Property

    Private _CanAnimate As Boolean = True
    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsProfile As Boolean Implements IVelocityLayer.IsProfile
        Get
            ' A profile counts as selected only when the index lies in [0, ProfileCount); with 3
            ' profiles, an index of -1 or 3 makes IsNullProfile true.
            Return CurrentProfileIndex >= 0 AndAlso CurrentProfileIndex < ProfileCount
        End Get
    End Property

    Private _IsMinProfile As Boolean = False
    Public ReadOnly Property IsMinProfile As Boolean Implements IVelocityLayer.IsMinProfile
        Get
            Return False
        End Get
    End Property

    Private _IsMaxProfile As Boolean = False
    Public ReadOnly Property IsMaxProfile As Boolean Implements IVelocityLayer.IsMaxProfile
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsNullProfile As Boolean Implements IVelocityLayer.IsNullProfile
        Get
            Return Not IsProfile
        End Get
    End Property

    Private _currentBandIndex As Integer


    ''' <summary>
    ''' Backed by the same field that the XML metadata stores as "BandIndex"; no range check is made
    ''' here, so out-of-range values simply read as no profile.
    ''' </summary>
    Public Property CurrentProfileIndex As Integer
        Get
            Return _currentBandIndex
        End Get
        Set(value As Integer)
            _currentBandIndex = value
        End Set
    End Property

    Public ReadOnly Property CurrentProfileName As String
        Get
            ' Guards the list lookup below, so an out-of-range index returns "None" instead of
            ' throwing.
            If IsNullProfile Then Return "None"
            Return _profiles(CurrentProfileIndex)
        End Get
    End Property

    Private _dateTimes As List(Of Date)
    Private _profiles As List(Of String)
    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IVelocityLayer.AvailableProfiles
        Get
            Return _profiles
        End Get
    End Property

    Public ReadOnly Property ProfileCount As Integer
        Get
            ' Reports 0 when the profile list was never assigned, which keeps IsProfile false.
            Return If(AvailableProfiles Is Nothing, 0, AvailableProfiles.Count)
        End Get
    End Property

    Private _RasterInterpMode As Geospatial.Rasters.InterpolationMode = Nothing
    Public Property RasterInterpMode As Geospatial.Rasters.InterpolationMode Implements IWindLayer.RasterInterpMode
        Get
            Return _RasterInterpMode
        End Get
        Set(value As Geospatial.Rasters.InterpolationMode)
            _RasterInterpMode = value
        End Set
    End Property

#Region "pixel lookup"
    Public Function GetWindTimeSeries(pt As PointM, ByRef magnitudes() As Single, ByRef directions() As Single, ByRef times() As Date) As Boolean Implements IWindLayer.GetWindTimeSeries
        Return Nothing
    End Function


    Function GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As Date) As Boolean Implements IWindLayer.GetTimeSeries
        ' Forwards to GetWindTimeSeries with no direction array, so values receives the
        ' magnitudes.
        Return GetWindTimeSeries(pt, values, Nothing, times)
    End Function

    Public Sub ResampleVelocities(profileIndex As Integer, raster As RasterM, ByRef vx() As Single, ByRef vy() As Single, Optional ByRef velMag() As Single = Nothing)

    End Sub
#End Region
#Region "math w/o context of downsizing"

    ''' <summary>
    ''' Array form of the scalar conversion below; dir must hold at least mag.Length entries,
    ''' because it is indexed alongside mag.
    ''' </summary>
    Public Shared Sub ConvertToVxVy(mag() As Single, dir() As Single, ByRef vx() As Single, ByRef vy() As Single)
        ' Both outputs are set to -9999 first, so any entry skipped in the loop for missing input
        ' is left marked as missing.
        Utility.Buffers.ArraySetAllVB(vx, -9999, mag.Length)
        Utility.Buffers.ArraySetAllVB(vy, -9999, mag.Length)
        For i = 0 To mag.Length - 1
            Dim m As Single = mag(i), d As Single = dir(i)
            If m = -9999 OrElse d = -9999 Then
                Continue For
            End If

            ' 0.0174533 converts degrees to radians. The sign flip makes the vector point opposite
            ' the bearing d, measured clockwise from +Y, so d acts as the bearing the wind comes
            ' from: m=10, d=0 gives vx=0, vy=-10, and d=90 gives vx≈-10, vy≈0.
            vx(i) = CSng((Math.Sin((d * 0.0174533)) * (-m)))
            vy(i) = CSng((Math.Cos((d * 0.0174533)) * (-m)))

        Next i
    End Sub

    ''' <summary>
    ''' Scalar conversion from speed and direction in degrees to velocity components, using the same
    ''' formula as the array form. A -9999 in either input gives -9999 in both outputs.
    ''' </summary>
    Public Shared Sub ConvertToVxVy(mag As Single, dir As Single, ByRef vx As Single, ByRef vy As Single)

        If mag = -9999 OrElse dir = -9999 Then
            vx = -9999
            vy = -9999
            Exit Sub
        End If

        vx = CSng((Math.Sin((dir * 0.0174533)) * (-mag)))
        vy = CSng((Math.Cos((dir * 0.0174533)) * (-mag)))
    End Sub


    ''' <summary>
    ''' Inverse of ConvertToVxVy. The magnitude is the length of the segment from the origin to (vx,
    ''' vy), and the direction is derived from that segment's Bearing.
    ''' </summary>
    Public Shared Sub ConvertToMagDir(vx As Single, vy As Single, ByRef mag As Single, ByRef dir As Single)

        If vx = -9999 OrElse vy = -9999 Then
            mag = -9999
            dir = -9999
            Exit Sub
        End If

        Dim seg As New SegmentM(0, 0, CDbl(vx), CDbl(vy))
        mag = CSng(seg.Length)
        Dim b As Double = seg.Bearing()
        ' The bearing is mirrored and shifted by 90 degrees, then wrapped into [0, 360): a Bearing
        ' of 300 gives 360-300-90 = -30, which wraps to 330, and a Bearing of 0 gives 270.
        b = 360 - b
        b = b - 90
        If b < 0 Then
            b = b + 360
        End If
        If b >= 360 Then
            b = b - 360
        End If

        dir = CSng(b)

    End Sub

#End Region
#Region "read/write HDF"

    ''' <summary>
    ''' Deletes each of the direction, speed, Vx and Vy groups that exists, so a later write starts
    ''' without stale wind data; the parent Wind group itself is not touched.
    ''' </summary>
    Public Shared Sub EnsureClean(h5w As H5Writer)
        If h5w.ExistsAsGroup(HDFWindDirectionGroupName) Then
            h5w.Delete(HDFWindDirectionGroupName)
        End If
        If h5w.ExistsAsGroup(HDFWindSpeedGroupName) Then
            h5w.Delete(HDFWindSpeedGroupName)
        End If
        If h5w.ExistsAsGroup(HDFWindVxGroupName) Then
            h5w.Delete(HDFWindVxGroupName)
        End If
        If h5w.ExistsAsGroup(HDFWindVyGroupName) Then
            h5w.Delete(HDFWindVyGroupName)
        End If
    End Sub

    ''' <summary>
    ''' Returns True with lyr left as Nothing when there is no usable wind data by design: both
    ''' groups are absent, or either one is disabled. Returns False after reporting an error when
    ''' the data is present but unusable.
    ''' </summary>
    Public Overloads Shared Function TryParseWindLayer(h5r As H5Assist.VB.H5Reader, res As RASResults, ByRef lyr As IWindLayer, prog As Utility.Progress.ProgressReporter) As Boolean

        Dim hasResults As Boolean = res IsNot Nothing AndAlso res.HasBeenRun

        lyr = Nothing
        Dim hasDir As Boolean = h5r.ExistsAsGroup(HDFWindDirectionGroupName)
        Dim hasSpd As Boolean = h5r.ExistsAsGroup(HDFWindSpeedGroupName)
        If hasDir = False AndAlso hasSpd = False Then
            Return True
        End If


        Dim enabledVal As Boolean = True
        ' "Enabled" is read as a Boolean first; only if that read fails is it read as a string and
        ' compared to "False". Either group being disabled ends the parse quietly.
        If h5r.TryReadAttributeScalar(Of Boolean)(HDFWindDirectionGroupName, "Enabled", enabledVal) Then
            If enabledVal = False Then
                Return True
            End If
        ElseIf h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "Enabled", "").RoughlyEquals("False") Then
            Return True
        End If

        If h5r.TryReadAttributeScalar(Of Boolean)(HDFWindSpeedGroupName, "Enabled", enabledVal) Then
            If enabledVal = False Then
                Return True
            End If
        ElseIf h5r.TryReadStringAttributeScalar(HDFWindSpeedGroupName, "Enabled", "").RoughlyEquals("False") Then
            Return True
        End If

        ' These pairing checks come after the Enabled checks, so a lone speed or direction group
        ' that is disabled is ignored without an error.
        If hasDir = False Then
            prog.ReportError("Wind layer has a speed dataset without a direction dataset, could not use.")
            Return False
        End If

        If hasSpd = False Then
            prog.ReportError("Wind layer has a direction dataset without a speed dataset, could not use.")
            Return False
        End If

        If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Wind data detected, parsing...")

        ' When results exist and the plan has been run, the result layer is returned at once, so
        ' the Ratio attribute below is neither read nor applied to it.
        If hasResults Then
            lyr = New ResultWindLayer(res)
            Return True
        End If

        ' NaN serves as the "attribute absent" default and is replaced by 1, meaning no
        ' magnification.
        Dim Ratio As Single = h5r.TryReadSingleAttributeScalar(HDFWindSpeedGroupName, "Ratio", Single.NaN)
        If Single.IsNaN(Ratio) Then
            Ratio = 1
        End If

        If Ratio <> 1 Then
            prog.ReportMessage("Wind Speed being magnified by a factor of " & Ratio.ToString)
        End If

        Dim directionMode As MeteorologyMode = MetParser.ParseMeteorologyMode(h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "Mode", ""))
        Dim speedMode As MeteorologyMode = MetParser.ParseMeteorologyMode(h5r.TryReadStringAttributeScalar(HDFWindSpeedGroupName, "Mode", ""))

        ' Direction and speed must use the same mode, because a single branch below builds the
        ' layer from both groups.
        If directionMode <> speedMode Then
            prog.ReportError("Wind and direction were specified with different modes, which is not supported at this time.")
            Return False
        End If

        Select Case directionMode

          Case MeteorologyMode.Constant
                Dim directionFloat, speedFloat As Single
                Dim speedDataset As String = "", directionDataset As String = ""
                ' All four attributes are required; the short-circuit OrElse stops at the first
                ' missing one. The units string is read into speedDataset, and directionDataset
                ' receives the direction units, which are not used afterwards.
                If h5r.TryReadAttributeScalar(HDFWindSpeedGroupName, "Constant Value", speedFloat) = False OrElse _
                   h5r.TryReadAttributeScalar(HDFWindDirectionGroupName, "Constant Value", directionFloat) = False OrElse _
                   h5r.TryReadAttributeScalar(HDFWindSpeedGroupName, "Constant Units", speedDataset) = False OrElse _
                   h5r.TryReadAttributeScalar(HDFWindDirectionGroupName, "Constant Units", directionDataset) = False Then
                    prog.ReportError("Wind layer with mode ""Constant"" requires the attributes " & "Constant Value".InDoubleQuotes & " and " & "Constant Units".InDoubleQuotes & ", which are missing.")
                    Return False
                End If

                ' An unparseable unit string only triggers a warning, and the speed value is then
                ' used as read. Otherwise the speed is scaled by the size of one source unit
                ' expressed in the project's wind-speed units.
                Dim windUnits As Utility.Units.WindSpeed = Utility.Units.WindSpeed.TryParse(speedDataset)
                If windUnits Is Nothing Then
                    prog.ReportWarning("Wind layer could not parse unit string " & speedDataset.InDoubleQuotes & ". Length/Second will be assumed based on project USC/SI settings.")
                Else
                    If windUnits.Equals(SharedData.WindSpeedUnits) = False Then
                        speedFloat *= CSng(windUnits.ConvertTo(SharedData.WindSpeedUnits, 1))
                    End If
                End If

                Dim vx, vy As Single
                ' A -9999 speed or direction here yields a constant layer with -9999 components.
                ConvertToVxVy(speedFloat, directionFloat, vx, vy)
                lyr = New ConstantWindLayer("Constant Wind Layer", vx, vy)


          Case MeteorologyMode.Gridded
                If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind data detected")

                ' The direction group's projection override takes precedence; the speed group's is
                ' used only when the direction value is empty.
                Dim dirProjectionOverride As String = h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "Projection Override", "")
                Dim spdProjectionOverride As String = h5r.TryReadStringAttributeScalar(HDFWindSpeedGroupName, "Projection Override", "")
                Dim projectionOverride As String = dirProjectionOverride
                If String.IsNullOrEmpty(projectionOverride) Then projectionOverride = spdProjectionOverride
                Dim windOverrideProjection As ESRIProjection = Nothing
                ' The override must name an existing file. A missing file or a failed load is
                ' reported as an error, but neither stops the parse at this point.
                If String.IsNullOrEmpty(projectionOverride) = False Then
                    If File.Exists(projectionOverride) Then
                        Try
                            windOverrideProjection = New ESRIProjection(projectionOverride)
                            prog.ReportMessage("Override projection for Wind layer detected, using " & projectionOverride)
                        Catch ex As Exception
                            windOverrideProjection = Nothing
                            prog.ReportError("Override projection for Wind layer detected, but had an error: " & projectionOverride & ", " & ex.Message)
                        End Try
                    Else

                        prog.ReportError("Override projection for Wind layer detected, but file does not exist: " & projectionOverride)

                    End If
                End If

                Dim src1 As MeteorologyGriddedSource = MetParser.ParseMeteorologyGriddedSource(h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "Source", ""))
                Dim src2 As MeteorologyGriddedSource = MetParser.ParseMeteorologyGriddedSource(h5r.TryReadStringAttributeScalar(HDFWindSpeedGroupName, "Source", ""))
                ' Like the mode, the gridded source must match between the two groups.
                If src1 <> src2 Then
                    prog.ReportError("Wind and direction were specified with different source file(s), which is not supported at this time.")
                    Return False
                End If

                Select Case src1
                  Case MeteorologyGriddedSource.DSS
                        Dim dssFilename As String = h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "DSS Filename", "")
                        ' The stored DSS filename is resolved relative to the RasMap file before
                        ' the existence check.
                        dssFilename = Utilities.Path.MakeAbsolute(dssFilename, SharedData.RasMapFilename)
                        If File.Exists(dssFilename) = False Then
                            prog.ReportError("Wind filename " & dssFilename.InDoubleQuotes & " not found.")
                            Return False
                        End If

                        Dim path As String = h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "DSS Pathname", "")
                        If String.IsNullOrEmpty(path) Then
                            prog.ReportError("Wind pathname attribute is missing.")
                            Return False
                        End If

                        ' The file and pathname checks run first, so those problems are reported
                        ' before this message.
                        prog.ReportError("DSS Wind files not yet supported")
                        Return False

                  Case Else
                        If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Using imported Wind data.")

                        prog.ReportError("Code removed")
                        Return False

                End Select


          Case MeteorologyMode.Point

                prog.ReportError("Point wind field not currently supported.")
                Return False
          Case Else
                prog.ReportError("Could not parse the WindMode data - exiting...")
                Return False
        End Select

        ' Only the Constant branch reaches this point without returning, so lyr has been assigned
        ' by the time Ratio is copied onto it.
        lyr.Ratio = Ratio
        Return True

    End Function

    Public Function RasterizeSaveData(hdfFilename As String, windFolder As String, res As RASResults, Optional prog As Utility.Progress.ProgressReporter = Nothing) As Boolean Implements IWindLayer.RasterizeSaveData
        ' Substitutes a no-op reporter so the report call below needs no null check.
        If prog Is Nothing Then prog = Utility.Progress.ProgressReporter.None()

        prog.ReportError("Wind code removed")
        Return False
    End Function

    Public Function ReadNativeRaster(profileIndex As Integer, ByRef vx() As Single, ByRef vy() As Single) As Boolean

        Return False

    End Function
#End Region
#Region "XML, Metadata"

    Protected Overrides Sub XMLLoadMetadata(xmlLayer As System.Xml.XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        'Our settings
        Dim xMeta As XmlNode = xmlLayer.SelectSingleNode("Metadata")
        If xMeta IsNot Nothing Then
            ' A missing BandIndex attribute loads as -1, which reads as no profile. Without a
            ' Metadata node, the current index keeps its existing value.
            _currentBandIndex = Utilities.XML.IntegerAttribute(xMeta, "BandIndex", -1)
        End If
    End Sub

    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlLayer As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)
        'Save our own settings
        Dim xMeta As XmlElement = CType(doc.CreateElement("Metadata"), XmlElement)
        xmlLayer.AppendChild(xMeta)
        ' Written under the same attribute name that XMLLoadMetadata reads, so the selected index
        ' round-trips through the layer XML.
        xMeta.SetAttribute("BandIndex", _currentBandIndex.ToString)
    End Sub

    ''' <summary>
    ''' Selects the first profile whose name matches under RoughlyEquals. If nothing matches, or no
    ''' profile list exists, the current index stays unchanged.
    ''' </summary>
    Public Sub TrySetProfile(profile As String) Implements IVelocityLayer.TrySetProfile
        If _profiles Is Nothing Then Exit Sub
        For i = 0 To _profiles.Count - 1
            If profile.RoughlyEquals(_profiles(i)) Then
                CurrentProfileIndex = i
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' IsMinProfile and IsMaxProfile always report False, and these two methods leave the current
    ''' index as it is.
    ''' </summary>
    Public Sub SetToMaxProfile() Implements IVelocityLayer.SetToMaxProfile
    End Sub

    Public Sub SetToMinProfile() Implements IVelocityLayer.SetToMinProfile
    End Sub
#End Region



    Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IWindLayer.AlertTimeWindowChanged
        'no-op
    End Sub
End Class
