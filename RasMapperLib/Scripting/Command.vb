' Defines the base type for scriptable commands that can be created by name, saved to and loaded
' from XML, and run here or in a separate process. A shared constructor scans the assemblies
' loaded at that moment for concrete subclasses, builds one of each through its parameterless
' constructor and records the type under its CommandName. Command-line input is resolved either to
' a command file, which is loaded and executed, or to a name plus key=value pairs and loose
' arguments passed to the subclass's ExecuteWith. Out-of-process runs save the command's XML to a
' temp file and start RasProcess.exe with a -CommandFile= argument pointing to it.
Imports System.Xml.Linq
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks
Imports System.Reflection
Imports Utility
Imports Utility.Extensions
Imports Utility.Processes
Imports Utility.Systems.XMLExtensions
Imports Utility.Progress
Namespace Scripting

    Public MustInherit Class Command

        Public Const XMLTag = "Command"
        Private Const XMLTypeTag = "Type"

        ''' <summary>
        ''' Resolved once, beside the executing assembly, so RasProcess.exe must ship in the same
        ''' folder as this library.
        ''' </summary>
        Public Shared RASProcessEXE As String
        ''' <summary>
        ''' Runs before any shared member is first used, so the name map is filled before any
        ''' lookup; types in assemblies loaded later are found only after another
        ''' RefreshCommandTypeList call.
        ''' </summary>
        Shared Sub New()
            RefreshCommandTypeList()
            RASProcessEXE = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "RasProcess.exe")
        End Sub

        ''' <summary>
        ''' Argument prefixes, all matched case-insensitively by ParseExecute.
        ''' </summary>
        Public Const ArgCommandFile = "-CommandFile="
        Public Const ArgCommand = "-Command="
        Public Const ArgDebug = "-debug"
        ''' <summary>
        ''' Protected, yet registration and lookup need each concrete subclass to expose a public
        ''' parameterless constructor, because GetConstructor(Type.EmptyTypes) searches only public
        ''' ones.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Serves both as the registry key and as the XML Type attribute, so it must be stable and
        ''' unique ignoring case; with duplicates, the type registered last wins.
        ''' </summary>
        Public MustOverride ReadOnly Property CommandName As String

        ''' <summary>
        ''' Validate arguments to be able to Execute.
        ''' If the arguments are valid return true; else false.
        ''' </summary>
        Public MustOverride Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
        Public MustOverride Sub Execute(Optional prog As ProgressReporter = Nothing)
        ''' <summary>
        ''' A fresh instance is built for each call, and an unknown name is reported to the progress
        ''' reporter instead of thrown.
        ''' </summary>
        Public Shared Sub ExecuteWith(cmdName As String, kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
            Dim cmd = TryConstructFromCommandName(cmdName)
            If cmd Is Nothing Then
                If prog Is Nothing Then prog = ProgressReporter.None()
                prog.ReportError("Could not find command " & cmdName.InDoubleQuotes())
            Else
                cmd.ExecuteWith(kvpArgs, otherArgs, prog)
            End If
        End Sub
        Public MustOverride Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)

        ''' <summary>
        ''' Not available as a command. Use command file instead
        ''' </summary>
        Public Sub ExecuteOutOfProcess(showWindow As Boolean, Optional prog As ProgressReporter = Nothing)
            ' The prog argument is not passed on; a temp-file delete that fails is swallowed so
            ' cleanup never raises after the run.
            Dim ele = XMLSave()
            Dim tmp = System.IO.Path.GetTempFileName()
            ele.Save(tmp)
            ProcessHelper.Run(RasProcessEXE, MakeCommandFileArgs(tmp), showWindow, Nothing)
            Try
                System.IO.File.Delete(tmp)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Three passes: debug mode is set first so it applies whatever follows, then the first
        ''' -CommandFile= argument wins and returns at once, ignoring the rest, and only otherwise
        ''' are the name and arguments collected.
        ''' </summary>
        Public Shared Sub ParseExecute(args() As String, Optional prog As ProgressReporter = Nothing)
            If prog Is Nothing Then prog = ProgressReporter.None()
            For Each arg In args
                If arg.Equals(ArgDebug, StringComparison.InvariantCultureIgnoreCase) Then SharedData.DebugMode = True
            Next
            For Each arg In args
                If arg.StartsWith(ArgCommandFile, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim cmdFile = arg.Substring(ArgCommandFile.Length)
                    If File.Exists(cmdFile) Then
                        Dim cmd = Command.XMLLoad(cmdFile)
                        If cmd Is Nothing Then
                            Throw New Exception("Command file could not be parsed.")
                        End If
                        ' A command-file run reports to the console rather than to prog.
                        cmd.Execute(ProgressReporter.ConsoleWrite(True))
                        Return
                    Else
                        Throw New Exception("File not found: " & cmdFile)
                    End If
                End If
            Next
            Dim cmdName = ""
            Dim kvpArgs As New Dictionary(Of String, String)
            Dim otherArgs As New List(Of String)
            For Each arg In args
                If arg.StartsWith(ArgCommand, StringComparison.InvariantCultureIgnoreCase) Then
                    cmdName = arg.Substring(ArgCommand.Length)
                ElseIf arg.Contains("=") Then
                    ' Empty pieces are dropped, so -Geometry=a.g01 gives two parts, while both
                    ' Key=a=b (three parts) and Key= (one part) reach the throw below.
                    Dim kvp = arg.Split("=".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    If kvp Is Nothing OrElse kvp.Length <> 2 Then
                        Throw New NotImplementedException()
                    End If
                    Dim key = kvp(0)
                    ' One leading dash and one quote at each end are stripped separately, so
                    ' -Geometry="x.g01" stores Geometry -> x.g01; a repeated key keeps its last
                    ' value.
                    If key.StartsWith("-") Then key = key.Substring(1)
                    Dim value = kvp(1)
                    If value.StartsWith("""") Then value = value.Substring(1)
                    If value.EndsWith("""") Then value = value.Substring(0, value.Length - 1)
                    kvpArgs(key) = value
                ElseIf Not arg.Equals(ArgDebug, StringComparison.InvariantCultureIgnoreCase) Then
                    otherArgs.Add(arg)
                End If
            Next
            ' With no -Command=, the first argument other than -debug is taken as the name if it
            ' has no '='. An args array with no such argument makes First throw.
            If String.IsNullOrEmpty(cmdName) Then
                Dim firstArg = args.First(Function(a) Not a.Equals(ArgDebug, StringComparison.InvariantCultureIgnoreCase))
                If Not firstArg.Contains("=") Then
                    cmdName = firstArg
                    ' The third pass had added the name to otherArgs because it has no '=', so its
                    ' first occurrence is removed here.
                    otherArgs.Remove(cmdName)
                Else
                    'error, no command
                    Throw New Exception("Command not found.")
                End If
            End If
            ExecuteWith(cmdName, kvpArgs, otherArgs, prog)
        End Sub

        Public Shared Sub ParseExecute(cmdLineArgs As String, Optional prog As ProgressReporter = Nothing)
            Dim inQuotes As Boolean = False
            ' The predicate marks split points; inQuotes is captured and flips at each double
            ' quote, so spaces inside quotes don't split: Cmd -A="x y" z gives Cmd, -A="x y", z.
            ' Empty pieces from repeated spaces are then discarded.
            Dim args = cmdLineArgs.Split(Function(c)
                                             If c = """" Then inQuotes = Not inQuotes
                                             Return Not inQuotes AndAlso c = " "c
                                         End Function
                                            ).Select(Function(arg) arg.Trim.TrimMatchingQuotes("""")).
                                            Where(Function(arg) Not String.IsNullOrEmpty(arg)).
                                            ToArray()
            ParseExecute(args, prog)
        End Sub

        ''' <summary>
        ''' Quoting the path keeps a path with spaces in one argument when it is passed as
        ''' command-line text.
        ''' </summary>
        Public Shared Function MakeCommandFileArgs(filename As String) As String
            Return ArgCommandFile & filename.InDoubleQuotes
        End Function

        ''' <summary>
        ''' The returned task is the process task, not the continuation, so it may complete before
        ''' the temp file is deleted.
        ''' </summary>
        Public Function ExecuteOutOfProcessAsync(Optional prog As ProgressReporter = Nothing) As Task
            Dim ele = XMLSave()
            Dim tmp = System.IO.Path.GetTempFileName()
            ele.Save(tmp)
            Dim tsk As Task = ProcessHelper.RunAsync(RasProcessEXE, MakeCommandFileArgs(tmp), Nothing)
            tsk.ContinueWith(Sub()
                                 Try
                                     System.IO.File.Delete(tmp)
                                 Catch ex As Exception
                                 End Try
                             End Sub)
            Return tsk
        End Function

        ''' <summary>
        ''' The root element is always named Command, carries the command name in its Type attribute
        ''' and receives child tags from the subclass; XMLLoad reverses this through the name map.
        ''' </summary>
        Public Function XMLSave() As XElement
            Dim ele As New XElement(XMLTag)
            ele.SetAttributeValue(XMLTypeTag, CommandName)
            XMLSaveTags(ele)
            Return ele
        End Function

        Protected MustOverride Sub XMLSaveTags(ele As XElement)

        ''' <summary>
        ''' Exceptions from XElement.Load propagate, while the element overload below returns
        ''' Nothing for input it cannot resolve.
        ''' </summary>
        Public Shared Function XMLLoad(file As String) As Command
            Return XMLLoad(XElement.Load(file))
        End Function
        Public Shared Function XMLLoad(el As XElement) As Command
            ' The element name itself is not checked; only the Type attribute decides which class
            ' is built.
            Dim typeAttr = el.Attribute(XMLTypeTag)
            If typeAttr Is Nothing Then Return Nothing
            Dim typeName = typeAttr.Value
            If String.IsNullOrEmpty(typeName) Then Return Nothing
            Dim cmd = TryConstructFromCommandName(typeName)
            If cmd Is Nothing Then
                Return Nothing
            Else
                cmd.XMLLoadTags(el)
                Return cmd
            End If
        End Function

        Protected MustOverride Sub XMLLoadTags(ele As XElement)


#Region "Commands"
        Private Shared _commandNameMap As Dictionary(Of String, Type)
        Public Shared Sub RefreshCommandTypeList()
            ' Replaced wholesale on each refresh; case-insensitive, so computepropertytables finds
            ' ComputePropertyTables.
            _commandNameMap = New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
            Dim lst = AppDomain.CurrentDomain.GetAssemblies.SelectMany(
                Function(asm As Assembly)
                    Return asm.GetTypes.Where(Function(t As Type) t.IsClass AndAlso
                                                                             Not t.IsAbstract AndAlso
                                                                             t.IsSubclassOf(GetType(Command))
                                              )
                End Function).ToList

            For Each cmdType In lst
                ' Each type is instantiated once only to read its CommandName, so its
                ' parameterless constructor runs during registration, and a failure here breaks
                ' the shared constructor.
                Dim cmd = ConstructEmpty(cmdType)
                _commandNameMap(cmd.CommandName) = cmdType
            Next
        End Sub

        Private Shared Function ConstructEmpty(cmdType As Type) As Command
            Dim cnst = cmdType.GetConstructor(Type.EmptyTypes)
            If cnst Is Nothing Then Throw New Exception($"Command type {cmdType.FullName} needs an explicit empty constructor.")
            Dim cmd = TryCast(cnst.Invoke({}), Command)
            If cmd Is Nothing Then Throw New Exception($"Command type {cmdType.FullName} could not be constructed with an explicit empty constructor.")
            Return cmd
        End Function

        ''' <summary>
        ''' Returns a new instance on each call, or Nothing for an unknown name; a Nothing name
        ''' makes TryGetValue throw ArgumentNullException.
        ''' </summary>
        Public Shared Function TryConstructFromCommandName(cmdName As String) As Command
            Dim cmdType As Type = Nothing
            If _commandNameMap.TryGetValue(cmdName, cmdType) Then
                Return ConstructEmpty(cmdType)
            Else
                Return Nothing
            End If
        End Function

#End Region


    End Class

End Namespace
