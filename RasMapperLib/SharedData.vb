' Holds process-wide state for the mapping library as shared members. This covers the unit system
' and river-station units, display precision, editor tolerances, the project map file and its
' spatial reference, and the render-mode switches. It also holds caches of per-mesh spatial
' indexes, cell areas and per-results map collections. The shared constructor attempts GDAL setup
' before any member is used, and ResetParameters or ClearAllCaches return the caches and SRS to an
' empty state. Most unit labels and factors are derived from Units on each read, so changing Units
' changes them together. The XMLSave_ and XMLLoad_ pairs move settings into and out of XML, and
' each load keeps or defaults values that are missing or out of range.
Imports System.IO
Imports System.Xml
Imports Geospatial.GDALAssist
Imports H5Assist
Imports H5Assist.Caching.VB
Imports Utility.Extensions


Public Class SharedData
    ''' <summary>
    ''' Comparison tolerances for the two floating types; the Single one is much wider because a
    ''' Single carries only about seven significant digits.
    ''' </summary>
    Public Const EpsilonDouble As Double = 10 ^ -15
    Public Const EpsilonSingle As Single = 10 ^ -6

    ' Formatting of datetimes
    Public Const TimeFormatMin As String = "ddMMMyyyy HH:mm"
    Public Const TimeFormatSec As String = "ddMMMyyyy HH:mm:ss"
    Public Const TimeFormatMS As String = "ddMMMyyyy HH:mm:ss.fff"

    ''' <summary>
    ''' Gravitational acceleration per unit system; the Gravity property picks one of these from
    ''' Units on every read.
    ''' </summary>
    Public Const GravityUSC As Single = 32.174
    Public Const GravitySI As Single = 9.80665

    ''' <summary>
    ''' Decimals used for output values. GetOutputDecimalPlacesStringFormat maps 0 to 5 to a
    ''' pattern, and XMLLoad_GlobalGeneralSettings accepts any non-negative stored value.
    ''' </summary>
    Public Shared OutputDecimalPlaces As Int32 = 2

    ''' <summary>
    ''' Editor hit-test tolerances, saved and loaded by the EditorSettings XML pair, which ignores
    ''' stored values that are not positive.
    ''' </summary>
    Public Shared NearPointTolerance As Int32 = 5
    Public Shared NearSegmentTolerance As Int32 = 15

    ''' <summary>
    ''' Until a value is first assigned, reading this derives the station units from Units: Feet for
    ''' US Customary and Meters for SI. The derived value is stored through the setter, so it sticks
    ''' even if Units changes later. A Units value outside the two enum members throws
    ''' NotImplementedException.
    ''' </summary>
    Public Shared Property UnitsRiverStation() As EnumRSUnits
        Get
            If (_unitsRiverStationNeedsValue) Then
                If (Units = EnumUnits.USCustomary) Then
                    AssignUnitsRiverStation(EnumRSUnits.Feet)
                ElseIf (Units = EnumUnits.SIUnits) Then
                    AssignUnitsRiverStation(EnumRSUnits.Meters)
                Else
                    Throw New NotImplementedException()
                End If
            End If
            Return _unitsRiverStation
        End Get
        Set(value As EnumRSUnits)
            ' Clearing the flag here means both an explicit assignment and the lazy default stop
            ' any further derivation.
            _unitsRiverStationNeedsValue = False
            _unitsRiverStation = value
        End Set
    End Property

    ''' <summary>
    ''' Routes the lazy default through the property setter so the needs-value flag is cleared in
    ''' one place only.
    ''' </summary>
    Private Shared Sub AssignUnitsRiverStation(ByVal units As EnumRSUnits)
        UnitsRiverStation = units
    End Sub

    ''' <summary>
    ''' The Feet initializer is never returned before the getter's first-read derivation runs,
    ''' because the flag below starts True.
    ''' </summary>
    Private Shared _unitsRiverStation As EnumRSUnits = EnumRSUnits.Feet
    Private Shared _unitsRiverStationNeedsValue As Boolean = True

    ''' <summary>
    ''' Decimals for river stations, horizontal and vertical values. All three are saved in
    ''' ProjectSettings, and a load that finds horizontal or vertical missing resets them to these
    ''' initial 1 and 2.
    ''' </summary>
    Public Shared RiverStationDecimalPlaces As Int32 = 0
    Public Shared HorizontalDecimalPlaces As Int32 = 1
    Public Shared VerticalDecimalPlaces As Int32 = 2
    Public Shared DebugMode As Boolean = False
    Public Shared HWNDRas As Integer
    Public Shared RasMapper64PID As Integer
    Public Shared RasMapper64GUID As String


    ''' <summary>
    ''' When debugging is enabled, ditches to be created on terrain editing
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared DebugEditingTools As Boolean = False

    Public Shared Allow64BitHijack As Boolean = True
    Public Shared StandAloneMode As Boolean = True
    Public Shared ListenForSourceFileChanges As Boolean = True
    Public Shared IsTestingUtility As Boolean = False

    Const WM_SETTEXT As Integer = 12
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hWnd As Int32, ByVal wMsg As Int32, ByVal wParam As Int32, ByVal lParam As String) As Int32

    Public Shared ZTrashValue As Int32 = 0
    ''' <summary>
    ''' Marks a map value that is not defined (the terrain's no-data value).
    ''' </summary>
    Public Const NullValue As Single = InterpolatedLayer.NoData

    ''' <summary>
    ''' Reflects the bitness of the running process, not of the operating system, so a 32-bit
    ''' process on a 64-bit system reports x86.
    ''' </summary>
    Public Shared ReadOnly Property ArchitectureString() As String
        Get
            If Environment.Is64BitProcess Then Return "x64" Else Return "x86"
        End Get
    End Property

    Public Shared ReadOnly Property GDALResampleNames() As String()
        Get
            Return GDALSetup.ResamplingMethodNames
        End Get
    End Property

    ''' <summary>
    ''' One CacheCollection per results object, created on first request and kept until cleared.
    ''' Access to this dictionary takes no lock, unlike the mesh caches further down.
    ''' </summary>
    Private Shared _mapCache As New Dictionary(Of RASResults, CacheCollection)
    ''' <summary>
    ''' Caches by the map's underlying results, so every map built on one results object shares a
    ''' single collection.
    ''' </summary>
    Public Shared Function GetMapCache(ByVal map As RASResultsMap) As CacheCollection
        Return GetMapCache(map.Results)
    End Function

    ''' <summary>
    ''' Returns the collection registered for the results, or creates and registers an empty one on
    ''' first use. On a hit the collection runs VerifyFileDate before it is returned; a newly
    ''' created collection skips that call.
    ''' </summary>
    Public Shared Function GetMapCache(ByVal [res] As RASResults) As CacheCollection
        Dim mapSpecificCache As CacheCollection = Nothing

        If Not _mapCache.TryGetValue(res, mapSpecificCache) Then
            mapSpecificCache = New CacheCollection()
            _mapCache.Add(res, mapSpecificCache)
        Else
            mapSpecificCache.VerifyFileDate()
        End If

        Return mapSpecificCache
    End Function

    ''' <summary>
    ''' Empties each collection before dropping the dictionary entries, so code still holding a
    ''' collection obtained earlier also sees it emptied.
    ''' </summary>
    Public Shared Sub ClearMapCaches()
        For Each key In _mapCache.Keys
            _mapCache(key).Clear()
        Next

        _mapCache.Clear()
    End Sub

    Public Shared Sub ClearMapCache(ByVal map As RASResultsMap)
        ClearMapCache(map.Results)
    End Sub

    ''' <summary>
    ''' Empties and forgets the collection for one results object, ignoring a results object that
    ''' has no entry. The next GetMapCache call for it builds a fresh collection.
    ''' </summary>
    Public Shared Sub ClearMapCache(ByVal [res] As RASResults)

        Dim mapSpecificCache As CacheCollection = Nothing

        If _mapCache.TryGetValue(res, mapSpecificCache) Then
            mapSpecificCache.Clear()
            _mapCache.Remove(res)
        End If

    End Sub

    ''' <summary>
    ''' Builds the spatial-reference argument for GDAL commands from SRSFilename. It is empty when
    ''' unset, ESRI::"path" for an existing .prj file, and otherwise the path in double quotes. For
    ''' example, an existing proj.prj yields ESRI::"proj.prj", while a .prj path that is not on disk
    ''' is only quoted.
    ''' </summary>
    Public Shared ReadOnly Property SRS_GDAL_CMS() As String
        Get
            If SRSFilename = "" Then
                Return ""
            End If

            If SRSIsESRI(SRSFilename) Then
                Return $"ESRI::""{SRSFilename}"""
            End If

            Return $"""{SRSFilename}"""
        End Get
    End Property

    ''' <summary>
    ''' Each SRSIs test first requires the file to exist and then compares the lowered extension, so
    ''' PROJ.PRJ counts as ESRI. A missing file is never classified, whatever its extension.
    ''' </summary>
    Private Shared Function SRSIsESRI(ByVal filename As String) As Boolean

        If Not IO.File.Exists(filename) Then Return False

        Dim ext As String = Path.GetExtension(filename).ToLower()
        If ext = ".prj" Then
            Return True
        End If

        Return False
    End Function

    Private Shared Function SRSIsWKT(ByVal filename As String) As Boolean
        If Not IO.File.Exists(filename) Then Return False

        Dim ext As String = Path.GetExtension(filename).ToLower()
        If ext = ".wkt" Then
            Return True
        End If

        Return False
    End Function

    Private Shared Function SRSIsProj4(ByVal filename As String) As Boolean
        If Not IO.File.Exists(filename) Then Return False

        Dim ext As String = Path.GetExtension(filename).ToLower()
        If ext = ".proj4" Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' An .epsg file is read by SRSProjection as a single integer code.
    ''' </summary>
    Private Shared Function SRSIsEPSG(ByVal filename As String) As Boolean
        If Not IO.File.Exists(filename) Then Return False

        Dim ext As String = Path.GetExtension(filename).ToLower()
        If ext = ".epsg" Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Name of the root HDF attribute holding the file's kind, written by HDFWriteFileType and read
    ''' by HDFReadFileType; the constants after it are kind strings.
    ''' </summary>
    Public Const sFileType As String = "File Type"
    Public Const sGarnemexLandCover As String = "GARNEMEX Land Cover"
    Public Const sGARNEMEXTerrain As String = "GARNEMEX Terrain"
    Public Const sGarnemexRasGeometry As String = "GARNEMEX-RAS Geometry"
    Public Const sGarnemexRasResults As String = "GARNEMEX-RAS Results"
    Public Const sStartEditing As String = "Edit Layer"
    Public Const sStopEditing As String = "Stop Editing"

    ''' <summary>
    ''' Project unit system. The unit labels and factors below, and the lazy river-station default,
    ''' read it on each use rather than caching it.
    ''' </summary>
    Private Shared _units As EnumUnits = EnumUnits.USCustomary

    Public Shared Property Units() As EnumUnits
        Get
            Return _units
        End Get
        Set(ByVal value As EnumUnits)
            _units = value
        End Set
    End Property

    ''' <summary>
    ''' Each Set*RenderingMode method assigns all four render switches together so they form one
    ''' known combination, while the Is* tests check only one or two of them. Horizontal mode is the
    ''' only preset using AsComputed.
    ''' </summary>
    Public Shared Sub SetHorizontalRenderingMode()
        CellRenderMode = CellRenderMethod.AsComputed
        FacepointAdjustmentMode = FacepointAdjustmentMethod.None
        ShallowBehaviorMode = ShallowBehavior.None
        CellStencilMode = CellStencilMethod.JustFacepoints
    End Sub
    ''' <summary>
    ''' True whenever cells render AsComputed, regardless of the other three switches.
    ''' </summary>
    Public Shared Function IsHorizontalRenderingMode() As Boolean
        Return CellRenderMode = CellRenderMethod.AsComputed
    End Function

    Public Shared Sub SetSlopingRenderingMode()
        CellRenderMode = CellRenderMethod.Pretty
        FacepointAdjustmentMode = FacepointAdjustmentMethod.None
        ShallowBehaviorMode = ShallowBehavior.None
        CellStencilMode = CellStencilMethod.JustFacepoints

    End Sub
    ''' <summary>
    ''' Horizontal mode also sets FacepointAdjustment to None, so CellRenderMode is checked as
    ''' well. Only CellRenderMode separates the two.
    ''' </summary>
    Public Shared Function IsSlopingRenderingMode() As Boolean
        Return (CellRenderMode = CellRenderMethod.Pretty AndAlso FacepointAdjustmentMode = FacepointAdjustmentMethod.None)
    End Function

    ''' <summary>
    ''' This combination equals the initial values of the four mode fields, so a fresh process
    ''' starts in hybrid mode.
    ''' </summary>
    Public Shared Sub SetHybridRenderingMode()
        CellRenderMode = CellRenderMethod.Pretty
        FacepointAdjustmentMode = FacepointAdjustmentMethod.DragAverage
        ShallowBehaviorMode = ShallowBehavior.ReduceToHorizontal
        CellStencilMode = CellStencilMethod.WithFaces
    End Sub
    ''' <summary>
    ''' Tests only the facepoint adjustment. A hand-set combination of AsComputed with DragAverage
    ''' therefore reports true here and in IsHorizontalRenderingMode.
    ''' </summary>
    Public Shared Function IsHybridRenderingMode() As Boolean
        Return FacepointAdjustmentMode = FacepointAdjustmentMethod.DragAverage
    End Function

    ''' <summary>
    ''' Points GDALSetup at its binaries and data once per process. Non-Windows systems use the
    ''' installed system GDAL locations. On Windows the GDAL folder beside the executable is tried
    ''' first, then two fixed fallback folders. Any failure, whether a missing folder or an
    ''' exception, is shown in a dialog and written to standard error rather than thrown, so the
    ''' type still finishes initializing.
    ''' </summary>
    Private Shared Sub SetupGDAL()
        'Because GDAL hijacks the search path, this must be called BEFORE anything else

        Try
            ' Guard so repeated calls, or a GDAL already set up elsewhere, do nothing.
            If GDALSetup.IsInitialized = True Then Exit Sub

            GDALSetup.RAS_VERSION_NUMBER = "5.1"
            ' Outside Windows no folder search happens, and setup always ends after this branch.
            If Not OperatingSystem.IsWindows() Then
                ' Elsewhere GDAL is the system one: tools in /usr/bin, data from gdal-data.
                GDALSetup.Initialize("/usr/bin", "/usr/share/gdal", "/usr/lib/gdalplugins", "")
                Exit Sub
            End If
            ' Application.ExecutablePath anchors the search at the folder of the running
            ' executable.
            Dim gdalBaseFolder = Path.GetDirectoryName(Application.ExecutablePath)

            gdalBaseFolder = Path.Combine(gdalBaseFolder, "GDAL") ' Release version

            ' Fallback chain: each later folder is tried only when the earlier one does not exist.
            ' The last choice is kept even if missing, and the existence check below then reports
            ' it.
            If Not Directory.Exists(gdalBaseFolder) Then

                gdalBaseFolder = "C:\Programs\6.x Development\GDAL"
                If Not Directory.Exists(gdalBaseFolder) Then
                    ' Developer machines
                    gdalBaseFolder = "C:\RAS\Source 6.x Development\GDAL"
                End If

            End If

            ' Besides the dialog, the same text goes to standard error so console runs also see
            ' it.
            If IO.Directory.Exists(gdalBaseFolder) Then
                GDALSetup.InitializeMultiplatform(gdalBaseFolder)
            Else
                Dim message = $"Error initializing the GDAL path variables. The 'GDAL' is not a sub folder to {Application.ExecutablePath}"
                MessageBox.Show(message) ' This may not be the best time to show a modal dialog.
                Utilities.General.ConsoleWriteLineToStdErr(message)
            End If

        Catch ex As Exception
            Dim message = "Error initializing the GDAL path variables. Please check GARNEMEX-RAS installation." & vbCr & vbCr & ex.Message & vbCr & vbCr & ex.StackTrace
            MessageBox.Show(message) ' This may not be the best time to show a modal dialog.
            Utilities.General.ConsoleWriteLineToStdErr(message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs before the first use of any shared member, so GDAL setup happens as early as possible,
    ''' but only when ShortCircuit.AllowGDALInitialization allows it.
    ''' </summary>
    Shared Sub New()
        If ShortCircuit.AllowGDALInitialization = True Then SetupGDAL()
    End Sub

    ''' <summary>
    ''' Returns project-level state to empty by forgetting remembered folders, dropping every map
    ''' and mesh cache, and clearing the SRS and WGS84 flag. Unit settings, precision and render
    ''' modes are left as they are.
    ''' </summary>
    Public Shared Sub ResetParameters()
        _savedFolders.Clear()
        ClearAllCaches()
        SRSFilename = ""
        ToWGS84 = False
    End Sub

    ''' <summary>
    ''' Attached map window. When it is Nothing the library runs headless and messages go to the
    ''' console.
    ''' </summary>
    Public Shared RasMapper As RASMapper = Nothing
    Public Shared RasMapperIsLoading As Boolean = False
    Private Shared _rasMapFilename As String = ""
    Private Shared _rasMapDoc As XmlDocument = Nothing

    ''' <summary>
    ''' Clipboard of copied features and their rows. CopiedFromDataRows holds weak references, so
    ''' the source rows can still be garbage collected.
    ''' </summary>
    Public Shared CopiedFeatures As New List(Of Feature)
    Public Shared CopiedFeaturesDataRows As New List(Of DataRow)
    Public Shared CopiedFromDataRows As New List(Of WeakReference(Of DataRow))
    Public Shared CopiedFeatureLayer As FeatureLayer
    ''' <summary>
    ''' Point limits for XS and LS lines. XMLLoad_ProjectSettings restores these same defaults when
    ''' a stored value is missing or below 3.
    ''' </summary>
    Public Shared MaxNumberOfPointsOnXS As Integer = 450
    Public Shared MaxNumberOfPointsOnLS As Integer = 1000

    ''' <summary>
    ''' Headless means no RasMapper is attached; ReportMessage uses the same test to choose the
    ''' console.
    ''' </summary>
    Public Shared Function IsHeadless() As Boolean
        If (RasMapper Is Nothing) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Touching any shared member first runs the shared constructor, so calling this guarantees the
    ''' GDAL setup attempt has already happened. The assignment is only the access that forces it.
    ''' </summary>
    Public Shared Sub EnsureLoadGDAL()
        ZTrashValue = 1
    End Sub

    ''' <summary>
    ''' The setter reloads the document only when the new name differs ignoring case, so reassigning
    ''' the same path does not reread the file; RefreshXMLDoc forces a reload. A Nothing value
    ''' throws, because ToLowerInvariant is called on it.
    ''' </summary>
    Public Shared Property RasMapFilename() As String
        Get
            Return _rasMapFilename
        End Get
        Set(ByVal value As String)
            If Not _rasMapFilename.ToLowerInvariant() = value.ToLowerInvariant Then
                RefreshXMLDoc(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the name even when the file is missing or unreadable. In both cases RasMapDoc becomes
    ''' Nothing, and a load exception is swallowed rather than reported.
    ''' </summary>
    Public Shared Sub RefreshXMLDoc(ByVal rasmapFilename As String)
        _rasMapFilename = rasmapFilename
        If File.Exists(_rasMapFilename) Then
            _rasMapDoc = New XmlDocument
            Try
                _rasMapDoc.Load(_rasMapFilename)
            Catch ex As Exception
                _rasMapDoc = Nothing
            End Try
        Else
            _rasMapDoc = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Appends .backup to the whole name, so a.rasmap becomes a.rasmap.backup.
    ''' </summary>
    Public Shared ReadOnly Property BackupRasMapFilename() As String
        Get
            Return _rasMapFilename & ".backup"
        End Get
    End Property

    Public Shared ReadOnly Property RasMapFolder() As String
        Get
            Return Path.GetDirectoryName(RasMapFilename)
        End Get
    End Property

    Public Shared ReadOnly Property RasMapDoc() As XmlDocument
        Get
            Return _rasMapDoc
        End Get
    End Property

    ''' <summary>
    ''' Splits the text on carriage returns and sends each piece separately. Pieces go to the
    ''' RasMapper status list when one is attached, otherwise to standard error for errors or to
    ''' standard output. The timestamp is prefixed once, so only the first piece carries it.
    ''' replacePreviousIfPossible matters only on the RasMapper route, and isError only on the
    ''' console route.
    ''' </summary>
    Public Shared Sub ReportMessage(ByVal text As String, Optional ByVal replacePreviousIfPossible As Boolean = False, Optional ByVal isError As Boolean = False, Optional ByVal includeTimestamp As Boolean = False)
        If includeTimestamp Then text = DateTime.Now.ToString("HH:mm:ss") & " " & text
        For Each txt In text.Split(ControlChars.Cr)
            If RasMapper IsNot Nothing Then
                RasMapper.StatusMessageAdd(txt, replacePreviousIfPossible)
            ElseIf isError Then    ' This adds extra control characters for RasMapper output.
                Utilities.General.ConsoleWriteLineToStdErr(txt)
            Else
                Console.WriteLine(txt)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates and returns a Action(Of Integer) that writes message to ReportMessage
    ''' </summary>
    ''' <param name="text">The text to report to ReportMessage</param>
    ''' <returns>Action(Of Integer)</returns>
    ''' <remarks></remarks>
    Public Shared Function GetProgressReporter(ByVal text As String) As Action(Of Integer)
        ' The closure captures text and right-aligns the percentage in three characters, so
        ' "Loading " with 7 gives "Loading [   7%]". Each call asks to replace the previous status
        ' line, so repeated progress overwrites itself.
        Return Sub(val As Integer)
                   ReportMessage($"{text}[ {val, 3}%]", True)
               End Sub
    End Function

    Public Shared Sub RASMapperZoom(Of T As IExtent)(ByVal iExt As T, Optional ByVal ratio As Integer = 1)
    End Sub

    Public Shared Sub RASMapperZoom(Of T As IExtent)(ByVal iExts As List(Of T), Optional ByVal ratio As Integer = 1)
    End Sub

    Public Shared Sub RASMapperReplot(Optional ByVal desiredExt As Extent = Nothing)
    End Sub

    ''' <summary>
    ''' Returns a path under RasMapFolder, optionally in a subfolder, that does not yet exist. A
    ''' leading dot on ext is dropped, so ".tif" and "tif" behave alike. If basename.ext is taken,
    ''' the counters 1, 2, 3 and so on are passed through InParentheses and appended to basename
    ''' until a free name is found. The loop has no upper bound, and the file itself is not created
    ''' here.
    ''' </summary>
    Public Shared Function GetUniqueFilename(ByVal basename As String, ByVal ext As String, Optional ByVal rootFolderBeneathRM As String = "") As String
        If ext.StartsWith(".") Then
            ext = ext.Substring(1)
        End If

        Dim filename As String = basename & "." & ext
        Dim folder As String = Path.Combine(RasMapFolder, rootFolderBeneathRM)
        Dim fullPath As String = Path.Combine(folder, filename)
        If Not File.Exists(fullPath) Then Return fullPath

        Dim counter As Integer = 1
        Do
            filename = basename & counter.ToString().InParentheses() & "." & ext
            fullPath = Path.Combine(folder, filename)
            If Not File.Exists(fullPath) Then Return fullPath
            counter += 1
        Loop
    End Function

    ''' <summary>
    ''' Chooses the shortest form that loses nothing: milliseconds when present and allowed, else
    ''' seconds, else hours and minutes, else the date alone. For 14:30:00.000 the result ends in
    ''' 1430, and exact midnight prints only the date. With allowMS False, 14:30:00.250 falls
    ''' through to the minute form and the milliseconds are dropped.
    ''' </summary>
    Public Shared Function AppropriateDatetimeString(ByVal dt As Date, Optional ByVal allowMS As Boolean = True) As String
        If allowMS AndAlso dt.Millisecond <> 0 Then
            Return dt.ToString("ddMMMyyyy HHmm:ss.fff")
        ElseIf dt.Second <> 0 Then
            Return dt.ToString("ddMMMyyyy HHmm:ss")
        ElseIf dt.Hour <> 0 OrElse dt.Minute <> 0 Then
            Return dt.ToString("ddMMMyyyy HHmm")
        Else
            Return dt.ToString("ddMMMyyyy")
        End If
    End Function

    ''' <summary>
    ''' Maps OutputDecimalPlaces 0 to 5 to a fixed-point pattern. Any other value, such as 7 loaded
    ''' from XML, falls back to three decimals.
    ''' </summary>
    Public Shared Function GetOutputDecimalPlacesStringFormat() As String
        Dim fmt As String = "0.000"
        Select Case OutputDecimalPlaces
            Case 0
                fmt = "0"
            Case 1
                fmt = "0.0"
            Case 2
                fmt = "0.00"
            Case 3
                fmt = "0.000"
            Case 4
                fmt = "0.0000"
            Case 5
                fmt = "0.00000"
        End Select
        Return fmt
    End Function

    Public Enum EnumUnits
        USCustomary
        SIUnits
    End Enum

    Public Enum EnumRSUnits
        Feet
        Miles
        Meters
        Kilometers
    End Enum

    ''' <summary>
    ''' Display names for station units. RSUnitsFromString and RSUnitsToString scan this table
    ''' linearly, and these strings are what the project XML stores.
    ''' </summary>
    Public Shared ReadOnly RSUnitDictionary As Dictionary(Of EnumRSUnits, String) = New Dictionary(Of EnumRSUnits, String) From {
            {EnumRSUnits.Feet, "Feet"},
            {EnumRSUnits.Miles, "Miles"},
            {EnumRSUnits.Meters, "Meters"},
            {EnumRSUnits.Kilometers, "Kilometers"}
        }

    ''' <summary>
    ''' Matches the display name exactly and case-sensitively, so "feet" is rejected. An unknown
    ''' name throws NotSupportedException.
    ''' </summary>
    Public Shared Function RSUnitsFromString(ByVal s As String) As EnumRSUnits
        For Each kvp In RSUnitDictionary
            If kvp.Value = s Then Return kvp.Key
        Next
        Throw New NotSupportedException($"'{s}' not found.")
    End Function

    ''' <summary>
    ''' Any failure, including an unknown or empty name, falls back to the base unit of the current
    ''' Units. Loading therefore always leaves a definite station unit and ends the lazy default.
    ''' </summary>
    Public Shared Sub TrySetRSUnitsFromString(ByVal s As String)
        Try
            UnitsRiverStation = RSUnitsFromString(s)
        Catch ex As Exception
            UnitsRiverStation = BasicRSUnitEquivalent(Units)
        End Try

    End Sub

    Public Shared Function RSUnitsToString(ByVal rsEnum As EnumRSUnits) As String
        For Each kvp In RSUnitDictionary
            If kvp.Key = rsEnum Then Return kvp.Value
        Next
        Throw New NotSupportedException(rsEnum.ToString)
    End Function

    ''' <summary>
    ''' Maps a unit system to its base station unit; a value outside the two members throws.
    ''' </summary>
    Public Shared Function BasicRSUnitEquivalent(ByVal unitSystem As EnumUnits) As EnumRSUnits
        If unitSystem = EnumUnits.SIUnits Then Return EnumRSUnits.Meters
        If unitSystem = EnumUnits.USCustomary Then Return EnumRSUnits.Feet
        Throw New NotSupportedException("Bad unit system value")
    End Function

    ''' <summary>
    ''' Uses the current Units and UnitsRiverStation; reading UnitsRiverStation here may fix its
    ''' lazy default as a side effect.
    ''' </summary>
    Public Shared Function RSConversionFactor() As Double
        Return RSConversionFactor(Units, UnitsRiverStation)
    End Function

    ''' <summary>
    ''' Returns the multiplier that turns a length in the system's base unit into station units. For
    ''' SI with Feet the factor is 1 / MetersPerFoot, so MetersPerFoot meters become 1 foot. For US
    ''' Customary with Miles, FeetPerMile feet become 1 mile. A station unit equal to the base unit,
    ''' or an unknown system, gives 1.
    ''' </summary>
    Public Shared Function RSConversionFactor(ByVal un As EnumUnits, ByVal rsUn As EnumRSUnits) As Double
        If un = EnumUnits.SIUnits Then
            If rsUn = EnumRSUnits.Feet Then Return 1 / Utility.Constants.MetersPerFoot
            If rsUn = EnumRSUnits.Miles Then Return 1 / Utility.Constants.MetersPerMile
            If rsUn = EnumRSUnits.Kilometers Then Return 1 / Utility.Constants.MetersPerKilometer
            Return 1
        End If
        If un = EnumUnits.USCustomary Then
            If rsUn = EnumRSUnits.Meters Then Return Utility.Constants.MetersPerFoot
            If rsUn = EnumRSUnits.Miles Then Return 1 / Utility.Constants.FeetPerMile
            If rsUn = EnumRSUnits.Kilometers Then Return Utility.Constants.MetersPerFoot / Utility.Constants.MetersPerKilometer
            Return 1
        End If
        Return 1

    End Function

    ''' <summary>
    ''' Any string that RoughlyEquals does not match to sSIUnits, including an empty one, selects US
    ''' Customary. River-station units are left untouched.
    ''' </summary>
    Public Shared Sub SetUnitsSystem(ByVal s As String)
        If s.RoughlyEquals(sSIUnits) Then
            Units = EnumUnits.SIUnits
        Else
            Units = EnumUnits.USCustomary
        End If
    End Sub

    Public Shared Sub SetUnitsSystem(ByVal unit As EnumUnits)
        Units = unit
    End Sub

    Public Shared Function UnitsSystem() As String
        Return GetUnitSystemName(Units)
    End Function

    ''' <summary>
    ''' Only SIUnits yields the SI name; every other value reads as US Customary.
    ''' </summary>
    Public Shared Function GetUnitSystemName(ByVal eunits As EnumUnits) As String
        If eunits = EnumUnits.SIUnits Then
            Return sSIUnits
        End If
        Return sUSCustomaryUnits
    End Function

    ''' <summary>
    ''' Names written and compared by the unit-system methods. They are mutable shared fields, so
    ''' changing one changes what SetUnitsSystem accepts.
    ''' </summary>
    Public Shared sSIUnits As String = "SI Units"
    Public Shared sUSCustomaryUnits As String = "US Customary"

    ' Shortcuts for common units

    Public Shared ReadOnly Property Gravity() As Single
        Get
            ' Anything other than SI falls back to the US value.
            If Units = EnumUnits.SIUnits Then
                Return GravitySI
            End If
            ' Otherwise
            Return GravityUSC
        End Get
    End Property

    ''' <summary>
    ''' Each unit property below reads Units on every call and falls back to the US Customary value
    ''' for anything outside the two members.
    ''' </summary>
    Public Shared ReadOnly Property LengthUnits() As String
        Get
            If Units = EnumUnits.USCustomary Then
                Return "feet"
            End If

            ' Otherwise
            If Units = EnumUnits.SIUnits Then
                Return "meters"
            End If

            ' Otherwise
            Return "feet"
        End Get
    End Property

    Public Shared ReadOnly Property ShortLengthUnits() As String
        Get
            If Units = EnumUnits.USCustomary Then
                Return "ft"
            End If
            If Units = EnumUnits.SIUnits Then
                Return "m"
            End If
            ' Otherwise
            Return "ft"
        End Get
    End Property

    Public Shared ReadOnly Property DefaultLengthUnits() As Utility.Units.Length
        Get
            If Units = EnumUnits.USCustomary Then
                Return Utility.Units.Length.Feet
            End If
            If Units = EnumUnits.SIUnits Then
                Return Utility.Units.Length.Meters
            End If
            ' Otherwise
            Return Utility.Units.Length.Feet
        End Get
    End Property


    ''' <summary>
    ''' Small lengths and precipitation use inches or millimeters rather than the base length unit.
    ''' </summary>
    Public Shared ReadOnly Property SmallLengthUnits() As String
        Get
            If Units = EnumUnits.USCustomary Then
                Return "in"
            End If
            If Units = EnumUnits.SIUnits Then
                Return "mm"
            End If
            ' Otherwise
            Return "in"
        End Get
    End Property

    Public Shared ReadOnly Property PrecipLengthUnits() As Utility.Units.Length
        Get
            If Units = EnumUnits.USCustomary Then
                Return Utility.Units.Length.Inches
            End If
            If Units = EnumUnits.SIUnits Then
                Return Utility.Units.Length.Millimeters
            End If
            ' Otherwise
            Return Utility.Units.Length.Inches
        End Get
    End Property

    Public Shared ReadOnly Property PrecipRateUnits() As Utility.Units.PeriodAveragePrecipitation
        Get
            If Units = EnumUnits.USCustomary Then
                Return Utility.Units.PeriodAveragePrecipitation.InchesPerHour
            End If
            If Units = EnumUnits.SIUnits Then
                Return Utility.Units.PeriodAveragePrecipitation.MillimeterPerHour
            End If
            ' Otherwise
            Return Utility.Units.PeriodAveragePrecipitation.InchesPerHour
        End Get
    End Property

    Public Shared ReadOnly Property PrecipPeriodCumulativeUnits() As Utility.Units.PeriodCumulativePrecipitation
        Get
            If Units = EnumUnits.USCustomary Then
                Return Utility.Units.PeriodCumulativePrecipitation.Inches
            End If
            If Units = EnumUnits.SIUnits Then
                Return Utility.Units.PeriodCumulativePrecipitation.Millimeters
            End If
            ' Otherwise
            Return Utility.Units.PeriodCumulativePrecipitation.Inches
        End Get
    End Property

    Public Shared ReadOnly Property WindSpeedUnits() As Utility.Units.WindSpeed
        Get
            If Units = EnumUnits.USCustomary Then
                Return Utility.Units.WindSpeed.FeetPerSecond
            End If
            If Units = EnumUnits.SIUnits Then
                Return Utility.Units.WindSpeed.MetersPerSecond
            End If
            ' Otherwise
            Return Utility.Units.WindSpeed.FeetPerSecond
        End Get
    End Property


    ''' <summary>
    ''' Appends the Unicode superscript two to the short length unit, giving ft² or m².
    ''' ShortVolumeUnits does the same with superscript three.
    ''' </summary>
    Public Shared ReadOnly Property ShortAreaUnits() As String
        Get
            Return $"{ShortLengthUnits}" + ChrW(178)
        End Get
    End Property


    Public Shared ReadOnly Property ShortVolumeUnits() As String
        Get
            Return $"{ShortLengthUnits}" + ChrW(179)
        End Get
    End Property

    ''' <summary>
    ''' Used for storage/discharge volumes. Not just negating conversion.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property ShortVolumeUnits_SA() As String
        Get
            ' Bulk volume label: acre-feet for US Customary, thousands of cubic meters for SI, and
            ' acre-feet for any other value.
            If Units = EnumUnits.USCustomary Then
                Return "ac-ft"
            End If
            If Units = EnumUnits.SIUnits Then
                Return "1000 m" + ChrW(179)
            End If
            ' Otherwise
            Return "ac-ft"
        End Get
    End Property
    ''' <summary>
    ''' Unlike the other unit properties, the fallback here is the SI label, so only US Customary
    ''' yields CFS.
    ''' </summary>
    Public Shared ReadOnly Property FlowUnits() As String
        Get
            If Units = EnumUnits.USCustomary Then
                Return "CFS"
            End If
            ' Otherwise
            Return "CMS"
        End Get
    End Property
    Public Shared ReadOnly Property VelocityUnits() As String
        Get
            If Units = EnumUnits.USCustomary Then
                Return "feet/sec"
            End If
            If Units = EnumUnits.SIUnits Then
                Return "meters/sec"
            End If
            ' Otherwise
            Return "feet/sec"
        End Get
    End Property
    Public Shared ReadOnly Property ShortVelocityUnits() As String
        Get
            If Units = EnumUnits.USCustomary Then
                Return "ft/s"
            End If
            If Units = EnumUnits.SIUnits Then
                Return "m/s"
            End If
            ' Otherwise
            Return "ft/s"
        End Get
    End Property

    ''' <summary>
    ''' SI shear is labelled with the full word pascal rather than a symbol.
    ''' </summary>
    Public Shared ReadOnly Property ShearUnits() As String
        Get
            If Units = EnumUnits.USCustomary Then
                Return "lbs/sq ft"
            End If
            If Units = EnumUnits.SIUnits Then
                Return "pascal"
            End If
            ' Otherwise
            Return "lbs/sq ft"
        End Get
    End Property

    ''' <summary>
    ''' Path of the project's spatial-reference file. Its extension, .prj, .wkt, .proj4 or .epsg,
    ''' decides how SRSProjection and SRS_GDAL_CMS interpret it.
    ''' </summary>
    Public Shared SRSFilename As String = ""

    ''' <summary>
    ''' Cache key for SRSProjection: the file and write time that the cached projection was built
    ''' from.
    ''' </summary>
    Private Shared _projectionFilename As String = ""
    Private Shared _projection As Projection = Nothing
    Private Shared _projectionFileDate As Date

    ''' <summary>
    ''' Rebuilds the cached projection when there is none, when SRSFilename changed, when the cached
    ''' file vanished, or when its write time changed; otherwise it returns the cached object. The
    ''' extension picks the projection type. A failure while reading or parsing, or a missing file,
    ''' leaves the result Nothing and clears the cached name, so the next read tries again.
    ''' </summary>
    Public Shared ReadOnly Property SRSProjection As Projection
        Get

            If _projection Is Nothing OrElse
                _projectionFilename <> SRSFilename OrElse
                 Not IO.File.Exists(_projectionFilename) OrElse
                _projectionFileDate <> IO.File.GetLastWriteTime(_projectionFilename) Then

                If IO.File.Exists(SRSFilename) Then
                    Try
                        If SRSIsESRI(SRSFilename) Then
                            _projection = New ESRIProjection(SRSFilename)
                        ElseIf SRSIsWKT(SRSFilename) Then
                            _projection = New WKTProjection(IO.File.ReadAllText(SRSFilename))
                        ElseIf SRSIsProj4(SRSFilename) Then
                            _projection = New Proj4Projection(IO.File.ReadAllText(SRSFilename))
                        ElseIf SRSIsEPSG(SRSFilename) Then
                            ' CInt throws on non-numeric text, and the Catch turns that into a
                            ' Nothing projection.
                            _projection = New EPSGProjection(CInt(IO.File.ReadAllText(SRSFilename)))
                        End If
                        ' Recording the name and write time here is what lets later reads skip the
                        ' rebuild.
                        _projectionFilename = SRSFilename
                        _projectionFileDate = IO.File.GetLastWriteTime(SRSFilename)
                    Catch ex As Exception
                        _projection = Nothing
                        _projectionFilename = ""
                    End Try
                Else
                    _projection = Nothing
                    _projectionFilename = ""
                End If
            End If

            Return _projection

        End Get
    End Property

    Private Const _NoSRSMessage As String = "Spatial Reference System for the project has not been set in RASMapper. (Goto menu item Tools/Set Project for Project)"
    Private Const _SRSNotFound As String = "Spatial Reference System for the project has been set in RASMapper, but the file does not exist  (check under menu item Tools/Set Project for Project)"

    ''' <summary>
    ''' Check the SRS (the project projection) is setup, show a dialog or console output and 
    ''' return false when not valid.
    ''' </summary>
    ''' <param name="showMessageDialog"></param>
    ''' <returns>False when it is not found.</returns>
    Public Shared Function SRSFilenameShowStatus(Optional ByVal showMessageDialog As Boolean = False) As Boolean
        ' An empty or Nothing SRSFilename and a path to a missing file give different messages,
        ' shown in a dialog or on standard output as requested. Both cases return False.
        If String.IsNullOrEmpty(SRSFilename) Then
            If showMessageDialog Then
                MessageBox.Show(_NoSRSMessage, "RasMapper", MessageBoxButtons.Ok, MessageBoxIcon.Exclamation)
            Else
                Console.WriteLine(_NoSRSMessage)
            End If

            Return False
        ElseIf Not IO.File.Exists(SRSFilename) Then
            If showMessageDialog Then
                MessageBox.Show(_SRSNotFound, "RasMapper", MessageBoxButtons.Ok, MessageBoxIcon.Exclamation)
            Else
                Console.WriteLine(_SRSNotFound)
            End If

            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Same two checks as SRSFilenameShowStatus, without any output.
    ''' </summary>
    Public Shared Function IsSRSFilenameOK() As Boolean
        If String.IsNullOrEmpty(SRSFilename) Then
            Return False
        ElseIf Not IO.File.Exists(SRSFilename) Then
            Return False
        End If

        Return True
    End Function

    Public Shared ToWGS84 As Boolean = False

    ''' <summary>
    ''' Copies the SRS file's full text into a root attribute named Projection. With no SRS file
    ''' nothing is written and no error is raised.
    ''' </summary>
    Public Shared Sub HDFWriteSRS(ByVal hw As H5Assist.VB.H5Writer)
        If (SRSFilename <> "" AndAlso
                File.Exists(SRSFilename)) Then
            Dim srs = File.ReadAllText(SRSFilename)
            hw.WriteAttribute(Of String)("/", "Projection", srs)
        End If
    End Sub

    Public Shared Sub HDFWriteFileType(ByVal hw As H5Assist.VB.H5Writer, ByVal filetype As String)
        hw.WriteAttribute(Of String)("/", sFileType, filetype)
    End Sub

    ''' <summary>
    ''' Returns an empty string when the file does not exist. Otherwise it opens a reader only for
    ''' this read and disposes it afterward.
    ''' </summary>
    Public Shared Function HDFReadFileType(ByVal filename As String) As String
        Dim ft As String = ""
        If Not File.Exists(filename) Then Return ft
        Using hr As New H5Assist.VB.H5Reader(filename)
            ft = HDFReadFileType(hr)
        End Using
        Return ft
    End Function

    ''' <summary>
    ''' Checks the attribute list first, so for a file without the attribute the read is never
    ''' attempted and an empty string is returned.
    ''' </summary>
    Public Shared Function HDFReadFileType(ByVal hr As H5Assist.VB.H5Reader) As String
        If hr.GetAttributeNames("/").Contains(sFileType) Then
            Dim ft As String = ""
            hr.ReadAttributeScalar(Of String)("/", sFileType, ft)
            Return ft
        Else
            Return ""
        End If

    End Function

#Region "Cached Objects"
    ''' <summary>
    ''' Remembered folder paths keyed by property name. SaveCurrentSettingsToXML writes each key as
    ''' an element name.
    ''' </summary>
    Private Shared _savedFolders As New Dictionary(Of String, String)

    ''' <summary>
    ''' Per-mesh derived data keyed by the mesh object. Each entry is computed on first request and
    ''' kept until its mesh is cleared or the caches are reset.
    ''' </summary>
    Private Shared _meshCellSpatialIndexCache As New Dictionary(Of MeshFV2D, DistinctSpatialIndex)
    Private Shared _meshFaceSpatialIndexCache As New Dictionary(Of MeshFV2D, DistinctSpatialIndex)
    Private Shared _meshFacepointSpatialIndexCache As New Dictionary(Of MeshFV2D, DistinctSpatialIndex)
    Private Shared _meshCellAreaCache As New Dictionary(Of MeshFV2D, Single())
    Private Shared _meshPerimeterCache As New Dictionary(Of MeshFV2D, DistinctSpatialIndex)

    ''' <summary>
    ''' Drops the results map caches and all per-mesh data, including meshes saved by file and name.
    ''' </summary>
    Public Shared Sub ClearAllCaches()
        ClearMapCaches()
        ClearAllMeshCaches()
    End Sub

    Public Shared Sub ClearAllMeshCaches()
        ClearMeshCellSpatialIndex()
        ClearMeshFacePointSpatialIndex()
        ClearMeshFaceSpatialIndex()
        ClearMeshCellAreas()
        ClearCachedMeshes()
    End Sub

    ''' <summary>
    ''' Computes the index while holding the lock, so concurrent callers for one mesh compute it
    ''' only once. A caller for any other mesh waits while an index is being built. Faces,
    ''' facepoints and cell areas follow the same pattern.
    ''' </summary>
    Public Shared Function GetMeshCellSpatialIndex(ByVal mesh As MeshFV2D) As DistinctSpatialIndex
        SyncLock _meshCellSpatialIndexCache
            If Not _meshCellSpatialIndexCache.ContainsKey(mesh) Then
                Dim sw As Stopwatch = Stopwatch.StartNew
                _meshCellSpatialIndexCache.Add(mesh, mesh.ComputeCellSpatialIndex(True))
                sw.Stop()
            End If
            Return _meshCellSpatialIndexCache(mesh)
        End SyncLock
    End Function

    ''' <summary>
    ''' Removing the entry makes the next GetMeshCellSpatialIndex call rebuild it; a mesh without an
    ''' entry is ignored.
    ''' </summary>
    Public Shared Sub ClearMeshCellSpatialIndex(ByVal mesh As MeshFV2D)
        SyncLock _meshCellSpatialIndexCache
            If _meshCellSpatialIndexCache.ContainsKey(mesh) Then
                _meshCellSpatialIndexCache.Remove(mesh)
            End If
        End SyncLock
    End Sub

    Public Shared Sub ClearMeshCellSpatialIndex()
        SyncLock _meshCellSpatialIndexCache
            _meshCellSpatialIndexCache.Clear()
        End SyncLock
    End Sub

    Public Shared Function GetMeshFaceSpatialIndex(ByVal mesh As MeshFV2D) As DistinctSpatialIndex
        SyncLock _meshFaceSpatialIndexCache
            If Not _meshFaceSpatialIndexCache.ContainsKey(mesh) Then
                Dim sw As Stopwatch = Stopwatch.StartNew
                _meshFaceSpatialIndexCache.Add(mesh, mesh.ComputeFaceSpatialIndex())
                sw.Stop()
            End If
            Return _meshFaceSpatialIndexCache(mesh)
        End SyncLock
    End Function

    Public Shared Sub ClearMeshFaceSpatialIndex(ByVal mesh As MeshFV2D)
        SyncLock _meshFaceSpatialIndexCache
            If _meshFaceSpatialIndexCache.ContainsKey(mesh) Then
                _meshFaceSpatialIndexCache.Remove(mesh)
            End If
        End SyncLock
    End Sub

    Public Shared Sub ClearMeshFaceSpatialIndex()
        SyncLock _meshFaceSpatialIndexCache
            _meshFaceSpatialIndexCache.Clear()
        End SyncLock
    End Sub

    Public Shared Function GetMeshFacePointSpatialIndex(ByVal mesh As MeshFV2D) As DistinctSpatialIndex
        SyncLock _meshFacepointSpatialIndexCache
            If Not _meshFacepointSpatialIndexCache.ContainsKey(mesh) Then
                _meshFacepointSpatialIndexCache.Add(mesh, mesh.ComputeFacepointSpatialIndex())
            End If
            Return _meshFacepointSpatialIndexCache(mesh)
        End SyncLock
    End Function

    Public Shared Sub ClearMeshFacePointSpatialIndex(ByVal mesh As MeshFV2D)
        SyncLock _meshFacepointSpatialIndexCache
            If _meshFacepointSpatialIndexCache.ContainsKey(mesh) Then
                _meshFacepointSpatialIndexCache.Remove(mesh)
            End If
        End SyncLock
    End Sub

    Public Shared Sub ClearMeshFacePointSpatialIndex()
        SyncLock _meshFacepointSpatialIndexCache
            _meshFacepointSpatialIndexCache.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Meshes saved by source file name and then by mesh name. Unlike the per-mesh caches, it is
    ''' accessed without a lock.
    ''' </summary>
    Private Shared _saveTheMeshCache As New Dictionary(Of String, Dictionary(Of String, MeshFV2D))

    ''' <summary>
    ''' Adds or replaces the mesh for this file and name, creating the inner dictionary the first
    ''' time a file is seen.
    ''' </summary>
    Public Shared Sub SetCachedMesh(ByVal srcFilename As String, ByVal meshName As String, ByVal mesh As MeshFV2D)
        If _saveTheMeshCache.ContainsKey(srcFilename) Then
            _saveTheMeshCache(srcFilename)(meshName) = mesh
        Else
            Dim meshDict As New Dictionary(Of String, MeshFV2D)
            meshDict.Add(meshName, mesh)
            _saveTheMeshCache.Add(srcFilename, meshDict)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when either the file or the mesh name is unknown. Both levels use the
    ''' dictionaries' default case-sensitive string comparison.
    ''' </summary>
    Public Shared Function TryFindCachedMesh(ByVal srcFilename As String, ByVal meshName As String) As MeshFV2D
        If _saveTheMeshCache.ContainsKey(srcFilename) Then
            Dim meshDict As Dictionary(Of String, MeshFV2D) = _saveTheMeshCache(srcFilename)
            If meshDict.ContainsKey(meshName) Then
                Return meshDict(meshName)
            End If
        End If
        Return Nothing
    End Function

    Public Shared Sub ClearCachedMeshes()
        _saveTheMeshCache.Clear()
    End Sub


    ''' <summary>
    ''' Computed once per mesh. Every caller receives the same cached array, so writing into it
    ''' changes the cached areas.
    ''' </summary>
    Public Shared Function GetMeshCellAreas(ByVal mesh As MeshFV2D) As Single()
        SyncLock _meshCellAreaCache
            If Not _meshCellAreaCache.ContainsKey(mesh) Then
                _meshCellAreaCache.Add(mesh, mesh.ComputeAllCellAreas())
            End If
            Return _meshCellAreaCache(mesh)
        End SyncLock
    End Function

    Public Shared Sub ClearMeshCellAreas(ByVal mesh As MeshFV2D)
        SyncLock _meshCellAreaCache
            If _meshCellAreaCache.ContainsKey(mesh) Then
                _meshCellAreaCache.Remove(mesh)
            End If
        End SyncLock
    End Sub

    Public Shared Sub ClearMeshCellAreas()
        SyncLock _meshCellAreaCache
            _meshCellAreaCache.Clear()
        End SyncLock
    End Sub

#End Region

#Region "Logical Constructs"

    ''' <summary>
    ''' Also with a codeword FONT=GREEN! doesn't work for single digit (squeezed) output
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="replacePreviousIfPossible"></param>
    ''' <param name="isError"></param>
    ''' <remarks></remarks>
    Public Shared Sub ReportMessageGreen(ByVal text As String, Optional ByVal replacePreviousIfPossible As Boolean = False, Optional ByVal isError As Boolean = False, Optional ByVal includeTimestamp As Boolean = False)
        ' Routes exactly like ReportMessage. Only the standard-output route differs, bracketing
        ' each line with FONT=GREEN and FONT=BLACK marker lines.
        If includeTimestamp Then text = DateTime.Now.ToString("HH:mm:ss") & " " & text
        For Each txt In text.Split(ControlChars.Cr)
            If RasMapper IsNot Nothing Then
                RasMapper.StatusMessageAdd(txt, replacePreviousIfPossible)
            ElseIf isError Then
                Utilities.General.ConsoleWriteLineToStdErr(txt)
            Else
                ' Hackified colors for RasMapper's codewords FONT=XYZ
                Console.WriteLine("FONT=GREEN")
                Console.WriteLine(txt)
                Console.WriteLine("FONT=BLACK")
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Writes a GeneralSettings element holding OutputDecimalPlaces, which
    ''' XMLLoad_GlobalGeneralSettings reads back.
    ''' </summary>
    Public Shared Sub XMLSave_GeneralSettings(ByVal doc As XmlDocument, ByVal node As XmlNode)
        Dim settingsNode As XmlNode = doc.CreateElement("GeneralSettings")
        node.AppendChild(settingsNode)
        Utilities.XML.AddTextElement(doc, settingsNode, "OutputDecimalPlaces", OutputDecimalPlaces.ToString())
    End Sub

    ''' <summary>
    ''' The D2DHybrid engine name turns Direct2D on; any other or missing name leaves the current
    ''' choice. PlotTolerance is applied only when the read gives a number rather than NaN.
    ''' </summary>
    Public Shared Sub XMLLoad_RenderModeSettings(ByVal node As XmlNode)
        If Utilities.XML.StringTextElement(node, "GraphicsEngine") = "D2DHybrid" Then
            RasMapper.UseDirect2D = True
        End If
        If Not String.IsNullOrEmpty(Utilities.XML.StringTextElement(node, "GPAA")) Then
        End If
        Dim plotTolerance As Single = Utilities.XML.SingleTextElement(node, "PlotTolerance")
        If Not Single.IsNaN(plotTolerance) Then
            RASResults.MinWSPlotTolerance = plotTolerance
        End If
    End Sub

    ''' <summary>
    ''' Integer.MinValue marks a missing or unreadable element, and any negative result leaves the
    ''' current precision unchanged.
    ''' </summary>
    Public Shared Sub XMLLoad_GlobalGeneralSettings(ByVal node As XmlNode)
        Dim settingsNode As XmlNode = node.SelectSingleNode("GeneralSettings")
        If settingsNode IsNot Nothing Then
            Dim decimalPlaces As Integer = Utilities.XML.IntegerTextElement(settingsNode, "OutputDecimalPlaces", Integer.MinValue)
            If decimalPlaces >= 0 Then
                OutputDecimalPlaces = decimalPlaces
            End If
        End If
    End Sub

    ''' <summary>
    ''' GraphicsEngine is written only when Direct2D is on, matching the load side, which can only
    ''' switch it on.
    ''' </summary>
    Public Shared Sub XMLSave_RenderModeSettings(ByVal doc As XmlDocument, ByVal node As XmlNode)
        If RasMapper.UseDirect2D Then
            Dim engine As String = "D2DHybrid"
            Utilities.XML.AddTextElement(doc, node, "GraphicsEngine", engine)
        End If
        Utilities.XML.AddTextElement(doc, node, "PlotTolerance", RASResults.MinWSPlotTolerance.ToString())
    End Sub

    Public Shared Sub XMLSave_RASLayerSettings(ByVal doc As XmlDocument, ByVal node As XmlNode)
        Dim layersNode As XmlNode = doc.CreateElement("RASLayers")
        node.AppendChild(layersNode)
    End Sub

    Public Shared Sub XMLLoad_RASLayerSettings(ByVal node As XmlNode)
        Dim layersNode As XmlNode = node.SelectSingleNode("RASLayers")
    End Sub

    ''' <summary>
    ''' NearSegmentTolerance is saved under the element name NearLineTolerance, the same name
    ''' XMLLoad_EditorSettings reads back.
    ''' </summary>
    Public Shared Sub XMLSave_EditorSettings(ByVal doc As XmlDocument, ByVal node As XmlNode)
        Dim editorNode As XmlNode = doc.CreateElement("EditorSettings")
        node.AppendChild(editorNode)
        Utilities.XML.AddTextElement(doc, editorNode, "NearPointTolerance", NearPointTolerance.ToString())
        Utilities.XML.AddTextElement(doc, editorNode, "NearLineTolerance", NearSegmentTolerance.ToString())
    End Sub

    ''' <summary>
    ''' Only positive tolerances are applied; zero, negative or missing values keep the current
    ''' ones.
    ''' </summary>
    Public Shared Sub XMLLoad_EditorSettings(ByVal node As XmlNode)
        Dim editorNode As XmlNode = node.SelectSingleNode("EditorSettings")
        If editorNode IsNot Nothing Then
            Dim pointTolerance As Integer = Utilities.XML.IntegerTextElement(editorNode, "NearPointTolerance", Integer.MinValue)
            If pointTolerance > 0 Then
                NearPointTolerance = pointTolerance
            End If
            Dim lineTolerance As Integer = Utilities.XML.IntegerTextElement(editorNode, "NearLineTolerance", Integer.MinValue)
            If lineTolerance > 0 Then
                NearSegmentTolerance = lineTolerance
            End If
        End If
    End Sub

    ''' <summary>
    ''' The mesh tolerance values come from MeshFV2D rather than from this class;
    ''' XMLLoad_ProjectSettings reads every element back under the same names.
    ''' </summary>
    Public Shared Sub XMLSave_ProjectSettings(ByVal doc As XmlDocument, ByVal node As XmlNode)
        Dim settingsNode As XmlNode = doc.CreateElement("ProjectSettings")
        node.AppendChild(settingsNode)
        Utilities.XML.AddTextElement(doc, settingsNode, "RiverStationUnits", RSUnitsToString(UnitsRiverStation))
        Utilities.XML.AddTextElement(doc, settingsNode, "RiverStationDecimalPlaces", RiverStationDecimalPlaces.ToString())
        Utilities.XML.AddTextElement(doc, settingsNode, "HorizontalDecimalPlaces", HorizontalDecimalPlaces.ToString())
        Utilities.XML.AddTextElement(doc, settingsNode, "VerticalDecimalPlaces", VerticalDecimalPlaces.ToString())
        Utilities.XML.AddTextElement(doc, settingsNode, "XSMaxPoints", MaxNumberOfPointsOnXS.ToString())
        Utilities.XML.AddTextElement(doc, settingsNode, "LSMaxPoints", MaxNumberOfPointsOnLS.ToString())
        Utilities.XML.AddTextElement(doc, settingsNode, "MeshTolerance_MinFaceLength", MeshFV2D.ActualMinFaceLengthRatio.ToString())
        Utilities.XML.AddTextElement(doc, settingsNode, "MeshTolerance_EnsureCellPoint", MeshFV2D.ActualValidatePolygonContainsCell.ToString())
    End Sub

    ''' <summary>
    ''' Nothing changes when there is no ProjectSettings element. Inside it, missing values are
    ''' handled differently. River-station decimals keep the current value, and horizontal and
    ''' vertical decimals reset to 1 and 2. Point limits reset to 450 and 1000 unless above 2. The
    ''' minimum face ratio resets when TrySetMinFaceLengthRatio rejects it, and the cell-point check
    ''' turns off when its element is absent.
    ''' </summary>
    Public Shared Sub XMLLoad_ProjectSettings(ByVal node As XmlNode)
        Dim settingsNode As XmlNode = node.SelectSingleNode("ProjectSettings")
        If settingsNode IsNot Nothing Then
            Dim rsDecimals As Integer = Utilities.XML.IntegerTextElement(settingsNode, "RiverStationDecimalPlaces", Integer.MinValue)
            If rsDecimals >= 0 Then
                RiverStationDecimalPlaces = rsDecimals
            End If

            ' An unknown or missing name falls back to the base unit of the current Units, so
            ' Units must already hold the project's system when this runs.
            TrySetRSUnitsFromString(Utilities.XML.StringTextElement(settingsNode, "RiverStationUnits"))

            Dim horizontalDecimals As Integer = Utilities.XML.IntegerTextElement(settingsNode, "HorizontalDecimalPlaces", Integer.MinValue)
            If horizontalDecimals >= 0 Then
                HorizontalDecimalPlaces = horizontalDecimals
            Else
                HorizontalDecimalPlaces = 1
            End If

            Dim verticalDecimals As Integer = Utilities.XML.IntegerTextElement(settingsNode, "VerticalDecimalPlaces", Integer.MinValue)
            If verticalDecimals >= 0 Then
                VerticalDecimalPlaces = verticalDecimals
            Else
                VerticalDecimalPlaces = 2
            End If

            Dim xsMaxPoints As Integer = Utilities.XML.IntegerTextElement(settingsNode, "XSMaxPoints", Integer.MinValue)
            ' Requires at least 3 points; for example, a stored 2 is replaced by the 450 default.
            If xsMaxPoints > 2 Then
                MaxNumberOfPointsOnXS = xsMaxPoints
            Else
                MaxNumberOfPointsOnXS = 450
            End If

            Dim lsMaxPoints As Integer = Utilities.XML.IntegerTextElement(settingsNode, "LSMaxPoints", Integer.MinValue)
            If lsMaxPoints > 2 Then
                MaxNumberOfPointsOnLS = lsMaxPoints
            Else
                MaxNumberOfPointsOnLS = 1000
            End If

            If Not MeshFV2D.TrySetMinFaceLengthRatio(Utilities.XML.DoubleTextElement(settingsNode, "MeshTolerance_MinFaceLength", Nothing)) Then
                MeshFV2D.ResetMinFaceLengthRatio()
            End If

            If settingsNode.SelectSingleNode("MeshTolerance_EnsureCellPoint") IsNot Nothing Then
                MeshFV2D.ActualValidatePolygonContainsCell = Utilities.XML.BooleanTextElement(settingsNode, "MeshTolerance_EnsureCellPoint")
            Else
                MeshFV2D.ActualValidatePolygonContainsCell = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a CurrentSettings element holding ProjectSettings and a Folders element. Each
    ''' remembered folder is stored as a path relative to RasMapFilename.
    ''' </summary>
    Public Shared Sub SaveCurrentSettingsToXML(ByVal doc As XmlDocument, ByVal node As XmlNode)
        Dim childnode As XmlNode = doc.CreateElement("CurrentSettings")
        XMLSave_ProjectSettings(doc, childnode)
        Dim foldersNode As XmlNode = doc.CreateElement("Folders")
        childnode.AppendChild(foldersNode)
        node.AppendChild(childnode)
        For Each kvp In _savedFolders
            Utilities.XML.AddTextElement(doc, foldersNode, kvp.Key, Utilities.Path.MakeRelative(kvp.Value, RasMapFilename))
        Next
    End Sub

    ''' <summary>
    ''' Every folder property shares _savedFolders. A getter for a key never set returns Nothing,
    ''' not the empty string, because TryGetValue overwrites fldr with the default on a miss. The
    ''' setter adds or replaces the entry.
    ''' </summary>
    Public Shared Property TerrainSourceFolder() As String
        Get
            Dim fldr As String = ""
            _savedFolders.TryGetValue("TerrainSourceFolder", fldr)
            Return fldr
        End Get
        Set(ByVal value As String)
            _savedFolders.Item("TerrainSourceFolder") = value
        End Set
    End Property

    Public Shared Property TerrainDestinationFolder() As String
        Get
            Dim fldr As String = ""
            _savedFolders.TryGetValue("TerrainDestinationFolder", fldr)
            Return fldr
        End Get
        Set(ByVal value As String)
            _savedFolders.Item("TerrainDestinationFolder") = value
        End Set
    End Property

    Public Shared Property LandCoverSourceFolder() As String
        Get
            Dim fldr As String = ""
            _savedFolders.TryGetValue("LandCoverSourceFolder", fldr)
            Return fldr
        End Get
        Set(ByVal value As String)
            _savedFolders.Item("LandCoverSourceFolder") = value
        End Set
    End Property

    Public Shared Property LandCoverDestinationFolder() As String
        Get
            Dim fldr As String = ""
            _savedFolders.TryGetValue("LandCoverDestinationFolder", fldr)
            Return fldr
        End Get
        Set(ByVal value As String)
            _savedFolders.Item("LandCoverDestinationFolder") = value
        End Set
    End Property

    Public Shared Property SaveAsFolder() As String
        Get
            Dim fldr As String = ""
            _savedFolders.TryGetValue("SaveAsFolder", fldr)
            Return fldr
        End Get
        Set(ByVal value As String)
            _savedFolders.Item("SaveAsFolder") = value
        End Set
    End Property

    Public Shared Property AddDataFolder() As String
        Get
            Dim fldr As String = ""
            _savedFolders.TryGetValue("AddDataFolder", fldr)
            Return fldr
        End Get
        Set(ByVal value As String)
            _savedFolders.Item("AddDataFolder") = value
        End Set
    End Property

    ''' <summary>
    ''' Registry of default surface fills keyed by name. The key is a generic 2D map type's HDF5
    ''' dataset name, another map type's default layer name, or a layer's type name. The private
    ''' constructor keeps this a holder of shared members only.
    ''' </summary>
    Public NotInheritable Class MapTypeSurfaceFill
        Private Shared _mapNameToSurfaceFill As New Dictionary(Of String, ISurfaceFill)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Sets sf and returns True only on a hit; on a miss sf keeps whatever the caller passed
        ''' in.
        ''' </summary>
        Public Shared Function TryGetDefaultSurfaceFillForMapName(ByVal mapType As Mapping.MapTypes, ByRef sf As ISurfaceFill) As Boolean
            Dim name As String = MapTypeToMapTypeName(mapType)
            If _mapNameToSurfaceFill.ContainsKey(name) Then
                sf = _mapNameToSurfaceFill(name)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Uses the layer type's short Name without its namespace, so two types with the same name
        ''' share one entry.
        ''' </summary>
        Public Shared Function TryGetDefaultSurfaceFillForLayer(ByVal lyrType As Type, ByRef sf As ISurfaceFill) As Boolean
            If _mapNameToSurfaceFill.ContainsKey(lyrType.Name) Then
                sf = _mapNameToSurfaceFill(lyrType.Name)
                Return True
            End If

            Return False
        End Function

        Public Shared Sub ResetDefaults()
            _mapNameToSurfaceFill.Clear()
        End Sub

        Private Shared Function MapTypeToMapTypeName(ByVal mapType As Mapping.MapTypes) As String
            If TypeOf mapType Is Mapping.Generic2DMapType Then
                Return DirectCast(mapType, Mapping.Generic2DMapType).HDF5Dataset
            End If

            Return mapType.DefaultLayerName

        End Function

        ''' <summary>
        ''' Scoped override meant for Using. Construction snapshots the registry and empties it, so
        ''' lookups inside the block find no defaults, and Dispose writes the snapshot back. Entries
        ''' added under new keys during the scope remain after Dispose, while changes under existing
        ''' keys are overwritten by the saved values.
        ''' </summary>
        Public class MapTypeSurfaceFillTemporaryAllDefaults
            Implements IDisposable

            Private _mapNameToSurfaceFillTemp As Dictionary(Of String, ISurfaceFill) = New Dictionary(Of String, ISurfaceFill)

            Public Sub New()
                For Each kvp In _mapNameToSurfaceFill
                    _mapNameToSurfaceFillTemp(kvp.Key) = kvp.Value
                Next
                ResetDefaults()
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                For Each kvp In _mapNameToSurfaceFillTemp
                    _mapNameToSurfaceFill(kvp.Key) = kvp.Value
                Next
            End Sub
        End class

    End Class

    Public Enum FaceWSMethod
        Ben
        Adjusted
    End Enum

    Public Enum CellStencilMethod
        JustFacepoints
        WithFaces
    End Enum

    Public Enum CellRenderMethod
        Pretty
        AsComputed
    End Enum

    Public Enum FacepointAdjustmentMethod
        None
        DragAverage
    End Enum

    Public Enum ShallowBehavior
        None
        ReduceToHorizontal
    End Enum

    ''' <summary>
    ''' Current render switches. Their initial values form the hybrid combination, and no
    ''' Set*RenderingMode method touches FaceWSMode.
    ''' </summary>
    Public Shared FaceWSMode As FaceWSMethod = FaceWSMethod.Adjusted
    Public Shared CellRenderMode As CellRenderMethod = CellRenderMethod.Pretty
    Public Shared CellStencilMode As CellStencilMethod = CellStencilMethod.WithFaces
    Public Shared FacepointAdjustmentMode As FacepointAdjustmentMethod = FacepointAdjustmentMethod.DragAverage
    Public Shared ShallowBehaviorMode As ShallowBehavior = ShallowBehavior.ReduceToHorizontal

    ''' <summary>
    ''' Plain description of a plan: its file, title, geometry and flow extensions, time window and
    ''' whether it is the active plan.
    ''' </summary>
    Public Class PlanStructure
        Public Filename As String
        Public Title As String
        Public GeometryExtension As String
        Public FlowExtension As String
        Public StartDate As Date
        Public EndDate As Date
        Public IsActivePlan As Boolean

        Public Sub New(ByVal fn As String, ByVal title As String, ByVal geomExt As String, ByVal flowExt As String, ByVal startDate As Date, ByVal endDate As Date, ByVal isActivePlan As Boolean)
            Me.Filename = fn
            Me.Title = title
            Me.GeometryExtension = geomExt
            Me.FlowExtension = flowExt
            Me.StartDate = startDate
            Me.EndDate = endDate
            Me.IsActivePlan = isActivePlan
        End Sub

        ''' <summary>
        ''' Fills only the file, title and time window from the results; GeometryExtension and
        ''' FlowExtension stay Nothing and IsActivePlan stays False.
        ''' </summary>
        Public Sub New(ByVal res As RASResults)
            Me.Filename = res.SourceFilename
            Me.Title = res.Name
            Me.StartDate = res.PlanAttributes.StartTime
            Me.EndDate = res.PlanAttributes.EndTime
        End Sub

    End Class

    Public Shared PlanStructures As New List(Of PlanStructure)

    Public Shared UseMarksNewWarpMethod As Boolean = False
End Class
