' Contracts for layers that make up hydraulic structures. Every element layer maps a feature id to
' a structure index and returns its IStructureLayer. Polyline element layers add elements under a
' parent index and report width and connectivity. Opening layers extend polyline layers by
' belonging to a group layer. Group layers attach groups to a parent structure.
Namespace Structures

    Public Interface IStructureElementLayer

        Function TryGetStructureIndex(fid As Integer) As Integer
        Function GetAssociatedStructureLayer() As IStructureLayer

    End Interface

    ''' <summary>
    ''' Interface for polyline structure elements
    ''' Break lines, Inline weirs and polyline based culverts are polyline structures 
    ''' </summary>
    Public Interface IStructurePolylineLayer

        Inherits IStructureElementLayer

        Function AddNewElement(parentIndex As Integer, Optional ByVal elementName As String = "") As Integer

        Function GetWidth(fID As Integer) As Single

        Function ShouldProcessGeospatialHwTwConnectivity(fID As Integer) As Boolean

    End Interface

    ''' <summary>
    ''' Through inheritance, an opening layer is also a polyline element layer and a structure
    ''' element layer, so it must provide all three sets of members.
    ''' </summary>
    Public Interface IOpeningLayer
        Inherits IStructurePolylineLayer

        Sub SetGroup(fid As Integer, groupFid As Integer)
        Function TryGetGroupIndex(fid As Integer) As Integer
        Function GetAssociatedGroupLayer() As IGroupLayer
        Sub UpdateAssociations(fromGroupFID As Integer, toGroupFID As Integer)

    End Interface

    ''' <summary>
    ''' A group layer inherits only the element contract, not the polyline one, so it declares its
    ''' own GetWidth along with a setter.
    ''' </summary>
    Public Interface IGroupLayer
        Inherits IStructureElementLayer
        Function GetWidth(fID As Integer) As Single
        Sub SetWidth(fID As Integer, width As Single)
        Function AddNewGroup(parentStructureIndex As Integer, Optional ByVal groupName As String = "") As Integer
        Sub SetAssociatedStructure(fID As Integer, parentStructureIndex As Integer)
        Sub UpdateAssociations(fromStructureFID As Integer, toStructureFID As Integer)
        Sub SetActualStructureIndex(fid As Integer, idx As Integer)

    End Interface

End Namespace

''' <summary>
''' This interface is declared outside the Structures namespace, even though the interfaces inside
''' that namespace return it.
''' </summary>
Public Interface IStructureLayer
    Function GetStructureIdentifier(fID As Integer) As StructureIdentifier
End Interface
