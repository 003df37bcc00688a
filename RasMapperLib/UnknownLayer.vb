''' <summary>
''' Keeps a layer of an unrecognized type so that saving writes it back as it was read. Only the
''' Name attribute is interpreted, as the display name. A deep copy of the XML element supplies the
''' attributes and child nodes written on save.
''' </summary>
Public Class UnknownLayer
    Inherits Layer

    Private _CanEdit As Boolean = False

    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property

    Private _filename As String
    Private _xml As System.Xml.XmlElement

    Public Sub New()
        MyBase.New("Unknown Layer")
    End Sub

    Public Sub New(ByVal name As String, sourceFilename As String)
        MyBase.New(name)
        _filename = sourceFilename
    End Sub

    Protected Overrides Sub XMLLoadMetadata(ByVal xmlLayer As System.Xml.XmlElement)
        Dim layerName As String = Utilities.XML.StringAttribute(xmlLayer, "Name", DefaultLayerName)
        If Not String.IsNullOrEmpty(layerName) Then
            SetDisplayName(layerName)
        End If

        ' Clone copies the whole subtree, so the kept XML does not change with the source
        ' document.
        _xml = CType(xmlLayer.Clone(), System.Xml.XmlElement)
    End Sub

    ''' <summary>
    ''' Children are not parsed; they stay inside _xml and are written out by XMLSaveChildren.
    ''' </summary>
    Protected Overrides Sub XMLLoadChildren(ByVal xmlEl As System.Xml.XmlElement)

    End Sub

    Protected Overrides Sub XMLSaveMetadata(doc As Xml.XmlDocument, ByVal xmlEl As System.Xml.XmlElement)

        For Each attr As System.Xml.XmlAttribute In _xml.Attributes
            xmlEl.SetAttribute(attr.Name, attr.Value)
        Next

    End Sub

    Protected Overrides Sub XMLSaveChildren(ByVal doc As System.Xml.XmlDocument, ByVal xmlEl As System.Xml.XmlElement)

        For Each xmlInner As System.Xml.XmlNode In _xml.ChildNodes
            ' ImportNode is needed because nodes belonging to another document cannot be appended
            ' directly.
            Dim node = doc.ImportNode(xmlInner, True)
            xmlEl.AppendChild(node)
        Next

    End Sub

End Class
