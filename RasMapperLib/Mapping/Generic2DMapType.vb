' Wraps one generic 2D result dataset as a map type. The constructors register it with the
' MapTypes base under the "Generic2D" XML name. GetUnits reads the units from the results file
' only when none were supplied, and XMLSave and XMLLoad round-trip the output block, dataset name
' and min/max flag.
Imports H5Assist
Imports RasMapperLib.Mapping
Namespace Mapping
<Diagnostics.DebuggerDisplay("({HDF5Dataset})")>
Public Class Generic2DMapType
  Inherits MapTypes
  Public Const sXMLName = "Generic2D"

  Public HDF5Dataset As String
  Public OutputBlock As String
  Private _units As String


  ''' <summary>
  ''' The override name is passed for both name arguments of the base.
  ''' </summary>
  Public Sub New(outputBlock As String, h5Dataset As String, overrideName As String, useDatasetMinMax As Boolean, units As String)
    MyBase.New(sXMLName,
                         overrideName,
                         overrideName,
                         "A general map-type for 2D-only datasets",
                         True, False, False,
                         False, False, False,
                         True, MapTypes.UnitType.Unitless, {0, 1}, useDatasetMinMax)
    Me.OutputBlock = outputBlock
    HDF5Dataset = h5Dataset
    _units = units
  End Sub

  ''' <summary>
  ''' Leaves _units as Nothing, so GetUnits looks the units up on its first call.
  ''' </summary>
  Public Sub New(outputBlock As String, h5Dataset As String, useDatasetMinMax As Boolean)
    MyBase.New(sXMLName,
                         "Generic 2D Map",
                         h5Dataset,
                         "A general map-type for 2D-only datasets",
                         True, False, False,
                         False, False, False,
                         True, MapTypes.UnitType.Unitless, {0, 1}, useDatasetMinMax)
    Me.OutputBlock = outputBlock
    HDF5Dataset = h5Dataset
  End Sub


  Public Function GetUnits(outputBlock As String, d2AreaName As String) As String
    ' Caches the first lookup, so later calls return it without reopening the file, even when
    ' called with different arguments.
    If _units Is Nothing Then
      Using hr As New H5Assist.VB.H5Reader(HDF5Dataset)
        Dim g2p = Generic2DMapParameters.Generic2DParametersFromDataSet(hr, outputBlock, d2AreaName, HDF5Dataset)
        _units = g2p.Units
      End Using
    End If
    Return _units
  End Function

  Public Overrides Sub XMLSave(node As Xml.XmlElement)
    MyBase.XMLSave(node)
    node.SetAttribute("OutputBlock", OutputBlock)
    node.SetAttribute("Dataset", HDF5Dataset)
    node.SetAttribute("UseDatasetMinMax", DefaultUseDatasetMinMax.ToString)
  End Sub

  Public Shared Function XMLLoad(node As Xml.XmlNode) As Generic2DMapType
    Dim ob As String = Utilities.XML.StringAttribute(node, "OutputBlock", "")
    Dim d2 As String = Utilities.XML.StringAttribute(node, "Dataset", "")
    Dim mm As Boolean = Utilities.XML.BooleanAttribute(node, "UseDatasetMinMax", False)
    ' Units and override name are not saved, so a loaded instance uses the dataset name and looks
    ' its units up lazily.
    Return New Generic2DMapType(ob, d2, mm)
  End Function

End Class

End Namespace
