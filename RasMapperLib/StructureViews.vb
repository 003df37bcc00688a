''' <summary>
''' The inline structures of the geometry's structure layer: the same view as the SA/2D
''' connections, over the rows typed "Inline".
''' </summary>
Public Class InlineStructureLayer
    Inherits SA2DStructureLayer
    Implements IVirtualFeatureLayer

    Public Overrides Property SimpleFeatureTypeName As String = "Inline Structure"

    Public Sub New(structLayer As StructureLayer)
        MyBase.New(structLayer)
        SetDisplayName("Inline Structures")
    End Sub

    Public Overrides ReadOnly Property FeatureRowFilter As Predicate(Of DataRow)
        Get
            Return Function(row As DataRow) row(XMLTypeAttr).ToString = "Inline"
        End Get
    End Property

    Public Shadows ReadOnly Property CountAttributeName As String Implements IVirtualFeatureLayer.CountAttributeName
        Get
            Return "Inline Count"
        End Get
    End Property
End Class

''' <summary>
''' The lateral structures of the geometry's structure layer (rows typed "Lateral").
''' </summary>
Public Class LateralStructureLayer
    Inherits SA2DStructureLayer
    Implements IVirtualFeatureLayer

    Public Overrides Property SimpleFeatureTypeName As String = "Lateral Structure"

    Public Sub New(structLayer As StructureLayer)
        MyBase.New(structLayer)
        SetDisplayName("Lateral Structures")
    End Sub

    Public Overrides ReadOnly Property FeatureRowFilter As Predicate(Of DataRow)
        Get
            Return Function(row As DataRow) row(XMLTypeAttr).ToString = "Lateral"
        End Get
    End Property

    Public Shadows ReadOnly Property CountAttributeName As String Implements IVirtualFeatureLayer.CountAttributeName
        Get
            Return "Lateral Count"
        End Get
    End Property
End Class

''' <summary>
''' The bridges and culverts of the geometry's structure layer (rows typed "Bridge", "Culvert"
''' or "Multiple Opening").
''' </summary>
Public Class BridgesCulvertsLayer
    Inherits SA2DStructureLayer
    Implements IVirtualFeatureLayer

    Public Overrides Property SimpleFeatureTypeName As String = "Bridge/Culvert"

    Public Sub New(structLayer As StructureLayer)
        MyBase.New(structLayer)
        SetDisplayName("Bridges/Culverts")
    End Sub

    Public Overrides ReadOnly Property FeatureRowFilter As Predicate(Of DataRow)
        Get
            Return Function(row As DataRow)
                       Dim t = row(XMLTypeAttr).ToString
                       Return t = "Bridge" OrElse t = "Culvert" OrElse t = "Multiple Opening"
                   End Function
        End Get
    End Property

    Public Shadows ReadOnly Property CountAttributeName As String Implements IVirtualFeatureLayer.CountAttributeName
        Get
            Return "Bridge Count"
        End Get
    End Property
End Class
