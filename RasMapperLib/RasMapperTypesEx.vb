''' <summary>
''' A minimal tree model in which each node and each view owns a TreeNodeCollection that records its
''' owner when it is built. Adding or inserting through that collection copies the owner's TreeView
''' onto the child at that moment, so a whole subtree shares one view as long as parents are
''' attached before their children are added. Bounds is a plain record of edge, position and size
''' values. MessageBox and WaitCursor expose call shapes without doing any work.
''' </summary>
Public MustInherit Class TreeNode

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property
    Private _Name As String

    ''' <summary>
    ''' Because OwnerNode is this node, children added here copy this node's TreeView as it is at
    ''' add time. Children added while it is still Nothing keep Nothing, even after this node is
    ''' attached later.
    ''' </summary>
    Public Nodes As New TreeNodeCollection With {.OwnerNode = Me}
    ''' <summary>
    ''' Nothing in the collection assigns Parent, so callers must set it themselves.
    ''' </summary>
    Public Parent As TreeNode
    Public IsVisible As Boolean
    Public Checked As Boolean
    Public IsExpanded As Boolean
    Public IsSelected As Boolean
    ''' <summary>
    ''' This is a reference type and stays Nothing until it is assigned.
    ''' </summary>
    Public Bounds As Bounds
    Public Text As String
    Public ToolTipText As String
    Public TreeView As TreeView

    Public Function IsCheckedAllTheWayUp() As Boolean
        Return True
    End Function
    Public Overridable Function Clone() As Object
        ' Default implementation returns Nothing
        Return Nothing
    End Function
    Public Overridable Function GetFeatureEditor() As Object
        Return Nothing
    End Function
    Public Overridable Sub AfterStoppedEditing()

    End Sub
    Public Overridable Sub StopEditing(save As Boolean)

    End Sub
    Public Overridable Sub OnStartEditSession()
    End Sub
    Public Sub Expand()
    End Sub
    Public Overridable Sub DrawNode()
    End Sub
    Public Sub Remove()
    End Sub
End Class
Public Class Bounds
    Public X As Double
    Public Y As Double
    Public Left As Double
    Public Right As Double
    Public Width As Double
    Public Height As Double
    Public Top As Double
    Public Bottom As Double
End Class

Public Class TreeView
    ''' <summary>
    ''' With OwnerView set, every root node added here gets this view directly, without going
    ''' through any parent.
    ''' </summary>
    Public Nodes As New TreeNodeCollection With {.OwnerView = Me}
    Public TopNode As TreeNode
    Public SelectedNode As TreeNode
End Class

Public Class TreeNodeCollection
    Implements IList(Of TreeNode)

    ''' <summary>
    ''' Changing this list directly skips the TreeView assignment that Add and Insert perform.
    ''' </summary>
    Public Nodes As New List(Of TreeNode)
    ' A node added here takes the tree view of the view or node that holds this collection.
    Friend OwnerNode As TreeNode, OwnerView As TreeView

    Public Property Item(index As Integer) As TreeNode Implements IList(Of TreeNode).Item
        Get
            Return Nodes(index)
        End Get
        Set(value As TreeNode)
            ' Replacing an entry leaves the new node's TreeView unchanged.
            Nodes(index) = value
        End Set
    End Property

    Public ReadOnly Property Count As Integer Implements ICollection(Of TreeNode).Count
        Get
            Return Nodes.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of TreeNode).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Sub Insert(index As Integer, item As TreeNode) Implements IList(Of TreeNode).Insert
        Nodes.Insert(index, item)
        ' The owning view wins; otherwise the owning node's view is used, and Nothing if neither
        ' is set. For example, a child of a root in view V gets V. If item is Nothing, the list
        ' still receives the entry before the assignment throws.
        item.TreeView = If(OwnerView, OwnerNode?.TreeView)
    End Sub

    Public Sub RemoveAt(index As Integer) Implements IList(Of TreeNode).RemoveAt
        ' Removing an entry does not reset its TreeView or Parent, and the same holds for Clear
        ' and Remove.
        Nodes.RemoveAt(index)
    End Sub

    Public Sub Add(item As TreeNode) Implements ICollection(Of TreeNode).Add
        Nodes.Add(item)
        item.TreeView = If(OwnerView, OwnerNode?.TreeView)
    End Sub

    Public Sub Clear() Implements ICollection(Of TreeNode).Clear
        Nodes.Clear()
    End Sub

    Public Sub CopyTo(array() As TreeNode, arrayIndex As Integer) Implements ICollection(Of TreeNode).CopyTo
        Nodes.CopyTo(array, arrayIndex)
    End Sub

    Public Function IndexOf(item As TreeNode) As Integer Implements IList(Of TreeNode).IndexOf
        Return Nodes.IndexOf(item)
    End Function

    Public Function Contains(item As TreeNode) As Boolean Implements ICollection(Of TreeNode).Contains
        Return Nodes.Contains(item)
    End Function

    Public Function Remove(item As TreeNode) As Boolean Implements ICollection(Of TreeNode).Remove
        Return Nodes.Remove(item)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of TreeNode) Implements IEnumerable(Of TreeNode).GetEnumerator
        Return Nodes.GetEnumerator()
    End Function

    ''' <summary>
    ''' The non-generic enumerator walks the same list, so both enumerators see the same order.
    ''' </summary>
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Nodes.GetEnumerator()
    End Function
    ''' <summary>
    ''' Each node goes through Add, so each gets the owner's view, and order is preserved.
    ''' </summary>
    Public Sub AddRange(tns As IList(Of TreeNode))
        For Each tn In tns
            Add(tn)
        Next
    End Sub
    Public Function Find(str As String, recurse As Boolean) As TreeNode()
        Return Nothing
    End Function
    Public Function ContainsKey(key As TreeNode) As Boolean
        Return False
    End Function

    Public Function ContainsKey(key As String) As Boolean
        Return False
    End Function

    Public Sub RemoveByKey(key As TreeNode)
    End Sub

    Public Sub RemoveByKey(key As String)
    End Sub

End Class

Public Class MessageBox
    Public Shared Sub Show(msg As String)

    End Sub
    Public Shared Sub Show(msg As String, msg2 As String)

    End Sub
    Public Shared Function Show(msg As String, msg2 As String, mbb As MessageBoxButtons) As DialogResult
        Return DialogResult.NotImplemented
    End Function
    Public Shared Function Show(msg As String, msg2 As String, mbb As MessageBoxButtons, mbi As MessageBoxIcon) As DialogResult
        Return DialogResult.NotImplemented
    End Function
End Class

Public Class WaitCursor
    Implements IDisposable
    Public Sub New(ob As Object)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
