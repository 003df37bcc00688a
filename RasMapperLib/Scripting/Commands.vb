' Provides two scripting commands and a helper: one command attaches terrain and land-cover layers
' to a geometry file, the other regenerates the stored result maps listed in a rasmap project, and
' SetSRSHelper temporarily sets the shared spatial reference file while maps are generated. Each
' command gets its arguments from its properties, from XML tags, or from the key/value dictionary
' passed to ExecuteWith. ValidateArguments must pass before any work runs. Failures are reported
' through the ProgressReporter rather than thrown to the caller. StoreAllMapsCommand wraps its
' whole loop in a SetSRSHelper, so the previous SRSFilename is restored on every exit path,
' including early returns.
Imports Utility.Extensions
Imports RasMapperLib.Utilities
Imports Geospatial.GDALAssist
Imports Geospatial.Vectors
Imports System.IO

Imports Utility

Namespace Scripting

    ''' <summary>
    ''' Only the geometry path is required; each optional layer path that is null or empty is
    ''' skipped, so this command makes no assignment for that layer.
    ''' </summary>
    Public Class SetGeometryAssociationCommand
        Inherits Command

        ''' <summary>
        ''' These key strings are matched against script arguments with RoughlyEquals in
        ''' ParseImportArgs, and sGeometryFile also appears in the validation error text.
        ''' </summary>
        Public Const sGeometryFile = "GeometryFilename"
        Public Const sTerrainFile = "TerrainFilename"
        Public Const sNValueLCFile = "NValueFilename"
        Public Const sInfiltrationLCFile = "InfiltrationFilename"
        Public Const sSedimentSoilsLCFile = "SedimentSoilsFilename"

        Public Const sCommandName = "SetGeometryAssociation"

