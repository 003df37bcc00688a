' Collects a terrain's elevation modification layers as child nodes and keeps them in step with
' the "/Modifications" group of the terrain's HDF file. LoadModificationsFromHDF5 builds one layer
' per HDF subgroup, ordered by its stored Priority, and WriteModificationsToHDF writes each
' child's list index back as its priority and deletes subgroups that no longer have a child. Node
' order is the shared state: index 0 is priority 0, and the Obstruct methods walk the nodes from
' last to first. The shared helpers combine an original elevation with a modification value, point
' by point or over a profile span, according to the modification type.
Imports H5Assist.VB

Public Class ElevationModificationGroup
    Inherits Layer
    Implements IElevationModificationLayer

    Public Const DefaultModType As ElevationModificationType = ElevationModificationType.SetValue

    Public Const sElevationType = "Elevation Type"
    Public Const sElevation = "Elevation Value"

    ''' <summary>
    ''' Passed to the polygon and levee layers it creates, and used as the parent this group is
    ''' attached to in CopyModificationsFrom.
    ''' </summary>
    Private _terrainLayer As TerrainLayer

    Sub New(terrainLayer As TerrainLayer)
        MyBase.New("Modifications")
        _terrainLayer = terrainLayer
        ' These read-only auto properties can only be set here, in the constructor, so the group's
        ' capabilities are fixed for its lifetime.
        UsesParentSourceFilename = True 'we want to write to the modifications group in the terrain HDF file, and we want to delete it when resetting everything
        CanRemove = True
        CanRename = False
        CanMoveToAnotherLevel = False
        CanMoveWithinLevel = False
        CanEdit = True
    End Sub

    Public Overrides ReadOnly Property CanRemove As Boolean
    Public Overrides ReadOnly Property CanRename As Boolean
    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean
    Public Overrides ReadOnly Property CanEdit As Boolean
    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean

    Public Overrides ReadOnly Property Extent As Extent
        Get
            ' Starts from Nothing, so a group with no children returns Nothing.
            Dim ext As Extent = Nothing
            For Each layer As Layer In AllModifiers()
                ext = Extent.Union(ext, layer.Extent)
            Next
            Return ext
        End Get
    End Property

    ''' <summary>
    ''' Implements IFeatureLayer.LayerName through Name, which the constructor fixes as
    ''' "Modifications" and CanRename stops from changing.
    ''' </summary>
    Public ReadOnly Property LayerName As String Implements IFeatureLayer.LayerName
        Get
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Nothing is loaded when the source file is missing, even if XML is present. Without XML, the
    ''' layers loaded from HDF keep their default settings.
    ''' </summary>
    Protected Overrides Sub XMLLoadChildren(xmlEl As System.Xml.XmlElement)
        If SourceFileExists Then
            LoadModificationsFromHDF5() 'we load all the modification layers from the hdf file. Note, this is not done for any of the other layer types, since they are stored in other xml layer files.
            If xmlEl IsNot Nothing Then 'if there is an xml file, we get the configuration of the layers.
                Dim layerNodes = xmlEl.SelectNodes("Layer")
                For Each modLayer As Layer In AllModifiers()
                    For Each layer As Xml.XmlElement In layerNodes
                        ' Names must match exactly and the first matching element wins. XML
                        ' entries with no loaded layer are ignored.
                        If String.Equals(GetLayerNameFromXML(layer), modLayer.Name) Then 'we look through each layer in the xml and apply its properties to the layer of the same name. 
                            modLayer.XMLLoad(layer)
                            Exit For
                        End If
                    Next
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each modification is a subgroup under this path, named after its layer, carrying Type and
    ''' Priority attributes.
    ''' </summary>
    Public Const HDFModificationGroup = "/Modifications"
    Public Const HDFTypeAttribute = "Type"
    Public Const HDFPriorityAttribute = "Priority"

    Friend Sub WriteModificationsToHDF()
        'delete any modifications from the HDF file that are no longer present in the TerrainLayer, and update their priorities. We can trust that this function is only called when rewriting the layer,
        'at which time we can be sure that the rename function has been executed correctly.
        Using hdfW As New H5Writer(SourceFilename)
            ' Only subgroups already in the file are touched here, so a child with no subgroup
            ' gets no priority written.
            If hdfW.ExistsAsGroup(HDFModificationGroup) Then
                For Each modificationName As String In hdfW.GetGroupNames(HDFModificationGroup)
                    Dim bStillPresent = False
                    Dim priority = 0
                    For Each modificationLayer In AllModifiers()
                        If String.Equals(modificationLayer.LayerName, modificationName) Then
                            ' At this point priority equals the child's index in AllModifiers,
                            ' because the Exit For skips the increment. Example: for children A,
                            ' B, C, the subgroup "C" gets priority 2.
                            hdfW.WriteAttribute(HDFModificationGroup & "/" & modificationName, HDFPriorityAttribute, priority) 'update the priority
                            bStillPresent = True
                            Exit For
                        End If
                        priority += 1
                    Next
                    If Not bStillPresent Then
                        hdfW.Delete(HDFModificationGroup & "/" & modificationName) 'remove the layer from the HDF file because whatever user action caused this function to be called, they wanted this layer removed.
                    End If
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Nodes are cleared before anything else, so on a missing file or an error the group is left
    ''' with no children, or only with those added before the error.
    ''' </summary>
    Sub LoadModificationsFromHDF5()
        'Here we load the modificaiton layer objects from the HDF file, do not read in the features until the samplepoints have been extracted.
        Try
            Nodes.Clear()
            If Not SourceFileExists Then
                Exit Sub
            End If
            ' Keys are freshly made layer objects, so two subgroups can never collide even when
            ' they share a priority.
            Dim layersToAdd As New Dictionary(Of Layer, Integer)
            'Read in modification layer names along with their attributes.
            Using hdfR As New H5Reader(SourceFilename)
                If hdfR.ExistsAsGroup(HDFModificationGroup) Then
                    For Each modificationName As String In hdfR.GetGroupNames(HDFModificationGroup)
                        Dim modificationGroupPath = HDFModificationGroup & "/" & modificationName
                        Dim ModificationType = hdfR.TryReadStringAttributeScalar(modificationGroupPath, HDFTypeAttribute, "")
                        Dim priority As Integer = 0
                        ' A subgroup without a Priority attribute gets Integer.MaxValue, which
                        ' sorts it after every prioritized layer.
                        If Not hdfR.TryReadAttributeScalar(Of Integer)(modificationGroupPath, HDFPriorityAttribute, priority) Then
                            priority = Integer.MaxValue
                        End If
                        ' A Type that is empty or not listed is skipped silently, so that subgroup
                        ' produces no layer.
                        Select Case ModificationType
                            Case "Circle"
                                Dim CircleLayer = New EllipseElevationModificationLayer(modificationName)
                                layersToAdd.Add(CircleLayer, priority)
                            Case "Rectangle"
                                Dim RectangleLayer = New RectangleElevationModificationLayer(modificationName)
                                layersToAdd.Add(RectangleLayer, priority)
                            Case "Triangle"
                                Dim rightTriangleLayer = New TriangleElevationModificationLayer(modificationName)
                                layersToAdd.Add(rightTriangleLayer, priority)
                            Case "Polygon"
                                Dim PolygonLayer = New PolygonElevationModificationLayer(modificationName, _terrainLayer)
                                layersToAdd.Add(PolygonLayer, priority)
                            Case "Levee"
                                ' A levee is always created with TakeHigher as its modification
                                ' type.
                                Dim GroundLineLayer = New GroundLineModificationLayer(modificationName, _terrainLayer, ElevationModificationType.TakeHigher)
                                layersToAdd.Add(GroundLineLayer, priority)
                            Case "Pier"
                                Dim PierLayer = New PierElevationModificationLayer(modificationName)
                                layersToAdd.Add(PierLayer, priority)
                        End Select
                    Next
                End If
            End Using
            ' OrderBy is a stable sort, so layers with equal priority keep the order the group
            ' names were returned in.
            For Each layerAndPriority In layersToAdd.OrderBy(Function(a) a.Value)
                Nodes.Add(layerAndPriority.Key)
            Next
        Catch ex As Exception
            ' The exception is not rethrown. The message is only recorded in ErrorMessage.
            ErrorMessage = "Error loading some modification layers: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Takes the string conversions and default index for ElevationModificationType from its
    ''' DiskNameAttribute entries, with SetValue as the default, and registers them with
    ''' HDF5MemoryDiskMap so that this enum can be mapped to and from strings.
    ''' </summary>
    Public Shared Sub InitializeElevationModTypeSerializer()
        Dim AzimuthDefaultIndex As Integer
        Dim toString As Func(Of Object, String) = Nothing
        Dim fromString As Func(Of String, Object) = Nothing
        Utility.Extensions.DiskNameAttribute.GetDefaultEnumSerializers(Of ElevationModificationType)(toString, fromString, AzimuthDefaultIndex, ElevationModificationType.SetValue)
        HDF5MemoryDiskMap.SetTypeSerializer(Of ElevationModificationType)(toString,
                                         fromString,
                                         AzimuthDefaultIndex)
    End Sub

    ''' <summary>
    ''' Both slashes are replaced because "/" separates HDF path levels and the name becomes a
    ''' subgroup name. Example: "a/b\c" becomes "a_b_c".
    ''' </summary>
    Public Shared Function SanitizeHDFDatasetName(name As String) As String
        Return name.Replace("\"c, "_"c).Replace("/"c, "_"c)
    End Function

    ''' <summary>
    ''' The group's own FeatureTable returns Nothing, so the effect comes from calling FeatureTable
    ''' on each child.
    ''' </summary>
    Public Sub ForceLoad()
        FeatureTable()
        For Each group In AllModifiers()
            group.FeatureTable()
        Next
    End Sub

    Public Sub ObstructRaster(raster As RasterM, values() As Single) Implements IElevationModificationLayer.ObstructRaster
        ' Children are applied from the last node to the first, so the node at index 0 (priority
        ' 0) is the last to act on the shared values array.
        For Each layer In AllModifiers.Reverse()
            layer.ObstructRaster(raster, values)
        Next
    End Sub

    Public Sub ObstructProfiles(polylines As IList(Of RasMapperLib.Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
        For Each layer In AllModifiers.Reverse()
            layer.ObstructProfiles(polylines, profiles)
        Next
    End Sub

    ''' <summary>
    ''' Uses the same last-to-first order as ObstructRaster, so the points and rasters see the
    ''' children in the same sequence.
    ''' </summary>
    Public Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
        For Each Layer In AllModifiers.Reverse()
            Layer.ObstructPoints(points, valuesPerPoint, pointSpIdx)
        Next
    End Sub

    ''' <summary>
    ''' A value of -9999 on either side makes the other value win unchanged; if both are -9999,
    ''' -9999 comes back. Example with orig 10 and mod 3: SetValue gives 3, AddValue 13, TakeHigher
    ''' 10 and TakeLower 3. Any other type throws.
    ''' </summary>
    Public Shared Function GetReplacementValue(origValue As Single, modType As ElevationModificationType, modValue As Single) As Single
        If origValue = -9999.0F Then
            Return modValue
        ElseIf modValue = -9999.0F Then
            Return origValue
        ElseIf modType = ElevationModificationType.SetValue Then
            Return modValue
        ElseIf modType = ElevationModificationType.AddValue Then
            Return origValue + modValue
        ElseIf modType = ElevationModificationType.TakeHigher Then
            If modValue > origValue Then
                Return modValue
            Else
                Return origValue
            End If
        ElseIf modType = ElevationModificationType.TakeLower Then
            If modValue < origValue Then
                Return modValue
            Else
                Return origValue
            End If
        Else
            Throw New NotImplementedException
        End If
    End Function

    'Here we have functions for modifying profiles. Note, this should be exposed as a module outside RASMapper. like CrossSectionTools


    Public Shared Sub ReplaceProfileSubsection(ByRef pf As Profile, pfLength As Single, startStation As Single, endStation As Single, modType As ElevationModificationType, modValue As Single)
        ' Reversed stations are swapped and a zero-length span does nothing. Example: a start of
        ' 50, an end of 20 and a value of 100 become the flat profile (20,100),(50,100), which is
        ' passed to the overload below.
        If startStation > endStation Then
            Dim dummy = startStation : startStation = endStation : endStation = dummy
        End If
        If startStation = endStation Then
            Exit Sub
        End If
        Dim subsectionProfile = New Profile
        subsectionProfile.Add(New Point2D(startStation, modValue))
        subsectionProfile.Add(New Point2D(endStation, modValue))
        ReplaceProfileSubsection(pf, pfLength, startStation, endStation, modType, subsectionProfile)
    End Sub

    ''' <summary>
    ''' pf is ByRef because the empty SetValue case and every Merge branch assign a new profile to
    ''' it. A Nothing subsection returns with pf unchanged.
    ''' </summary>
    Public Shared Sub ReplaceProfileSubsection(ByRef pf As Profile, pfLength As Single, startStation As Single, endStation As Single, modType As ElevationModificationType, ByVal subsectionProfile As Profile)
        If subsectionProfile Is Nothing Then
            Exit Sub
        End If
        Dim lengthInKm = pfLength / 1000
        If startStation > endStation Then
            Dim dummy = startStation : startStation = endStation : endStation = dummy
        End If
        If startStation = endStation Then
            Exit Sub
        End If
        ' The subsection is sorted first because Query and the interior scan below expect stations
        ' in ascending order.
        subsectionProfile.SortByStation()
        Dim newSubsectionProfile As New Profile
        ' The end points are interpolated with Query, so the span always starts and ends exactly
        ' at startStation and endStation. Example: stations 0, 10, 20, 30 with a span of 5 to 25
        ' give 5, 10, 20, 25.
        newSubsectionProfile.Add(New Point2D(startStation, subsectionProfile.Query(startStation)))
        For i = 0 To subsectionProfile.Count - 1
            ' Only points strictly inside the span are kept. A point is also skipped while the
            ' last kept station lies within 0.01 of endStation.
            If subsectionProfile(i).X > startStation AndAlso subsectionProfile(i).X < endStation Then
                If Math.Abs(newSubsectionProfile(newSubsectionProfile.Count - 1).X - endStation) > 0.01 Then
                    newSubsectionProfile.Add(subsectionProfile(i))
                End If
            End If 'Otherwise we are outside of the range of modification, so we no longer want these values
        Next
        newSubsectionProfile.Add(New Point2D(endStation, subsectionProfile.Query(endStation)))

        If modType = ElevationModificationType.SetValue Then
            ' Profile data for an empty target is simply the subsection itself, because there is
            ' nothing to splice into.
            If pf.Count = 0 Then
                pf = newSubsectionProfile
            Else
                ' The SetValue branch passes True to InjectPointsBetweenStations, while the
                ' TakeHigher and TakeLower branches pass False. The spliced points are then
                ' re-sorted by station.
                pf.InjectPointsBetweenStations(startStation, endStation, True)
                pf.AddRange(newSubsectionProfile)
                pf.SortByStation()
            End If
        ElseIf modType = ElevationModificationType.AddValue Then
            ' Unlike the other branches, AddValue merges directly without injecting points first.
            pf = pf.MergeAdd(newSubsectionProfile)
        ElseIf modType = ElevationModificationType.TakeHigher Then
            pf.InjectPointsBetweenStations(startStation, endStation, False)
            pf = pf.MergeTakeHigher(newSubsectionProfile)
        ElseIf modType = ElevationModificationType.TakeLower Then
            pf.InjectPointsBetweenStations(startStation, endStation, False)
            pf = pf.MergeTakeLower(newSubsectionProfile)
        Else
            ' Any modification type other than the four handled here throws.
            Throw New NotImplementedException
        End If
    End Sub

    ''' <summary>
    ''' Copies each source layer into this group and adds the group to the terrain layer first if
    ''' needed. Sources are walked backwards and every copy is inserted at index 0, so the copies
    ''' keep the input order ahead of any existing children.
    ''' </summary>
    Public Sub CopyModificationsFrom(modificationLayers As IList(Of IElevationModificationLayer))
        If Not _terrainLayer.Nodes.Contains(Me) Then
            _terrainLayer.Nodes.Add(Me)
        End If
        For i As Integer = modificationLayers.Count - 1 To 0 Step -1
            Dim modLayer = modificationLayers(i)
            ' Nested groups are flattened. Their children are copied recursively, and the backward
            ' walk keeps them in place relative to their neighbours.
            If TypeOf modLayer Is ElevationModificationGroup Then
                Dim groupLayer = CType(modLayer, ElevationModificationGroup)
                Dim children As New List(Of IElevationModificationLayer)
                For Each child In groupLayer.Nodes
                    If TypeOf child Is IElevationModificationLayer Then
                        children.Add(CType(child, IElevationModificationLayer))
                    End If
                Next
                CopyModificationsFrom(children)
                Continue For
            End If
            ' Only the polygon and levee copies also bring their ControlPoints. The other shapes
            ' copy just their features and attributes.
            Dim copyOfLayer As RasMapperLib.FeatureLayer
            If TypeOf modLayer Is PolygonElevationModificationLayer Then
                copyOfLayer = New PolygonElevationModificationLayer(modLayer.LayerName, _terrainLayer)
                copyOfLayer.CopyFeaturesAndAttributes(CType(modLayer, PolygonElevationModificationLayer))
                CType(copyOfLayer, PolygonElevationModificationLayer).ControlPoints.CopyFeaturesAndAttributes(CType(modLayer, PolygonElevationModificationLayer).ControlPoints)
            ElseIf TypeOf modLayer Is GroundLineModificationLayer Then
                copyOfLayer = New GroundLineModificationLayer(modLayer.LayerName, _terrainLayer, ElevationModificationType.TakeHigher) 'need this to have a numeric default. 
                copyOfLayer.CopyFeaturesAndAttributes(CType(modLayer, GroundLineModificationLayer))
                CType(copyOfLayer, GroundLineModificationLayer).ControlPoints.CopyFeaturesAndAttributes(CType(modLayer, GroundLineModificationLayer).ControlPoints)
            ElseIf TypeOf modLayer Is EllipseElevationModificationLayer Then
                copyOfLayer = New EllipseElevationModificationLayer(modLayer.LayerName)
                copyOfLayer.CopyFeaturesAndAttributes(CType(modLayer, EllipseElevationModificationLayer))
            ElseIf TypeOf modLayer Is RectangleElevationModificationLayer Then
                copyOfLayer = New RectangleElevationModificationLayer(modLayer.LayerName)
                copyOfLayer.CopyFeaturesAndAttributes(CType(modLayer, RectangleElevationModificationLayer))
            ElseIf TypeOf modLayer Is PierElevationModificationLayer Then
                copyOfLayer = New PierElevationModificationLayer(modLayer.LayerName)
                copyOfLayer.CopyFeaturesAndAttributes(CType(modLayer, PierElevationModificationLayer))
            ElseIf TypeOf modLayer Is TriangleElevationModificationLayer Then
                copyOfLayer = New TriangleElevationModificationLayer(modLayer.LayerName)
                copyOfLayer.CopyFeaturesAndAttributes(CType(modLayer, TriangleElevationModificationLayer))
            Else
                ' A type not listed here throws, but any copies already inserted by earlier
                ' iterations remain in Nodes.
                Throw New NotImplementedException
            End If
            Nodes.Insert(0, copyOfLayer)
        Next
    End Sub


    ''' <summary>
    ''' The group has no features of its own. Its data lives in the child layers.
    ''' </summary>
    Public Function FeatureTable() As System.Data.DataTable Implements IFeatureLayer.FeatureTable
        Return Nothing
    End Function

    ''' <summary>
    ''' Every node must implement IElevationModificationLayer, because CType throws on any node that
    ''' does not. The sequence yields nodes in their current order.
    ''' </summary>
    Public Iterator Function AllModifiers() As IEnumerable(Of IElevationModificationLayer)
        For Each layer As TreeNode In Nodes
            Yield CType(layer, IElevationModificationLayer)
        Next
    End Function

    ''' <summary>
    ''' These typed filters yield only matching children, in node order, and they do not descend
    ''' into nested groups.
    ''' </summary>
    Public Iterator Function CircleModifiers() As IEnumerable(Of EllipseElevationModificationLayer)
        For Each layer As TreeNode In Nodes
            If TypeOf layer Is EllipseElevationModificationLayer Then
                Yield CType(layer, EllipseElevationModificationLayer)
            End If
        Next
    End Function

    Public Iterator Function PolygonModifiers() As IEnumerable(Of PolygonElevationModificationLayer)
        For Each layer As TreeNode In Nodes
            If TypeOf layer Is PolygonElevationModificationLayer Then
                Yield CType(layer, PolygonElevationModificationLayer)
            End If
        Next
    End Function

    Public Iterator Function RectangleModifiers() As IEnumerable(Of RectangleElevationModificationLayer)
        For Each layer As TreeNode In Nodes
            If TypeOf layer Is RectangleElevationModificationLayer Then
                Yield CType(layer, RectangleElevationModificationLayer)
            End If
        Next
    End Function

End Class
