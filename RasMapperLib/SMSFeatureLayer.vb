' Reads and writes a triangulated mesh as a plain-text grid file, and keeps a water-surface and a
' velocity result layer as children. Import reads a name line and a count line (triangles first,
' then points). It then reads one line per point and one per triangle, with 1-based indices, and
' builds a single Tin feature. Export writes the same layout back from feature 0. The result
' children always point at fort63.h5 and fort64.h5 in the grid file's folder, whether they come
' from XML or are created fresh. SaveResultChildren fills those H5 files from a RAS result through
' SMSResultLayer.
Imports System.Xml
Imports H5Assist
Imports Utility.Extensions

Public Class SMSFeatureLayer
    Inherits TinFeatureLayer
    Public Sub New()
        MyBase.New("SMS Feature Layer")
    End Sub
    Public Sub New(name As String)
        MyBase.New(name)
    End Sub
    ''' <summary>
    ''' Only this constructor adds both result children at once; the other two add none and leave
    ''' that to XMLLoadChildren.
    ''' </summary>
    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
        AddWSELChild()
        AddVelChild()
    End Sub
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Me.AddAutoNameColumn()
    End Sub

    Protected Overrides Sub XMLLoadChildren(xmlEl As XmlElement)

        ' Only "Layer" elements typed SMSResultLayer are used. The kind of child is chosen from
        ' the file name part of its stored relative path, but the stored folder is ignored and the
        ' child is rebuilt next to this layer's source file.
        Dim subLayers As XmlNodeList = xmlEl.SelectNodes("Layer")
        Dim loadedWSELChild As Boolean = False
        Dim loadedVelChild As Boolean = False
        For Each layerEl As XmlElement In subLayers
            Dim type As String = Layer.GetTypeNameFromXML(layerEl)
            If type.RoughlyEquals("SMSResultLayer") Then
                Dim relativeFilename = Layer.GetRelativeFilenameFromXML(layerEl)
                Dim l As SMSResultLayer = Nothing
                If System.IO.Path.GetFileName(relativeFilename).RoughlyEquals(SMSResultLayer.WaterSurfaceFilename) Then
                    l = New SMSResultLayer(Me, System.IO.Path.Combine(IO.Path.GetDirectoryName(Me.SourceFilename), "fort63.h5"))
                    loadedWSELChild = True
                ElseIf System.IO.Path.GetFileName(relativeFilename).RoughlyEquals(SMSResultLayer.VelocityFilename) Then
                    l = New SMSResultLayer(Me, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.SourceFilename), "fort64.h5"))
                    loadedVelChild = True
                End If
                ' Entries whose file name matches neither fort63.h5 nor fort64.h5 are skipped.
                If Not l Is Nothing Then
                    l.XMLLoad(layerEl)
                    Nodes.Add(l)
                End If
            End If
        Next
        ' A kind that was missing from the XML is created here, so both kinds exist once loading
        ' finishes.
        If Not loadedWSELChild Then
            AddWSELChild()
        End If
        If Not loadedVelChild Then
            AddVelChild()
        End If
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        ' With more than one feature present, any feature change throws, so the layer holds at
        ' most one mesh in practice.
        If FeatureCount() > 1 Then
            Throw New NotImplementedException("Only one feature allowed per SMS layer at this time.")
        End If
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        ' Without an existing source file the feature table stays empty, so a new layer starts
        ' with no mesh.
        If Not String.IsNullOrEmpty(Me.SourceFilename) AndAlso System.IO.File.Exists(Me.SourceFilename) Then
            ImportSMSMeshDefinition()
        End If
    End Sub

    Protected Overrides Function SaveFeatureTableInternal() As Boolean
        If String.IsNullOrEmpty(Me.SourceFilename) Then
            Return False
        End If
        Return ExportAsSMSMeshDefinition()
    End Function

    Public Function ExportAsSMSMeshDefinition() As Boolean
        Dim smsGridFile As String = SourceFilename

        If FeatureCount() = 0 Then
            Return False
        End If


        ' Only a single mesh can be written; with zero or several features this returns False and
        ' leaves the file untouched.
        If FeatureCount() > 1 Then
            Return False
        Else
            Dim meshTin As Tin = Me.Tin(0)
            Dim nPoints As Integer = meshTin.PointMCount()
            Dim nTris As Integer = meshTin.TriangleCount()

            If System.IO.File.Exists(smsGridFile) Then
                System.IO.File.Delete(smsGridFile)
            End If

            Dim smsGridText = New System.Text.StringBuilder
            smsGridText.AppendLine(Me.GetFeatureName(0))
            ' The count line puts triangles before points, the same order ImportSMSMeshDefinition
            ' reads; 2 triangles over 4 points gives "2<tab>4".
            smsGridText.AppendLine(nTris.ToString + vbTab + nPoints.ToString)

            For ptIdx As Integer = 0 To nPoints - 1
                Dim pt As PointM = meshTin.PointM(ptIdx)
                ' Each point line holds a 1-based index, then X, Y and Z. Import ignores the index
                ' field and reads fields 1 to 3.
                smsGridText.AppendLine(vbTab + vbTab + (ptIdx + 1).ToString + " " + pt.X.ToString + " " + pt.Y.ToString + vbTab + pt.Z.ToString)
            Next

            For triIdx As Integer = 0 To nTris - 1
                Dim triangle As TinHelpers.TriangleStruct = meshTin.Triangle(triIdx)
                ' Each triangle line holds a 1-based triangle index, the vertex count 3, and the
                ' three vertex indices shifted to 1-based, so p0 = 0 is written as 1.
                smsGridText.AppendLine(vbTab + (triIdx + 1).ToString + vbTab + "3" + vbTab + (triangle.p0 + 1).ToString + vbTab + (triangle.p1 + 1).ToString + vbTab + (triangle.p2 + 1).ToString)
            Next

            System.IO.File.WriteAllText(smsGridFile, smsGridText.ToString)
        End If

        Return True
    End Function

    Public Function SaveResultChildren(correspondingResult As RASResults, meshIdx As Integer) As Boolean
        ' Save a velocity and WSEl child
        ' Generate a GUID
        Dim guid As String = System.Guid.NewGuid.ToString
        ' Both result files receive the same GUID, written under /Datasets/GUID.
        Me.Nodes.Add(SMSResultLayer.CreateWaterSurfaceLayer(Me, correspondingResult, meshIdx, guid))
        Me.Nodes.Add(SMSResultLayer.CreateVelocityLayer(Me, correspondingResult, meshIdx, guid))

        Return True
    End Function

    Public Sub ImportSMSMeshDefinition()

        If Not System.IO.File.Exists(SourceFilename) Then
            ErrorMessage = "Source file " + SourceFilename.InSingleQuotes + " does not exist."
            Return
        End If

        Dim lines As String() = System.IO.File.ReadAllLines(Me.SourceFilename)
        ' The smallest file accepted has six lines: the name, the counts, at least three points
        ' and one triangle (2 + 3 + 1).
        If lines.Count < 6 Then
            ErrorMessage = "Malformed SMS Grid File"
            Return
        End If

        Dim name As String = lines(0)
        Dim nPoints As Integer = 0
        Dim nTris As Integer = 0

        Dim nPointsNTrisLine As String = lines(1)
        ' The line is split on spaces and tabs with empty entries removed, so any run of
        ' whitespace separates fields.
        Dim nPointsNTriLineSplit As String() = lines(1).Split(New String() {" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
        If nPointsNTriLineSplit.Length <> 2 Then
            ErrorMessage = "Malformed SMS Grid File"
            Return
        End If
        If Not Integer.TryParse(nPointsNTriLineSplit(0), nTris) Then
            ErrorMessage = "Malformed SMS Grid File"
            Return
        End If

        If Not Integer.TryParse(nPointsNTriLineSplit(1), nPoints) Then
            ErrorMessage = "Malformed SMS Grid File"
            Return
        End If

        ' The sum is taken as Long so large counts cannot overflow Integer. With 4 points and 2
        ' triangles at least 8 lines are needed; extra lines after that are ignored.
        If 2L + nPoints + nTris > lines.Length Then
            ErrorMessage = "Malformed SMS Grid File"
            Return
        End If

        'Parse points
        Dim pts As New PointMs
        For i As Integer = 2 To 2 + nPoints - 1

            Dim ptLine As String = lines(i)
            Dim ptLineSplit As String() = ptLine.Split(New String() {" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)

            ' A point line must have exactly four fields. The index in field 0 is not parsed, so
            ' points are taken in file order.
            If ptLineSplit.Length <> 4 Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If

            Dim x As Double
            Dim y As Double
            Dim z As Double
            If Not Double.TryParse(ptLineSplit(1), x) Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If
            If Not Double.TryParse(ptLineSplit(2), y) Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If
            If Not Double.TryParse(ptLineSplit(3), z) Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If

            pts.Add(New PointM(x, y, z))

        Next

        Dim tris = New List(Of TinHelpers.TriangleStruct)
        ' Parse triangle
        For i = 2 + nPoints To 2 + nPoints + nTris - 1
            Dim triLine = lines(i)
            Dim triLineSplit As String() = triLine.Split(New String() {" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
            ' A triangle line needs five fields. The index and the vertex count in fields 0 and 1
            ' are not checked.
            If triLineSplit.Length <> 5 Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If

            Dim t0 As Integer
            Dim t1 As Integer
            Dim t2 As Integer
            If Not Integer.TryParse(triLineSplit(2), t0) Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If
            If Not Integer.TryParse(triLineSplit(3), t1) Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If
            If Not Integer.TryParse(triLineSplit(4), t2) Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If

            Dim tri As New TinHelpers.TriangleStruct
            ' File indices are 1-based and Tin indices 0-based, so 1, 2, 3 becomes 0, 1, 2. The
            ' range is not checked here.
            tri.AssignPoints(t0 - 1, t1 - 1, t2 - 1)
            tris.Add(tri)
        Next

        ' Every error return above leaves the layer with no feature and ErrorMessage set; the mesh
        ' is added only after the whole file parses.
        Me.AddFeature(New Tin(pts, tris.ToArray()))
        Me.SetFeatureName(0, name)
    End Sub
    Private Sub AddWSELChild()
        Me.Nodes.Add(New SMSResultLayer(Me, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.SourceFilename), "fort63.h5")))
    End Sub

    Private Sub AddVelChild()
        Me.Nodes.Add(New SMSResultLayer(Me, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.SourceFilename), "fort64.h5")))
    End Sub


End Class