#Region "Properties"
        ''' <summary>
        ''' CommandName returns this field, which starts as sCommandName, the same name a script
        ''' uses to invoke the command.
        ''' </summary>
        Private _CommandName As String = sCommandName
        Public Overrides ReadOnly Property CommandName As String
            Get
                Return _CommandName
            End Get
        End Property

        Private _GeometryFilename As String
        Public Property GeometryFilename As String
            Get
                Return _GeometryFilename

            End Get
            Set(value As String)
                _GeometryFilename = value
            End Set
        End Property

        Private _TerrainFilename As String
        Public Property TerrainFilename As String
            Get
                Return _TerrainFilename
            End Get
            Set(value As String)
                _TerrainFilename = value
            End Set
        End Property

        Private _NValueFilename As String
        Public Property NValueFilename As String
            Get
                Return _NValueFilename
            End Get
            Set(value As String)
                _NValueFilename = value
            End Set
        End Property

        Private _InfiltrationFilename As String
        Public Property InfiltrationFilename As String
            Get
                Return _InfiltrationFilename
            End Get
            Set(value As String)
                _InfiltrationFilename = value
            End Set
        End Property

        Private _SedimentSoilsFilename As String
        Public Property SedimentSoilsFilename As String
            Get
                Return _SedimentSoilsFilename
            End Get
            Set(value As String)
                _SedimentSoilsFilename = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Runs with the properties as already set; if validation fails it returns silently after
        ''' the errors are reported, and any exception from ExecuteInternal becomes a reported error
        ''' rather than propagating.
        ''' </summary>
        Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
            If prog Is Nothing Then prog = ProgressReporter.None
            If ValidateArguments(prog) Then
                Try
                    ExecuteInternal(prog)
                Catch ex As Exception
                    prog.ReportError(ex.Message)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Properties are filled from kvpArgs first and otherArgs is not read; unmatched keys are
        ''' ignored, and properties whose key is absent keep any earlier value.
        ''' </summary>
        Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
            If prog Is Nothing Then prog = ProgressReporter.None
            ParseImportArgs(kvpArgs)
            If ValidateArguments(prog) Then
                Try
                    ExecuteInternal(prog)
                Catch ex As Exception
                    prog.ReportError(ex.Message)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Opens the geometry, then assigns the layers in this order: terrain, N-value,
        ''' infiltration, sediment soils. If one assignment throws, the earlier ones have already
        ''' been applied to rasGeo and the later ones are not attempted; Execute or ExecuteWith then
        ''' reports the exception.
        ''' </summary>
        Private Sub ExecuteInternal(prog As ProgressReporter)

            Dim rasGeo As New RASGeometry(_GeometryFilename)

            If Not String.IsNullOrEmpty(_TerrainFilename) Then
                ' The layer name is the file name without its extension, e.g. "C:\t\Terrain.hdf"
                ' gives the name "Terrain", while the full path is kept as the source.
                Dim trLayer As New TerrainLayer(System.IO.Path.GetFileNameWithoutExtension(_TerrainFilename), _TerrainFilename)
                rasGeo.Terrain = trLayer
                prog.ReportMessage($"Terrain association set to {_TerrainFilename.InSingleQuotes}")
            End If

            If Not String.IsNullOrEmpty(_NValueFilename) Then
                Dim lcLayer As New LandCoverLayer(_NValueFilename, LandCoverLayer.LandCoverType.LandCover)
                rasGeo.NValueLayer = lcLayer
                prog.ReportMessage($"N-Value association set to {_NValueFilename.InSingleQuotes}")
            End If

            If Not String.IsNullOrEmpty(_InfiltrationFilename) Then
                Dim lcLayer As New LandCoverLayer(_InfiltrationFilename, LandCoverLayer.LandCoverType.LandCover)
                rasGeo.InfiltrationLayer = lcLayer
                prog.ReportMessage($"Infiltration association set to {_InfiltrationFilename.InSingleQuotes}")
            End If

            If Not String.IsNullOrEmpty(_SedimentSoilsFilename) Then
                Dim lcLayer As New LandCoverLayer(_SedimentSoilsFilename, LandCoverLayer.LandCoverType.LandCover)
                rasGeo.SedimentSoilsLayer = lcLayer
                prog.ReportMessage($"Sediment-soils association set to {_SedimentSoilsFilename.InSingleQuotes}")
            End If

        End Sub

        ''' <summary>
        ''' When several keys RoughlyEqual the same constant, the one enumerated last wins, because
        ''' each match simply overwrites the property.
        ''' </summary>
        Private Sub ParseImportArgs(kvpArgs As Dictionary(Of String, String))

            For Each kvp In kvpArgs
                If kvp.Key.RoughlyEquals(sGeometryFile) Then
                    GeometryFilename = kvp.Value
                ElseIf kvp.Key.RoughlyEquals(sTerrainFile) Then
                    TerrainFilename = kvp.Value
                ElseIf kvp.Key.RoughlyEquals(sNValueLCFile) Then
                    NValueFilename = kvp.Value
                ElseIf kvp.Key.RoughlyEquals(sInfiltrationLCFile) Then
                    InfiltrationFilename = kvp.Value
                ElseIf kvp.Key.RoughlyEquals(sSedimentSoilsLCFile) Then
                    SedimentSoilsFilename = kvp.Value
                End If
            Next

        End Sub

        Protected Overrides Sub XMLSaveTags(ele As XElement)
        End Sub

        Protected Overrides Sub XMLLoadTags(ele As XElement)
        End Sub

        ''' <summary>
        ''' Checks run in order and stop at the first failure, so only one error is reported per
        ''' call. The geometry path must be non-empty and exist; each optional path is checked only
        ''' when non-empty. True is returned only when every check passes.
        ''' </summary>
        Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
            If prog Is Nothing Then prog = ProgressReporter.None

            If String.IsNullOrEmpty(GeometryFilename) Then
                prog.ReportError($"{sGeometryFile.InSingleQuotes} not defined.")
                Return False
            ElseIf Not File.Exists(GeometryFilename) Then
                prog.ReportError($"{GeometryFilename.InSingleQuotes} does not exist.")
                Return False
            ElseIf Not String.IsNullOrEmpty(TerrainFilename) AndAlso Not File.Exists(TerrainFilename) Then
                prog.ReportError($"File {TerrainFilename.InSingleQuotes} does not exist.")
                Return False
            ElseIf Not String.IsNullOrEmpty(TerrainFilename) AndAlso Not File.Exists(TerrainFilename) Then
                prog.ReportError($"File {TerrainFilename.InSingleQuotes} does not exist.")
                Return False
            ElseIf Not String.IsNullOrEmpty(NValueFilename) AndAlso Not File.Exists(NValueFilename) Then
                prog.ReportError($"File {NValueFilename.InSingleQuotes} does not exist.")
                Return False
            ElseIf Not String.IsNullOrEmpty(InfiltrationFilename) AndAlso Not File.Exists(InfiltrationFilename) Then
                prog.ReportError($"File {InfiltrationFilename.InSingleQuotes} does not exist.")
                Return False
            ElseIf Not String.IsNullOrEmpty(SedimentSoilsFilename) AndAlso Not File.Exists(SedimentSoilsFilename) Then
                prog.ReportError($"File {SedimentSoilsFilename.InSingleQuotes} does not exist.")
                Return False
            Else
                Return True
            End If
        End Function
    End Class

    ''' <summary>
    ''' Reads the rasmap XML directly, opens each listed results file and stores every child map
    ''' whose output mode is a stored type. ResultFilename, when set, limits the work to one results
    ''' file.
    ''' </summary>
    Public Class StoreAllMapsCommand
        Inherits Command

#Region "Constants"
        Public Const sRasMapFilename = "RasMapFilename"
        Public Const sResultFilename = "ResultFilename"
        Private Const sNoStoredMaps = "There are no stored maps setup for this plan."
#End Region

#Region "Properties"
        Private _CommandName As String = "StoreAllMaps"
        Public Overrides ReadOnly Property CommandName As String
            Get
                Return _CommandName
            End Get
        End Property

        ''' <summary>
        ''' Both default to empty. An empty ResultFilename makes Matches accept every result layer.
        ''' </summary>
        Public Property RasMapFilename As String = ""
        Public Property ResultFilename As String = ""

