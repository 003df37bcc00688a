Imports Utility.Extensions
Imports Utility.Progress
Namespace Scripting

    ''' <summary>
    ''' Completes event condition data in a result file for computation, then squeezes the file.
    ''' </summary>
    Public Class CompleteEventCommand
        Inherits Command

        ''' <summary>
        ''' Used both as the XML child element name and, through RoughlyEquals, as the command-line
        ''' key in ExecuteWith. A "ResultFilename=..." argument and a &lt;ResultFilename&gt; element
        ''' therefore fill the same property.
        ''' </summary>
        Public Const sResultFilename = "ResultFilename"
        ''' <summary>
        ''' Public so callers can name this command without an instance. RefreshCommandTypeList
        ''' reads the same string from an instance to key the name map, and XMLSave writes it to the
        ''' Type attribute.
        ''' </summary>
        Public Const CommandNameConst = "CompleteEventConditions"
        ''' <summary>
        ''' Initialised from the constant, so every instance reports the same name, including the
        ''' empty one built by ConstructEmpty.
        ''' </summary>
        Private _CommandName As String = CommandNameConst

        Public Overrides ReadOnly Property CommandName As String
            Get
                Return _CommandName
            End Get
        End Property

        ''' <summary>
        ''' ExecuteWith always overwrites this property, with "" when no argument supplies a path. A
        ''' value given through the constructor therefore does not survive a command-line run.
        ''' </summary>
        Public Property ResultFilename As String
        ''' <summary>
        ''' An empty Units keeps the current unit system.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.DebugMode = False
            Units = ""
        End Sub
        ''' <summary>
        ''' For callers building the command in code, e.g. before ExecuteOutOfProcess. XMLSaveTags
        ''' then writes this filename into the temp command file.
        ''' </summary>
        Public Sub New(resFilename As String)
            MyBase.New()
            Me.DebugMode = False
            Units = ""
            Me.ResultFilename = resFilename
        End Sub

        Public Property DebugMode As Boolean
        ''' <summary>
        ''' Passed unchanged to SharedData.SetUnitsSystem in Execute. ExecuteWith fills it from a
        ''' "Units" key, but neither XMLSaveTags nor XMLLoadTags stores it, so a command loaded from
        ''' a command file keeps the current unit system.
        ''' </summary>
        Public Property Units As String

        ''' <summary>
        ''' If validation fails, it returns before SharedData is changed.
        ''' </summary>
        Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
            ' Replacing Nothing with ProgressReporter.None() lets every later call on prog go
            ' through without a null check.
            If prog Is Nothing Then prog = ProgressReporter.None()
            If Not ValidateArguments(prog) Then
                ' ValidateArguments has already reported the specific problem; this line only adds
                ' which command failed.
                prog.ReportMessage("Error executing: " & CommandName)
                Return
            End If

            prog.ReportMessage("Writing Event Conditions ...")
            ' Only when no projection is loaded, it looks for a .rasmap beside the result file,
            ' after stripping an optional ".tmp". For example, "C:\p\Plan.p01.tmp.hdf" gives
            ' "Plan.p01.tmp", then "Plan.p01", then "C:\p\Plan.rasmap". If that file is missing,
            ' the projection stays unset.
            If SharedData.SRSProjection Is Nothing Then
                Dim tmpFile = IO.Path.GetFileNameWithoutExtension(ResultFilename)
                If tmpFile.RoughlyEndsWith(".tmp") Then
                    tmpFile = IO.Path.GetFileNameWithoutExtension(tmpFile)
                End If
                ' ChangeExtension replaces only the last remaining extension, which is why
                ' "Plan.p01" becomes "Plan.rasmap" rather than "Plan.p01.rasmap". GetDirectoryName
                ' keeps the .rasmap in the result file's folder.
                Dim tmpRasMap = IO.Path.Combine(IO.Path.GetDirectoryName(ResultFilename), IO.Path.ChangeExtension(tmpFile, ".rasmap"))
                If IO.File.Exists(tmpRasMap) Then
                    SharedData.RasMapFilename = tmpRasMap
                    SharedData.SRSFilename = RasMapperCom.GetSRSFromRasmapDoc(SharedData.RasMapDoc, tmpRasMap)
                End If
            End If
            ' The units must be set before RASResults opens the file.
            If String.IsNullOrEmpty(Units) = False Then
                SharedData.SetUnitsSystem(Units)
            End If
            ' ResultFilename is known to exist here, because Execute returned earlier when
            ' validation failed.
            Dim resU As New RASResults(ResultFilename)
            ' A message is written only on success. On False nothing is reported at this level.
            If resU.EventConditions.CompleteForComputations(prog) Then
                prog.ReportMessage("Completed Writing Event Condition Data")
            End If
            ' Squeeze runs even when CompleteForComputations returns False.
            H5Assist.VB.H5Writer.Squeeze(ResultFilename)
        End Sub

        Protected Overrides Sub XMLSaveTags(ele As System.Xml.Linq.XElement)
            ' An empty or Nothing filename writes no child element. Loading that XML back then
            ' leaves ResultFilename unset, and the command fails validation.
            If String.IsNullOrEmpty(Me.ResultFilename) = False Then
                ele.Add(New Xml.Linq.XElement(sResultFilename, Me.ResultFilename))
            End If
        End Sub

        Protected Overrides Sub XMLLoadTags(ele As System.Xml.Linq.XElement)
            ' If no matching element is found, the property keeps whatever value it already had.
            Dim resEle = ele.ElementCaseInsensitive(sResultFilename)
            If resEle Is Nothing = False Then
                Me.ResultFilename = resEle.Value
            End If
        End Sub

        ''' <summary>
        ''' The empty check comes before the existence check, so File.Exists is never called with an
        ''' empty name.
        ''' </summary>
        Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
            If String.IsNullOrEmpty(Me.ResultFilename) Then
                ' Without a reporter the failure is silent, and the caller sees only the False
                ' result.
                If prog Is Nothing Then Return False
                prog.ReportError("No Result Filename set.")
                Return False
            End If
            If IO.File.Exists(Me.ResultFilename) = False Then
                If prog Is Nothing Then Return False
                prog.ReportError("Result Filename does not exist: " & Me.ResultFilename.InDoubleQuotes)
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' A named ResultFilename wins. Otherwise the first existing .hdf or .h5 in otherArgs is
        ''' used. Execute validates again before doing work.
        ''' </summary>
        Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
            ' Starting from "" means ResultFilename ends up empty, not stale, when neither a key
            ' nor a positional argument supplies a path.
            Dim resFn = ""
            For Each kvp In kvpArgs
                ' Keys arrive from ParseExecute with any leading dash removed, so
                ' "-ResultFilename=x" and "ResultFilename=x" both match here.
                If kvp.Key.RoughlyEquals(sResultFilename) Then
                    resFn = kvp.Value
                ElseIf kvp.Key.RoughlyEquals("Units") Then
                    ' Stored only. It takes effect when Execute passes it to SetUnitsSystem before
                    ' opening the results.
                    Me.Units = kvp.Value
                End If
            Next
            If String.IsNullOrEmpty(resFn) Then
                ' Positional fallback. An argument is taken only if the file exists and ends in
                ' .hdf or .h5. For example, with otherArgs {"notes.txt", "C:\p\Plan.p01.hdf"} both
                ' existing, the second is chosen.
                For Each lineArg In otherArgs
                    If IO.File.Exists(lineArg) Then
                        If lineArg.RoughlyEndsWith(".hdf") OrElse lineArg.RoughlyEndsWith(".h5") Then
                            resFn = lineArg
                            Exit For
                        End If
                    End If
                Next
            End If
            Me.ResultFilename = resFn
            ' Validation runs here and again inside Execute. A failure here stops before Execute's
            ' "Error executing" message, so only the specific error is reported.
            If Me.ValidateArguments(prog) Then
                Me.Execute(prog)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Completes a geometry file for computation, loading the projection from a .rasmap when none
    ''' is set.
    ''' </summary>
    Public Class CompleteGeometryCommand
        Inherits Command

        Public Const sGeometryFilename = "GeometryFilename"
        ''' <summary>
        ''' The name "CompleteGeometry" is held only in this field, so the CommandName property is
        ''' the only way to read it.
        ''' </summary>
        Private _CommandName As String = "CompleteGeometry"

        Public Overrides ReadOnly Property CommandName As String
            Get
                Return _CommandName
            End Get
        End Property

        Public Property GeometryFilename As String
        ''' <summary>
        ''' Optional. In VB a Nothing string compares equal to "", so Execute replaces an unset
        ''' value as well as an empty one with the name derived from the geometry file, and stores
        ''' it back here.
        ''' </summary>
        Public Property RasmapFilename As String
        Public Sub New()
            MyBase.New()
            Me.DebugMode = False
        End Sub
        Public Sub New(geomFilename As String)
            MyBase.New()
            Me.DebugMode = False
            Me.GeometryFilename = geomFilename
        End Sub

        Public Property DebugMode As Boolean
        ''' <summary>
        ''' Unlike CompleteEventCommand, the start message is reported before validation. A failed
        ''' validation ends the method with only the errors ValidateArguments reports.
        ''' </summary>
        Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
            If prog Is Nothing Then prog = ProgressReporter.None()
            prog.ReportMessage("Writing Geometry...")
            Dim validation = ValidateArguments(prog)
            If validation Then
                ' The .rasmap is consulted only when no projection is loaded. A RasmapFilename
                ' given while a projection is already set has no effect.
                If SharedData.SRSProjection Is Nothing Then
                    Dim tmpFile = IO.Path.GetFileNameWithoutExtension(GeometryFilename)
                    ' The default name comes from the file name, placed in the geometry's folder. For
                    ' example, "C:\p\Proj.g01.hdf" gives "C:\p\Proj.rasmap".
                    If RasmapFilename = "" Then RasmapFilename = IO.Path.Combine(IO.Path.GetDirectoryName(GeometryFilename), IO.Path.ChangeExtension(tmpFile, ".rasmap"))
                    If IO.File.Exists(RasmapFilename) Then
                        SharedData.RasMapFilename = RasmapFilename
                        SharedData.SRSFilename = RasMapperCom.GetSRSFromRasmapDoc(SharedData.RasMapDoc, RasmapFilename)
                    End If
                End If
                Dim rasGeom As New RASGeometry(GeometryFilename)
                ' On failure with DebugMode on, every process argument from
                ' Environment.GetCommandLineArgs is echoed in quotes, one message each, starting
                ' with the executable path.
                If rasGeom.CompleteForComputations(False, prog) Then
                    prog.ReportMessage("Completed Writing Geometry")
                Else
                    prog.ReportError("Geometry Writer Failed")
                    ' Both constructors set DebugMode to False, and nothing in this class sets it
                    ' to True, so this branch runs only when a caller sets the property.
                    If Me.DebugMode Then
                        prog.ReportMessage("Geometry Writer command line arguments:")
                        For Each arg In Environment.GetCommandLineArgs
                            prog.ReportMessage(arg.InDoubleQuotes & " ")
                        Next
                    End If
                End If
            End If
        End Sub

        Protected Overrides Sub XMLSaveTags(ele As System.Xml.Linq.XElement)
            ' Only GeometryFilename is written; RasmapFilename is not. A command run from a
            ' command file therefore falls back to the .rasmap name derived in Execute.
            If String.IsNullOrEmpty(Me.GeometryFilename) Then Return
            ele.Add(New Xml.Linq.XElement(sGeometryFilename, Me.GeometryFilename))
        End Sub

        Protected Overrides Sub XMLLoadTags(ele As System.Xml.Linq.XElement)
            Dim geoEle = ele.ElementCaseInsensitive(sGeometryFilename)
            If geoEle Is Nothing = False Then
                Me.GeometryFilename = geoEle.Value
            End If
        End Sub

        ''' <summary>
        ''' The command-line key is "GeomFilename", while the XML tag is "GeometryFilename". Named
        ''' values win. After that, the first existing .hdf or .h5 becomes the geometry and the
        ''' first existing .rasmap the rasmap. Execute performs validation.
        ''' </summary>
        Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
            For Each kvp In kvpArgs
                If kvp.Key.RoughlyEquals("GeomFilename") Then
                    Me.GeometryFilename = kvp.Value
                ElseIf kvp.Key.RoughlyEquals("RasMapFilename") Then
                    Me.RasmapFilename = kvp.Value
                End If
            Next
            ' Or evaluates both sides, and the scan runs when either value is missing. Inside it,
            ' only empty properties are filled, so named values are never replaced. For example,
            ' existing files {"a.hdf", "b.rasmap", "c.hdf"} give geometry "a.hdf" and rasmap
            ' "b.rasmap".
            If String.IsNullOrEmpty(GeometryFilename) Or String.IsNullOrEmpty(RasmapFilename) Then
                For Each ln In otherArgs
                    If IO.File.Exists(ln) Then
                        If ln.RoughlyEndsWith(".hdf") OrElse ln.RoughlyEndsWith(".h5") Then
                            If String.IsNullOrEmpty(GeometryFilename) Then
                                GeometryFilename = ln
                            End If
                            ' Skips the .rasmap test for HDF paths. A path ending in .hdf or .h5
                            ' cannot also end in .rasmap, so only the check is saved.
                            Continue For
                        ElseIf ln.RoughlyEndsWith(".rasmap") Then
                            If String.IsNullOrEmpty(RasmapFilename) Then
                                RasmapFilename = ln
                            End If
                        End If
                    End If
                Next
            End If
            Me.Execute(prog)
        End Sub

        ''' <summary>
        ''' Needs a non-null prog. Execute supplies ProgressReporter.None() when none is given.
        ''' </summary>
        Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
            If String.IsNullOrEmpty(GeometryFilename) Then
                prog.ReportError("Error: Geometry Filename was not specified.")
                Return False
            End If
            If IO.File.Exists(GeometryFilename) = False Then
                prog.ReportError("Error: Geometry Filename " & GeometryFilename.InDoubleQuotes & " does not exist.")
                Return False
            End If
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Creates an empty geometry file. Validation refuses an existing file, so it never overwrites
    ''' one.
    ''' </summary>
    Public Class CreateGeometryCommand
        Inherits Command

        ''' <summary>
        ''' The same text as CompleteGeometryCommand's XML tag, but here it is the command-line key,
        ''' e.g. "GeometryFilename=C:\p\New.g01.hdf".
        ''' </summary>
        Public Const sGeometryFile = "GeometryFilename"
        Public Const sGeometryTitle = "Title"
        Public Const sUnitSystem = "UnitSystem"
        Public Const sCommandName = "CreateGeometry"
        Private _CommandName As String = sCommandName
        ''' <summary>
        ''' The unit system is USCustomary unless "si" is passed.
        ''' </summary>
        Public Sub New()
            ' Set in the constructor, so both the instance built by ConstructEmpty and a run with
            ' no UnitSystem argument use USCustomary.
            UnitSystem = SharedData.EnumUnits.USCustomary
        End Sub


        Public Overrides ReadOnly Property CommandName As String
            Get
                Return _CommandName
            End Get
        End Property

        Public Property GeometryFilename As String
        Public Property GeometryTitle As String
        Public Property UnitSystem As SharedData.EnumUnits

        Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
            If prog Is Nothing Then prog = ProgressReporter.None()
            If Not ValidateArguments(prog) Then
                Return
            Else
                Compute(prog)
            End If
        End Sub

        ''' <summary>
        ''' The same flow as Execute, with the named arguments copied in first. otherArgs is not
        ''' read, so this command takes only key=value arguments.
        ''' </summary>
        Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
            If prog Is Nothing Then prog = ProgressReporter.None()
            ParseImportArgs(kvpArgs)
            If Not ValidateArguments(prog) Then
                Return
            Else
                Compute(prog)
            End If
        End Sub

        Private Sub Compute(prog As ProgressReporter)
            ' Runs only after validation, so the file is absent and the title non-empty at this
            ' point. prog is not passed on to CreateEmpty.
            RasGeometry.CreateEmpty(Me.GeometryFilename, Me.GeometryTitle, Me.UnitSystem)
        End Sub

        Private Sub ParseImportArgs(kvpArgs As Dictionary(Of String, String))
            For Each kvp In kvpArgs
                ' Keys that match none of the three names are ignored without a message. For a
                ' repeated key, the dictionary has already kept only the last value.
                If kvp.Key.RoughlyEquals(CreateGeometryCommand.sGeometryFile) Then
                    Me.GeometryFilename = kvp.Value
                ElseIf kvp.Key.RoughlyEquals(CreateGeometryCommand.sGeometryTitle) Then
                    Me.GeometryTitle = kvp.Value
                ElseIf kvp.Key.RoughlyEquals(CreateGeometryCommand.sUnitSystem) Then
                    ' Only "si" selects SI units. "usc", "uscustomary" and any unrecognised value
                    ' all give USCustomary.
                    If kvp.Value.RoughlyEquals("si") Then
                        Me.UnitSystem = SharedData.EnumUnits.SIUnits
                    ElseIf kvp.Value.RoughlyEquals("usc") OrElse kvp.Value.RoughlyEquals("uscustomary") Then
                        Me.UnitSystem = SharedData.EnumUnits.USCustomary
                    Else
                        Me.UnitSystem = SharedData.EnumUnits.USCustomary
                    End If
                End If
            Next
        End Sub

        Protected Overrides Sub XMLSaveTags(ele As System.Xml.Linq.XElement)
            Throw New NotImplementedException()
        End Sub

        Protected Overrides Sub XMLLoadTags(ele As System.Xml.Linq.XElement)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Has a side effect: a missing title is replaced with a default and written back. It must
        ''' therefore run before Compute.
        ''' </summary>
        Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
            If prog Is Nothing Then prog = ProgressReporter.None()
            If String.IsNullOrEmpty(Me.GeometryFilename) Then
                prog.ReportError(sGeometryFile.InSingleQuotes & " not defined.")
                Return False
            End If
            ' The existence check runs before the title default, so a rejected run leaves
            ' GeometryTitle unchanged.
            If IO.File.Exists(Me.GeometryFilename) Then
                prog.ReportError(Me.GeometryFilename.InSingleQuotes & " already exists - please delete the file if you intend to overwrite it.")
                Return False
            End If
            If String.IsNullOrEmpty(Me.GeometryTitle) Then
                Dim tmp = "Geometry Title"
                prog.ReportWarning(sGeometryTitle.InSingleQuotes & " not defined, using '" & tmp & "'")
                Me.GeometryTitle = tmp
            End If
            Return True
        End Function
    End Class

End Namespace
