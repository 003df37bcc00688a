' Two tree-node groups give lookup, create-if-absent and pruning over result layers and terrain
' layers. Lookups by filename or name scan only the group's direct children, while the FindAll
' methods recurse through every descendant. A layer nested under another node is therefore found
' by FindAll but not by Find. The Ensure methods build on the Find methods, so repeated calls with
' the same file return the existing node instead of adding another. RemoveMissingFiles checks each
' direct child's source file on disk and detaches those whose file is gone.
Option Strict On

Imports System.Runtime.CompilerServices
Imports Utility.Extensions


Public Class ResultsGroup
    Inherits BaseGroup

    ''' <summary>
    ''' One string serves as node name, display text and XML node name.
    ''' </summary>
    Public Shared sResults As String = "Results"


    Public Overrides ReadOnly Property NodeName As String
        Get
            Return sResults
        End Get
    End Property

    Public Overrides ReadOnly Property NodeText As String
        Get
            Return sResults
        End Get
    End Property


    Public Overrides ReadOnly Property XMLNodeName As String
        Get
            Return sResults
        End Get
    End Property

    ''' <summary>
    ''' Searches through Results(), so only direct children are matched; results with no source
    ''' filename are skipped, and the filename test is left to RoughlyEquals.
    ''' </summary>
    Public Function FindResult(hdfFilename As String) As RASResults
        For Each rs In Results()
            If String.IsNullOrEmpty(rs.SourceFilename) = False AndAlso rs.SourceFilename.RoughlyEquals(hdfFilename) Then Return rs
        Next

        Return Nothing
    End Function

    Public Function FindAllResultFiles() As List(Of String)
        Dim results As New List(Of String)
        FindResultFiles(Me.Nodes, results)
        Return results
    End Function

    ''' <summary>
    ''' Depth-first, parent before children; a RASResults node's own children are also searched, so
    ''' nested results are collected too.
    ''' </summary>
    Private Sub FindResultFiles(treeNodes As TreeNodeCollection, filenames As List(Of String))
        For Each tn In treeNodes
            If TypeOf tn Is RASResults Then
                filenames.Add(DirectCast(tn, RASResults).SourceFilename)
            End If
            If tn.Nodes.Count > 0 Then
                FindResultFiles(tn.Nodes, filenames)
            End If
        Next
    End Sub

    Public Function FindAllResults() As List(Of RASResults)
        Dim results As New List(Of RASResults)
        FindResults(Me.Nodes, results)
        Return results
    End Function

    Private Sub FindResults(treeNodes As TreeNodeCollection, results As List(Of RASResults))
        For Each node In treeNodes
            If TypeOf node Is RASResults Then
                results.Add(DirectCast(node, RASResults))
            End If
            If node.Nodes.Count > 0 Then
                FindResults(node.Nodes, results)
            End If
        Next
    End Sub

    Public Function FindAllGeometries() As List(Of RASGeometry)
        Dim geometries As New List(Of RASGeometry)
        FindGeometries(Me.Nodes, geometries)
        Return geometries
    End Function

    Private Sub FindGeometries(treeNodes As TreeNodeCollection, geometries As List(Of RASGeometry))
        For Each node In treeNodes
            If TypeOf node Is RASGeometry Then
                geometries.Add(DirectCast(node, RASGeometry))
            End If
            If node.Nodes.Count > 0 Then
                FindGeometries(node.Nodes, geometries)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A new result gets its default maps before joining the tree. An existing one is refreshed
    ''' from its file, and its name and display text are reset to the plan short ID whenever they
    ''' differ from it.
    ''' </summary>
    Public Function EnsureResult(hdfFilename As String) As RASResults
        Dim result = FindResult(hdfFilename)
        If result Is Nothing Then
            result = New RASResults(hdfFilename)
            result.EnsureDefaultMaps()
            Me.Nodes.Add(result)
        Else
            result.EnsureDataMatchesCurrentFileData()

            Dim newFilename = result.PlanAttributes.PlanShortID
            If newFilename <> result.Name Then
                result.Name = newFilename
                result.Text = newFilename
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Removes any layers that do not exist.
    ''' </summary>
    ''' <returns>A list of filenames that were removed.</returns>
    Public Function RemoveMissingFiles(Optional refresh As Boolean = False) As List(Of String)
        ' Only direct children are checked. Removal is deferred to the second loop because
        ' removing from Me.Nodes while enumerating it would break the enumeration. Each entry
        ' reads "node text - source path".
        Dim removedLayers As New List(Of String)
        Dim layersToRemove As New List(Of TreeNode)
        For Each item In Me.Nodes
            If item IsNot Nothing Then
                Dim sLayer As Layer = TryCast(item, Layer)
                ' A non-Layer node gives Nothing from TryCast, and TypeOf on Nothing is False, so
                ' such nodes are skipped.
                If TypeOf sLayer Is RASResults Then
                    If Not IO.File.Exists(sLayer.SourceFilename) Then
                        layersToRemove.Add(DirectCast(item, TreeNode))
                        removedLayers.Add(item.ToString & " - " & sLayer.SourceFilename.ToString)
                    End If
                End If
            End If
        Next

        For Each item In layersToRemove
            Me.Nodes.Remove(item)
        Next

        Return removedLayers
    End Function

    ''' <summary>
    ''' Lazily yields direct children that are RASResults; other node types are passed over.
    ''' </summary>
    Public Iterator Function Results() As IEnumerable(Of RASResults)
        For Each node In Me.Nodes
            Dim rs = TryCast(node, RASResults)
            If rs IsNot Nothing Then Yield rs
        Next
    End Function
End Class

Public Class TerrainsGroup
    Inherits BaseGroup

    Public Const sTerrains As String = "Terrains"

    Public Overrides ReadOnly Property NodeName As String
        Get
            Return sTerrains
        End Get
    End Property

    Public Overrides ReadOnly Property NodeText As String
        Get
            Return NodeName
        End Get
    End Property


    Public Overrides ReadOnly Property XMLNodeName As String
        Get
            Return NodeName
        End Get
    End Property

    Public Function FindTerrain(hdfFilename As String) As TerrainLayer
        ' Null or empty input returns Nothing before any node is compared.
        If String.IsNullOrEmpty(hdfFilename) = True Then Return Nothing
        For Each node In Me.Nodes
            Dim t = TryCast(node, TerrainLayer)
            If t IsNot Nothing Then
                ' Case-insensitive match made by lowercasing both filenames; only direct children
                ' are searched.
                If t.SourceFilename.ToLower = hdfFilename.ToLower Then Return t
            End If
        Next

        Return Nothing
    End Function

    Public Function FindTerrainByName(trName As String) As TerrainLayer
        If String.IsNullOrEmpty(trName) = True Then Return Nothing
        For Each node In Me.Nodes
            Dim t = TryCast(node, TerrainLayer)
            If t IsNot Nothing Then
                ' Names are compared case-insensitively in the same way.
                If t.Name.ToLower = trName.ToLower Then Return t
            End If
        Next

        Return Nothing
    End Function

    Public Function FindAllTerrains() As List(Of TerrainLayer)
        Dim terrains As New List(Of TerrainLayer)
        FindTerrains(Me.Nodes, terrains)
        Return terrains
    End Function

    Private Sub FindTerrains(treeNodes As TreeNodeCollection, terrains As List(Of TerrainLayer))
        For Each node In treeNodes
            If TypeOf node Is TerrainLayer Then
                terrains.Add(DirectCast(node, TerrainLayer))
            End If
            If node.Nodes.Count > 0 Then
                FindTerrains(node.Nodes, terrains)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Because FindTerrain returns Nothing for an empty filename, an empty argument always creates
    ''' and adds a new terrain.
    ''' </summary>
    Public Function EnsureTerrain(hdfFilename As String) As TerrainLayer
        Dim tr = FindTerrain(hdfFilename)
        If tr Is Nothing Then
            ' The layer is named from the filename without its extension, e.g. "D:\T\Valley.hdf"
            ' gives "Valley".
            tr = New TerrainLayer(IO.Path.GetFileNameWithoutExtension(hdfFilename), hdfFilename)
            Me.Nodes.Add(tr)
        End If

        Return tr
    End Function

    ''' <summary>
    ''' Counts checked terrains across the whole subtree, not only direct children, since it uses
    ''' FindAllTerrains.
    ''' </summary>
    Public Function PlottedTerrainsCount() As Integer
        Dim cnt As Integer = 0
        For Each tr In FindAllTerrains()
            If tr.Checked Then cnt += 1
        Next
        Return cnt
    End Function

    ''' <summary>
    ''' Removes any layers that do not exist.
    ''' </summary>
    ''' <returns>A list of filenames that were removed.</returns>
    Public Function RemoveMissingFiles(Optional refresh As Boolean = False) As List(Of String)
        Dim removedLayers As New List(Of String)
        Dim layersToRemove As New List(Of TreeNode)
        For Each item In Me.Nodes
            If item IsNot Nothing Then
                Dim sLayer As Layer = TryCast(item, Layer)
                ' Unlike the results group, any Layer child is checked, whatever its type;
                ' non-Layer nodes are skipped.
                If sLayer IsNot Nothing AndAlso Not IO.File.Exists(sLayer.SourceFilename) Then
                    layersToRemove.Add(DirectCast(item, TreeNode))
                    removedLayers.Add(item.ToString & " - " & sLayer.SourceFilename.ToString)
                End If
            End If
        Next

        For Each item In layersToRemove
            Me.Nodes.Remove(item)
        Next

        Return removedLayers
    End Function


End Class