#End Region

#Region "Constructors"

        Sub New()
            MyBase.New()
        End Sub

        Sub New(rmFilename As String, Optional resFilename As String = "")
            MyBase.New()
            RasMapFilename = rmFilename
            ResultFilename = resFilename
        End Sub

#End Region

        ''' <summary>
        ''' A validation failure is reported and the method returns before any XML is read.
        ''' </summary>
        Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
            If prog Is Nothing Then prog = ProgressReporter.None

            If Not ValidateArguments(prog) Then
                prog.ReportMessage($"Error executing: {CommandName}")
                Return
            End If

            prog.ReportMessage("Computing Stored Results Maps")

            ' The helper replaces the shared SRS only when it is not already usable, and its
            ' Dispose restores the prior value after the loop or an early Return.
            Using helper As New SetSRSHelper(RasMapFilename)

                SharedData.RasMapFilename = RasMapFilename

                Dim mapsCountTot As Integer = 0
                Dim rasmapXml = XElement.Load(RasMapFilename)
                If rasmapXml Is Nothing Then
                    prog.ReportError($"Malformed Rasmap file {RasMapFilename.InSingleQuotes}")
                    Return
                End If
                ' Result layers are Layer children of Results that carry a Filename attribute; a
                ' layer without that attribute is skipped silently.
                Dim resultsXml = rasmapXml.Element("Results")
                If resultsXml Is Nothing Then
                    prog.ReportError($"Malformed Rasmap file {RasMapFilename.InSingleQuotes}")
                    Return
                End If

                For Each resNugeXml In resultsXml.Elements("Layer")
                    Dim resFileXML = resNugeXml.Attribute("Filename")
                    If resFileXML Is Nothing Then Continue For
                    Dim resFilePath = resFileXML.Value

                    ' The filter runs on the raw attribute value before it is made absolute;
                    ' Matches compares file names only, so relative and absolute forms both match.
                    If Not Matches(resFilePath) Then
                        Continue For
                    End If

                    ' A relative path in the rasmap is resolved against RasMapFilename before the
                    ' existence check.
                    resFilePath = Utilities.Path.MakeAbsolute(resFilePath, RasMapFilename)

                    If Not File.Exists(resFilePath) Then
                        prog.ReportError($"Result file does not exist {resFilePath.InSingleQuotes}")
                        Continue For
                    End If

                    ' Errors are contained per results file: a failure opening one file is
                    ' reported, and the loop moves on to the next layer.
                    Try

                        Dim res As New RasMapperLib.RASResults(resFilePath)

                        ' A result whose geometry has no terrain is reported and none of its maps
                        ' are attempted.
                        If res.Geometry.Terrain Is Nothing Then
                            prog.ReportError($"No Terrain association found for {System.IO.Path.GetFileName(resFilePath).InSingleQuotes}")
                            Continue For
                        End If

                        ' A snapshot of the running total lets the message report this file's
                        ' count only, e.g. with 3 maps before and 2 stored here the total becomes
                        ' 5 and the message says "2 Maps generated".
                        Dim mapsCount = mapsCountTot
                        ' Only child Layer elements whose Type attribute is "RASResultsMap" are
                        ' used; CStr of a missing attribute gives Nothing, which does not equal
                        ' the string, so those layers are skipped.
                        For Each storemapLyr In resNugeXml.Elements("Layer").Where(Function(lyr) CStr(lyr.Attribute("Type")) = "RASResultsMap")
                            Dim storemap As New RASResultsMap(res)
                            ' XMLLoad takes a System.Xml element, so the LINQ XElement is read
                            ' into an XmlDocument node first.
                            Dim myNode = New System.Xml.XmlDocument().ReadNode(storemapLyr.CreateReader)
                            storemap.XMLLoad(TryCast(myNode, System.Xml.XmlElement))
                            ' Maps not in a stored output mode are skipped with no message. A
                            ' False return from StoreMap is not counted, and an exception from one
                            ' map is reported while the remaining maps continue.
                            If storemap.OutputModeIsStoredType Then
                                Try
                                    If storemap.StoreMap(prog, False) Then
                                        mapsCountTot += 1
                                    End If
                                Catch ex As Exception
                                    prog.ReportError($"Store-Map error from {System.IO.Path.GetFileName(resFilePath).InSingleQuotes}, {ex.Message}")
                                End Try
                            End If
                        Next

                        prog.ReportMessage($"{mapsCountTot - mapsCount} Maps generated for {System.IO.Path.GetFileName(resFilePath).InSingleQuotes}")

                    Catch ex As Exception
                        prog.ReportError($"Result error {resFilePath.InSingleQuotes}, {ex.Message}")
                    End Try

                Next

            End Using

        End Sub

        ''' <summary>
        ''' Compares file names only, ignoring folders and case, e.g. "Results\Plan01.p01.hdf"
        ''' matches "D:\x\PLAN01.p01.hdf".
        ''' </summary>
        Private Function Matches(resFileXML As String) As Boolean
            If String.IsNullOrEmpty(ResultFilename) Then Return True
            If System.IO.Path.GetFileName(resFileXML).ToLowerInvariant = System.IO.Path.GetFileName(ResultFilename).ToLowerInvariant Then Return True
            Return False
        End Function

        Protected Overrides Sub XMLSaveTags(ele As XElement)
            ' Empty values are omitted, and XMLLoadTags leaves a property unchanged when its
            ' element is absent, so a save/load round trip keeps defaults.
            If Not String.IsNullOrEmpty(RasMapFilename) Then ele.Add(New XElement(sRasMapFilename, RasMapFilename))
            If Not String.IsNullOrEmpty(ResultFilename) Then ele.Add(New XElement(sResultFilename, ResultFilename))
        End Sub

        Protected Overrides Sub XMLLoadTags(ele As XElement)

            Dim mecEle As XElement = ele.Element(sRasMapFilename)
            If mecEle IsNot Nothing Then RasMapFilename = mecEle.Value

            Dim terEle As XElement = ele.Element(sResultFilename)
            If terEle IsNot Nothing Then ResultFilename = terEle.Value

        End Sub

        ''' <summary>
        ''' Keyword arguments take precedence. Otherwise the rasmap is the first positional argument
        ''' that exists and ends in .rasmap, and the result is the first that exists and ends in
        ''' .hdf or .h5. Both properties are then overwritten, possibly with empty strings, before
        ''' Execute runs validation.
        ''' </summary>
        Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)

            Dim setRM As String = ""
            Dim setRes As String = ""

            ' Check for keywords
            For Each kvp In kvpArgs
                If kvp.Key.RoughlyEquals(sRasMapFilename) Then
                    setRM = kvp.Value
                ElseIf kvp.Key.RoughlyEquals(sResultFilename) Then
                    setRes = kvp.Value
                End If
            Next

            If String.IsNullOrEmpty(setRM) Then
                For Each au In otherArgs
                    If File.Exists(au) AndAlso au.RoughlyEndsWith(".rasmap") Then
                        setRM = au
                        Exit For
                    End If
                Next
            End If

            If String.IsNullOrEmpty(setRes) Then
                For Each au In otherArgs
                    If File.Exists(au) Then
                        If au.RoughlyEndsWith(".hdf") OrElse au.RoughlyEndsWith(".h5") Then
                            setRes = au
                            Exit For
                        End If
                    End If
                Next
            End If

            RasMapFilename = setRM
            ResultFilename = setRes

            Execute(prog)

        End Sub

        ''' <summary>
        ''' prog may be Nothing here, hence the null-conditional calls. When both files are missing,
        ''' both errors are reported and False is returned. An empty ResultFilename leaves the
        ''' result to the rasmap check alone.
        ''' </summary>
        Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean

            Dim isRmValid As Boolean
            ' RasMapFilename
            If Not File.Exists(RasMapFilename) Then
                prog?.ReportError($"RasMapFilename {RasMapFilename.InSingleQuotes} does not exist.")
                isRmValid = False
            Else
                isRmValid = True
            End If

            ' ResultFilename (optional)
            If String.IsNullOrEmpty(ResultFilename) Then
                Return isRmValid
            ElseIf Not File.Exists(ResultFilename) Then
                prog?.ReportError($"ResultFilename {ResultFilename.InSingleQuotes} does not exist.")
                Return False
            End If

            Return isRmValid

        End Function

    End Class

    ''' <summary>
    ''' Reponsbile for appropriately setting and resetting the SRS for map generation commands
    ''' </summary>
    Public Class SetSRSHelper
        Implements IDisposable

        ''' <summary>
        ''' _initialSRSFilename holds the value to restore on Dispose. _tempSRSFilename is set only
        ''' by the terrain constructor when it writes a projection file, and Dispose deletes that
        ''' file.
        ''' </summary>
        Private _initialSRSFilename As String
        Private _tempSRSFilename As String

        ''' <summary>
        ''' Replaces the shared SRS only when it is not OK or when forced. The projection is read
        ''' through GDAL from the terrain layer's item at index 0, and any read error is swallowed.
        ''' If no valid projection results, SharedData.SRSFilename stays as it was.
        ''' </summary>
        Public Sub New(trLayer As RasMapperLib.TerrainLayer, Optional forceOverwriteSRSFilename As Boolean = False)

            _initialSRSFilename = SharedData.SRSFilename

            If Not SharedData.IsSRSFilenameOK() OrElse forceOverwriteSRSFilename Then
                Dim prj As Projection = Nothing
                Try
                    Using rdr As GDALRaster = New GDALRaster(trLayer(0))
                        prj = rdr.GetProjection
                    End Using
                Catch ex As Exception ' Eat error
                End Try
                If prj IsNot Nothing AndAlso prj.IsValid = SRSValidation.Valid Then
                    ' GetTempFileName creates an empty file with a unique name, which ExportEsri
                    ' then fills with the projection in ESRI format before it becomes the shared
                    ' SRS.
                    _tempSRSFilename = IO.Path.GetTempFileName
                    prj.ExportEsri(_tempSRSFilename)
                    SharedData.SRSFilename = _tempSRSFilename
                End If
            End If

        End Sub

        ''' <summary>
        ''' Takes the SRS from the rasmap document itself, so no temporary file is created and
        ''' Dispose only restores the prior value. If loading throws, the shared SRS has not yet
        ''' been changed.
        ''' </summary>
        Public Sub New(rasmapFile As String, Optional forceOverwriteSRSFilename As Boolean = False)

            _initialSRSFilename = SharedData.SRSFilename

            If Not SharedData.IsSRSFilenameOK() OrElse forceOverwriteSRSFilename Then
                Dim rm As New System.Xml.XmlDocument()
                rm.Load(rasmapFile)
                SharedData.SRSFilename = RasMapperCom.GetSRSFromRasmapDoc(rm, rasmapFile)
            End If

        End Sub

        ''' <summary>
        ''' Deleting the temporary file is best effort, and the prior SRSFilename is restored even
        ''' when the delete fails.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If Not String.IsNullOrEmpty(_tempSRSFilename) AndAlso IO.File.Exists(_tempSRSFilename) Then
                    IO.File.Delete(_tempSRSFilename)
                End If
            Catch ex As Exception ' best effort
            End Try
            SharedData.SRSFilename = _initialSRSFilename
        End Sub
    End Class

End Namespace
