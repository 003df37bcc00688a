' Holds one time-varying result (water surface or velocity) on a copy of the parent mesh, stored
' in an HDF5 file with a companion text file. The kind of result depends only on the file's base
' name: fort63 means water surface and fort64 means velocity, compared case-insensitively. Loading
' copies the mesh from the owning SMSFeatureLayer and reads the Times dataset to list the profile
' names. Saving samples a RAS result at every mesh point for each time step through a renderer,
' writes the values, times and per-step max and min, then rereads the H5 file to write fort.63 or
' fort.64. The profile index uses -1, Integer.MinValue and Integer.MaxValue to mean none, min and
' max.
Imports System.Text
Imports H5Assist
Imports Utility.Extensions

Public Class SMSResultLayer
    Inherits TinFeatureLayer
    Implements IAnimatingLayer

    ''' <summary>
    ''' These paths are used both when writing and when reading, so renaming one stops files written
    ''' with the old path from loading.
    ''' </summary>
    Private Const WaterSurfaceTimesDataset As String = "Datasets/Water Surface Elevation (63)/Times"
    Private Const WaterSurfaceValuesDataset As String = "Datasets/Water Surface Elevation (63)/Values"
    Private Const WaterSurfaceMaxDataset As String = "Datasets/Water Surface Elevation (63)/Maxs"
    Private Const WaterSurfaceMinDataset As String = "Datasets/Water Surface Elevation (63)/Mins"
    Private Const VelocityMagTimesDataset As String = "Datasets/Depth-averaged Velocity (64) mag/Times"
    Private Const VelocityMagValuesDataset As String = "Datasets/Depth-averaged Velocity (64) mag/Values"
    Private Const VelocityMagMaxDataset As String = "Datasets/Depth-averaged Velocity (64) mag/Maxs"
    Private Const VelocityMagMinDataset As String = "Datasets/Depth-averaged Velocity (64) mag/Mins"
    Private Const VelocityTimesDataset As String = "Datasets/Depth-averaged Velocity (64)/Times"
    Private Const VelocityValuesDataset As String = "Datasets/Depth-averaged Velocity (64)/Values"
    Private Const VelocityMaxDataset As String = "Datasets/Depth-averaged Velocity (64)/Maxs"
    Private Const VelocityMinDataset As String = "Datasets/Depth-averaged Velocity (64)/Mins"

    ''' <summary>
    ''' SMSFeatureLayer matches child layers against these names, and IsWaterSurfaceFile and
    ''' IsVelocityFile test the same base names.
    ''' </summary>
    Public Const WaterSurfaceFilename As String = "fort63.h5"
    Public Const VelocityFilename As String = "fort64.h5"

    ''' <summary>
    ''' Stays Nothing until ProcessFileInfo succeeds, then holds one string per time step.
    ''' </summary>
    Private _availableProfiles As List(Of String)
    ''' <summary>
    ''' Starts at -1 (none); ProcessFileInfo sets it to 0 once times have been read.
    ''' </summary>
    Private _currentProfileIndex As Integer = -1
    ''' <summary>
    ''' Parent layer whose feature 0 supplies the mesh geometry.
    ''' </summary>
    Private _smsMeshDefinition As SMSFeatureLayer

    ''' <summary>
    ''' Nothing in this class changes this field, so CanProvideMinMax reports False even though max
    ''' and min datasets are written.
    ''' </summary>
    Private _CanProvideMinMax As Boolean = False
    Private _CanAnimate As Boolean = True

    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property

    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return _CanAnimate
        End Get
    End Property

    Public ReadOnly Property IsProfile() As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' True only for a real time-step index, never for the min, max or none markers.
            Return _currentProfileIndex >= 0 AndAlso _currentProfileIndex < Me.AvailableProfiles.Count
        End Get
    End Property


    Public ReadOnly Property IsMinProfile() As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return _currentProfileIndex = Integer.MinValue
        End Get
    End Property

    Public ReadOnly Property IsMaxProfile() As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return _currentProfileIndex = Integer.MaxValue
        End Get
    End Property

    Public ReadOnly Property IsNullProfile() As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return _currentProfileIndex = -1
        End Get
    End Property


    ''' <summary>
    ''' Set to Integer.MaxValue for Max profile.
    ''' Set to Integer.MinValue for Min profile.
    ''' Set to -1 for "None"
    ''' </summary>
    Public Property CurrentProfileIndex() As Integer
        Get
            Return _currentProfileIndex
        End Get
        Set(value As Integer)
            ' Any other value collapses to -1; with 3 profiles, both 5 and -2 end up as none.
            If value >= 0 AndAlso value < Me.AvailableProfiles.Count Then
                _currentProfileIndex = value
            ElseIf value = Integer.MinValue OrElse value = Integer.MaxValue Then
                _currentProfileIndex = value
            Else
                _currentProfileIndex = -1
            End If
        End Set
    End Property


    Public ReadOnly Property CurrentProfileName() As String
        Get
            If _currentProfileIndex = Integer.MinValue Then
                Return "Min"
            ElseIf _currentProfileIndex = Integer.MaxValue Then
                Return "Max"
            ElseIf _currentProfileIndex >= 0 AndAlso _currentProfileIndex < Me.AvailableProfiles.Count Then
                ' A time step is named by its stored time.
                Return Me.AvailableProfiles(_currentProfileIndex)
            Else
                Return "None"
            End If
        End Get
    End Property

    Public ReadOnly Property AvailableProfiles() As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            Return Me._availableProfiles
        End Get
    End Property

    Public Sub New(smsLayer As SMSFeatureLayer, fortH5Filename As String)
        ' The layer name comes from the file name, so ".../FORT64.h5" gives "Velocity".
        MyBase.New(WaterSurfaceOrVelocityFile(fortH5Filename), fortH5Filename)

        _smsMeshDefinition = smsLayer
    End Sub

    Public Shared Function CreateVelocityLayer(smsLayer As SMSFeatureLayer, correspondingResult As RASResults, meshIdx As Integer, guid As String) As SMSResultLayer
        ' The H5 file is always placed beside the parent's grid file, whatever path the parent was
        ' loaded from.
        Dim vFilename As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(smsLayer.SourceFilename), VelocityFilename)
        Dim velocityLayer As New SMSResultLayer(smsLayer, vFilename)
        velocityLayer.SaveToSMSResultFile(correspondingResult, meshIdx, guid)
        Return velocityLayer

    End Function

    Public Shared Function CreateWaterSurfaceLayer(smsLayer As SMSFeatureLayer, correspondingResult As RASResults, meshIdx As Integer, guid As String) As SMSResultLayer
        Dim wsFilename As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(smsLayer.SourceFilename), WaterSurfaceFilename)
        Dim wsLayer As New SMSResultLayer(smsLayer, wsFilename)
        wsLayer.SaveToSMSResultFile(correspondingResult, meshIdx, guid)
        Return wsLayer
    End Function

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Me.AddAutoNameColumn()
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        If _smsMeshDefinition IsNot Nothing AndAlso _smsMeshDefinition.FeatureCount <> 0 Then
            ' The mesh is copied from the parent, so points keep the same order and each stored
            ' per-point value lines up with a parent vertex. The profile list is read only after
            ' that.
            Me.AddFeature(_smsMeshDefinition.Tin(0).Copy())
            Me.SetFeatureName(0, _smsMeshDefinition.GetFeatureName(0))
            EnsureFileInfo()
        End If


    End Sub

    Private Sub EnsureFileInfo()
        ' The file is parsed only while the list is Nothing, and a failed parse leaves it Nothing,
        ' so a later call tries again.
        If Me._availableProfiles Is Nothing Then
            ' THis should trigger loading it
            _availableProfiles = ProcessFileInfo()
            If _availableProfiles Is Nothing Then
                ErrorMessage = "Could not parse " + SourceFilename
            End If
        End If
    End Sub

    Private Function ProcessFileInfo() As List(Of String)

        ' Returns Nothing for a missing file, a name that is neither fort63 nor fort64, a missing
        ' Times dataset, or any exception while reading.
        If Not System.IO.File.Exists(SourceFilename) Then
            Return Nothing
        End If

        Dim times() As Double = Nothing
        Try
            Using reader As New H5Assist.VB.H5Reader(SourceFilename)
                If IsWaterSurfaceFile(SourceFilename) Then
                    If Not reader.ExistsAsDataset(WaterSurfaceTimesDataset) Then
                        Return Nothing
                    End If
                    reader.ReadDataset(WaterSurfaceTimesDataset, times)
                ElseIf IsVelocityFile(SourceFilename) Then
                    If Not reader.ExistsAsDataset(VelocityTimesDataset) Then
                        Return Nothing
                    End If
                    reader.ReadDataset(VelocityTimesDataset, times)
                Else
                    Return Nothing
                End If

            End Using
        Catch ex As Exception
            Return Nothing
        End Try
        ' At this point, file should be good
        Me._currentProfileIndex = 0
        Dim profiles As New List(Of String)
        For i As Integer = 0 To times.Count - 1
            ' Profile names are the times in default number format. TrySetProfile finds them with
            ' an exact IndexOf, so the format must stay the same.
            profiles.Add(times(i).ToString)
        Next
        Return profiles

    End Function

    Public Function SaveToSMSResultFile(correspondingResult As RASResults, meshIdx As Integer, guid As String) As Boolean
        Dim area As RASD2FlowArea = correspondingResult.Geometry.D2FlowArea
        Dim terrain As TerrainLayer = correspondingResult.Geometry.Terrain
        ' The terrain check applies to both kinds, although only the velocity branch samples
        ' terrain elevations.
        If terrain Is Nothing OrElse Not terrain.AllSourceFilesExist Then
            Return False
        End If

        ' Exactly one mesh feature is required, and its points are where results are sampled.
        If FeatureCount() <> 1 Then
            Return False
        End If

        Dim meshTin As Tin = Me.Tin(0)

        ' SMS times are in seconds since simulation start, so we have to compute
        Dim times() As Double = correspondingResult.ProfileSimulationTimes.ToArray()

        ' Times are made relative to the first and multiplied by 86400: 0.5 and 0.75 become 0 and
        ' 21600. An empty list of times throws at times(0).
        Dim simStart As Double = times(0)

        For i As Integer = 0 To times.Count - 1
            times(i) = (times(i) - simStart) * 24 * 60 * 60
        Next

        ' The old file is deleted before the writer opens, so no datasets from a previous save
        ' remain.
        If System.IO.File.Exists(Me.SourceFilename) Then
            System.IO.File.Delete(Me.SourceFilename)
        End If

        Using writer As New VB.H5Writer(Me.SourceFilename)
            ' Add the file properties
            writer.WriteArray("/File Type", New String() {"Xmdf"})
            writer.WriteArray("/File Version", New Single() {1.9F})
            ' The root and /Datasets entries are the same for both kinds of file.
            Dim datasetGroupName As String = "/Datasets"
            writer.CreateGroup(datasetGroupName)
            writer.WriteAttribute(datasetGroupName, "Grouptype", New String() {"MULTI DATASETS"})
            writer.WriteArray(datasetGroupName + "/GUID", {guid})

            If IsWaterSurfaceFile(Me.SourceFilename) Then
                Dim wsGroup As String = datasetGroupName + "/Water Surface Elevation (63)"
                writer.CreateGroup(wsGroup)
                ' New Integer(0) {} is a one-element array holding 0.
                writer.WriteAttribute(wsGroup, "Data Type", New Integer(0) {})
                writer.WriteAttribute(wsGroup, "DatasetCompression", New Integer() {-1})
                Dim units As String
                If SharedData.Units = SharedData.EnumUnits.SIUnits Then
                    units = "m"
                Else
                    units = "ft"
                End If
                writer.WriteAttribute(wsGroup, "DatasetUnits", New String() {units})
                writer.WriteAttribute(wsGroup, "Grouptype", New String() {"DATASET SCALAR"})
                writer.WriteAttribute(wsGroup, "TimeUnits", New String() {"Seconds"})

                Dim wsPropertiesGroupName As String = wsGroup + "/PROPERTIES"
                writer.CreateGroup(wsPropertiesGroupName)
                writer.WriteAttribute(wsPropertiesGroupName, "Grouptype", New String() {"PROPERTIES"})
                writer.WriteArray(wsPropertiesGroupName & "/Object Type", New String() {"MESH2DDATAOBJ"})
                ' -99999 is recorded as the null value; renderer output of -9999 is remapped to it
                ' below.
                Dim nullValue As Single = -99999F
                writer.WriteArray(wsPropertiesGroupName & "/nullvalue", New Single() {nullValue})

                writer.WriteArray(WaterSurfaceTimesDataset, times)

                ' With the times written, we can now go ahead and write the dataset.
                Dim rPts As New RASGeometryMapPoints(correspondingResult.Geometry)
                ' Each mesh point is mapped to the RAS geometry once, and every time step reuses
                ' that mapping.
                rPts.ComputeForPoints(meshTin, False, Nothing)
                Dim cache As New H5Assist.Caching.VB.CacheCollection()
                Dim renderer As New Render.WaterSurfaceRenderer(correspondingResult, cache, 0)
                Dim wsd As Single() = Nothing
                ' And write max, min
                Dim max(times.Length - 1) As Single
                Dim min(times.Length - 1) As Single

                ' The dataset has one row per time step and one column per mesh point; AddRow with
                ' index t fills the row for step t.
                writer.Create2dExtendibleDataset(WaterSurfaceValuesDataset, GetType(Single), 1, meshTin.PointMCount())
                For t As Integer = 0 To times.Count - 1
                    ' t is used both as the file's step index and as the result's profile index,
                    ' so row t matches ProfileSimulationTimes(t).
                    renderer.Compute(t, rPts, wsd, Nothing, Nothing)
                    'Replace any -9999 with -99999
                    For i = 0 To wsd.Count - 1
                        If wsd(i) = -9999 Then
                            wsd(i) = -99999
                        End If
                    Next
                    writer.AddRow(WaterSurfaceValuesDataset, wsd, t)

                    ' Null points are left out of max and min. If every point is null, both stay
                    ' at their seed values and are written as -99999; values {-99999, 3.2, 4.1}
                    ' give max 4.1 and min 3.2.
                    Dim curMax As Single = Single.MinValue
                    Dim curMin As Single = Single.MaxValue
                    For i As Integer = 0 To meshTin.PointMCount() - 1
                        Dim curWSEL = wsd(i)
                        If curWSEL <> -99999 Then
                            If curWSEL > curMax Then
                                curMax = curWSEL
                            End If
                            If curWSEL < curMin Then
                                curMin = curWSEL
                            End If
                        End If
                    Next

                    If curMax = Single.MinValue Then
                        max(t) = -99999
                    Else
                        max(t) = curMax
                    End If
                    If curMin = Single.MaxValue Then
                        min(t) = -99999
                    Else
                        min(t) = curMin
                    End If
                Next

                writer.WriteArray(WaterSurfaceMaxDataset, max)
                writer.WriteArray(WaterSurfaceMinDataset, min)
            ElseIf IsVelocityFile(Me.SourceFilename) Then
                ' Write a scalar velocity (aka depth average velocity mag)
                Dim wsGroup As String = datasetGroupName + "/Depth-averaged Velocity (64)"
                ' The vector group holds vx and vy, and the "mag" group holds the scalar speed.
                ' Both groups get the same times, units and max/min arrays.
                Dim vGroup As String = datasetGroupName + "/Depth-averaged Velocity (64) mag"
                writer.CreateGroup(wsGroup)
                writer.CreateGroup(vGroup)

                writer.WriteArray(VelocityTimesDataset, times)
                writer.WriteArray(VelocityMagTimesDataset, times)
                writer.WriteAttribute(wsGroup, "Data Type", New Integer(0) {})
                writer.WriteAttribute(vGroup, "Data Type", New Integer(0) {})
                writer.WriteAttribute(wsGroup, "DatasetCompression", New Integer() {-1})
                writer.WriteAttribute(vGroup, "DatasetCompression", New Integer() {-1})
                Dim units As String
                If SharedData.Units = SharedData.EnumUnits.SIUnits Then
                    units = "m/s"
                Else
                    units = "f/s"
                End If
                writer.WriteAttribute(wsGroup, "DatasetUnits", New String() {units})
                writer.WriteAttribute(vGroup, "DatasetUnits", New String() {units})
                writer.WriteAttribute(wsGroup, "Grouptype", New String() {"DATASET VECTOR"})
                writer.WriteAttribute(vGroup, "Grouptype", New String() {"DATASET SCALAR"})
                writer.WriteAttribute(wsGroup, "TimeUnits", New String() {"Seconds"})
                writer.WriteAttribute(vGroup, "TimeUnits", New String() {"Seconds"})

                Dim wsPropertiesGroupName As String = wsGroup + "/PROPERTIES"
                Dim vPropertiesGroupName As String = vGroup + "/PROPERTIES"
                writer.CreateGroup(wsPropertiesGroupName)
                writer.CreateGroup(vPropertiesGroupName)
                writer.WriteAttribute(wsPropertiesGroupName, "Grouptype", New String() {"PROPERTIES"})
                writer.WriteAttribute(vPropertiesGroupName, "Grouptype", New String() {"PROPERTIES"})
                writer.WriteArray(wsPropertiesGroupName & "/Object Type", New String() {"MESH2DDATAOBJ"})
                writer.WriteArray(vPropertiesGroupName & "/Object Type", New String() {"MESH2DDATAOBJ"})
                Dim nullValue As Single = -99999F
                writer.WriteArray(wsPropertiesGroupName & "/nullvalue", New Single() {nullValue})
                writer.WriteArray(vPropertiesGroupName & "/nullvalue", New Single() {nullValue})

                Dim velRPts As New RASGeometryMapPoints(correspondingResult.Geometry)
                velRPts.ComputeForPoints(meshTin, False, Nothing)
                Dim velCache As New H5Assist.Caching.VB.CacheCollection()
                Dim velRenderer As New Render.VelocityRenderer(correspondingResult, velCache)
                Dim scalarVel As Single() = Nothing
                Dim vxRecord As Single() = Nothing
                Dim vyRecord As Single() = Nothing
                ' And write max, min
                Dim max(times.Length - 1) As Single
                Dim min(times.Length - 1) As Single


                writer.Create2dExtendibleDataset(VelocityMagValuesDataset, GetType(Single), 1, meshTin.PointMCount())
                ' The components for all steps are kept in memory as steps × points × 2 and
                ' written once after the loop, while magnitude rows are written one step at a
                ' time.
                Dim twoDResults(0 To times.Length - 1, 0 To meshTin.PointMCount() - 1, 0 To 1) As Single
                ' Terrain elevations at the mesh points are computed once and passed to the
                ' velocity renderer for every step.
                Dim elevs As Single() = terrain.ComputePointElevations(meshTin, True)


                For t As Integer = 0 To times.Count - 1
                    velRenderer.Compute(t, velRPts, elevs, vxRecord, vyRecord, scalarVel, Nothing)

                    'Replace any -9999 with 0
                    For i = 0 To scalarVel.Count - 1
                        ' Null velocities become 0 rather than -99999, so they are included in max
                        ' and min; a dry point pulls that step's min to 0.
                        If scalarVel(i) = -9999 Then
                            scalarVel(i) = 0
                        End If
                        If vxRecord(i) = -9999 Then
                            vxRecord(i) = 0
                        End If
                        If vyRecord(i) = -9999 Then
                            vyRecord(i) = 0
                        End If
                    Next
                    writer.AddRow(VelocityMagValuesDataset, scalarVel, t)

                    Dim curMax As Single = Single.MinValue
                    Dim curMin As Single = Single.MaxValue
                    For i As Integer = 0 To meshTin.PointMCount() - 1
                        twoDResults(t, i, 0) = vxRecord(i)
                        twoDResults(t, i, 1) = vyRecord(i)
                        Dim curVel = scalarVel(i)
                        If curVel > curMax Then
                            curMax = curVel
                        End If
                        If curVel < curMin Then
                            curMin = curVel
                        End If
                    Next

                    max(t) = curMax
                    min(t) = curMin
                Next

                writer.WriteArray(VelocityValuesDataset, twoDResults)
                writer.WriteArray(VelocityMagMaxDataset, max)
                ' The vector group gets the same max and min arrays as the magnitude group.
                writer.WriteArray(VelocityMaxDataset, max)
                writer.WriteArray(VelocityMagMinDataset, min)
                writer.WriteArray(VelocityMinDataset, min)

            Else
                ' A file name that is neither fort63 nor fort64 returns False after the file has
                ' been created with only its header entries, and no text file is written.
                Return False
            End If
        End Using

        ' Before we exit, also generate the TextFile.
        WriteTheStupidTextFile()
        Return True

    End Function

    ''' <summary>
    ''' Builds the text file only from the H5 file just written, not from in-memory arrays, so it
    ''' must run after the writer is disposed. The output goes to fort.63 or fort.64 in the same
    ''' folder.
    ''' </summary>
    Private Sub WriteTheStupidTextFile()
        ' Write the stupid fort.63 textfile. This should eventually
        ' go to H5 but for now we have to comply with how SMS works.
        Using reader As New VB.H5Reader(Me.SourceFilename)
            Dim textStr As New StringBuilder()
            Dim name As String = GetFeatureName(0)
            ' A fixed default name is used when feature 0 has none.
            If String.IsNullOrEmpty(name) Then
                name = "GARNEMEX-RAS Mesh"
            End If
            ' The name is cut to 24 characters and right-aligned in 32 columns, followed by
            ' GARNEMEX-RAS in 24 and the name again in 24.
            name = name.Substring(0, Math.Min(24, name.Length))
            textStr.Append(name.PadLeft(32))
            textStr.Append("GARNEMEX-RAS".PadLeft(24))
            textStr.Append(name.PadLeft(24))
            textStr.AppendLine()

            If IsWaterSurfaceFile(Me.SourceFilename) Then
                Dim times() As Double = Nothing
                reader.ReadDataset(WaterSurfaceTimesDataset, times)
                ' The increment is taken from the first pair only, and is 0 for a single time
                ' step.
                Dim timeIncrement As Double = If(times.Length > 1, times(1) - times(0), 0)
                Dim wsels(,) As Single = Nothing
                reader.ReadDataset(WaterSurfaceValuesDataset, wsels)

                ' The header line holds the step count, the point count (columns of the values
                ' dataset), a fixed 1800 field, the time increment, and a final 1, which is 2 in
                ' the velocity branch.
                textStr.AppendLine(vbTab & vbTab + times.Count.ToString + vbTab & vbTab + wsels.GetLength(1).ToString + " 1800 " + vbTab + timeIncrement.ToString + vbTab + "1")

                For t = 0 To times.Count - 1
                    ' Each step writes a line with its time and 0-based step index, then one line
                    ' per point with its 1-based index and value.
                    textStr.AppendLine(vbTab + times(t).ToString + vbTab + t.ToString)
                    For p As Integer = 0 To wsels.GetLength(1) - 1
                        textStr.AppendLine(vbTab & vbTab & (p + 1).ToString & vbTab & wsels(t, p).ToString)
                    Next
                Next

                Dim textFilename As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.SourceFilename), "fort.63")
                If System.IO.File.Exists(textFilename) Then
                    System.IO.File.Delete(textFilename)
                End If
                System.IO.File.WriteAllText(textFilename, textStr.ToString())
            ElseIf IsVelocityFile(Me.SourceFilename) Then
                Dim times() As Double = Nothing
                reader.ReadDataset(VelocityTimesDataset, times)
                Dim timeIncrement As Double = If(times.Length > 1, times(1) - times(0), 0)
                Dim vels(,,) As Single = Nothing
                reader.ReadDataset(VelocityValuesDataset, vels)

                ' Same header layout as the water-surface file, but the last field is 2 and each
                ' point line carries vx and vy.
                textStr.AppendLine(vbTab & vbTab + times.Count.ToString + vbTab & vbTab + vels.GetLength(1).ToString + " 1800 " + vbTab + timeIncrement.ToString + vbTab + "2")

                For t = 0 To times.Count - 1
                    textStr.AppendLine(vbTab + times(t).ToString + vbTab + t.ToString)
                    For p = 0 To vels.GetLength(1) - 1
                        textStr.AppendLine(vbTab & vbTab & (p + 1).ToString & vbTab & vels(t, p, 0).ToString & vbTab & vels(t, p, 1).ToString)
                    Next
                Next

                Dim textFilename As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.SourceFilename), "fort.64")
                If System.IO.File.Exists(textFilename) Then
                    System.IO.File.Delete(textFilename)
                End If
                System.IO.File.WriteAllText(textFilename, textStr.ToString())
            End If

        End Using
    End Sub

    ''' <summary>
    ''' Anything that is neither fort63 nor fort64 is named "Unknown".
    ''' </summary>
    Public Shared Function WaterSurfaceOrVelocityFile(filename As String) As String
        If IsWaterSurfaceFile(filename) Then
            Return "Water Surface"
        ElseIf IsVelocityFile(filename) Then
            Return "Velocity"
        End If
        Return "Unknown"
    End Function

    Public Shared Function WaterSurfaceOrVelocityFile(isWaterSurface As Boolean) As String
        If isWaterSurface Then
            Return "Water Surface"
        End If
        Return "Velocity"
    End Function

    Shared Function IsWaterSurfaceFile(filename As String) As Boolean
        ' Only the base name counts, so "FORT63.h5" and "fort63.txt" both match, while the text
        ' file name "fort.63" does not.
        If String.Equals(System.IO.Path.GetFileNameWithoutExtension(filename), "fort63", StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        End If
        Return False
    End Function

    Shared Function IsVelocityFile(filename As String) As Boolean
        If String.Equals(System.IO.Path.GetFileNameWithoutExtension(filename), "fort64", StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        End If
        Return False
    End Function

    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        ' "Max" and "Min" are matched with RoughlyEquals. Other strings must equal a time string
        ' exactly; no match gives IndexOf -1, which the setter keeps as none.
        If profile.RoughlyEquals("Max") Then
            CurrentProfileIndex = Integer.MaxValue
        ElseIf profile.RoughlyEquals("Min") Then
            CurrentProfileIndex = Integer.MinValue
        Else
            CurrentProfileIndex = AvailableProfiles.IndexOf(profile)
        End If
    End Sub

    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        CurrentProfileIndex = Integer.MaxValue
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        CurrentProfileIndex = Integer.MinValue
    End Sub



End Class
