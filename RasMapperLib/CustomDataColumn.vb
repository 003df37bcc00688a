''' <summary>
''' An attribute-table column that also carries how the table view shows it and the column
''' group it belongs to.
''' </summary>
Public Class CustomDataColumn
    Inherits DataColumn

    Public Property ViewState As DataColumnViewState
    Public Property Group As DataColumnGroup

    Public Sub New(columnName As String, dataType As Type, viewState As DataColumnViewState, group As DataColumnGroup)
        MyBase.New(columnName, dataType)
        Me.ViewState = viewState
        Me.Group = group
    End Sub
End Class

''' <summary>
''' A feature layer whose features are kept in the .rasmap file itself: the XML element that
''' holds them and the element name of each feature.
''' </summary>
Public Interface IRasmapFeatureLayer
    ReadOnly Property XMLGroupName As String
    ReadOnly Property XMLElementName As String
End Interface
