' Polygon feature layer tied to a set of RAS results, with its result profile kept in the layer's
' XML metadata. Saving writes the profile under a Parameters child element, and loading rebuilds
' it against Result when that element exists.
Option Explicit On
Imports Geospatial.GDALAssist
Imports Geospatial.Shapefile
Imports Geospatial.VectorFileFormats
Imports Geospatial
Imports Geospatial.SharedStructures
Imports RasMapperLib.Mapping
Imports RasMapperLib.ShapefileCSV
Imports Utility
Imports RasMapperLib.ContourToolBase
Imports RasMapperLib.ShapefileCSV.ShapefileCVSExtensions
Imports System.Xml

Partial Public Class PolygonResultLayer
	Inherits PolygonFeatureLayer
	Implements IResultProfile

	Public Property ContourPolygonValue As Single = 0
	Public Property Profile As ResultProfile Implements IResultProfile.Profile
	Public Property Result As RASResults
	Private _overwriteOutputFilename As String = ""

	Public ReadOnly Property SHPFilename As String
		Get
			' The shapefile path is the stored map base name with the .shp extension added.
			Return StoredMapBaseFilename & ".shp"
		End Get
	End Property

	Public Sub New(res As RASResults)
		MyBase.New("Polygon Result Layer")
		Me.Result = res
	End Sub
	Public Sub New(res As RASResults, lyrName As String, filename As String)
		MyBase.New(lyrName, filename)
		Me.Result = res
	End Sub

	Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, layernode As XmlElement)
		MyBase.XMLSaveMetadata(doc, layernode)
		Dim projPropsNode As Xml.XmlElement = doc.CreateElement("Parameters")
		layernode.AppendChild(projPropsNode)
		' Profile is used without a null check, so it must be assigned before the layer's metadata
		' is saved.
		Me.Profile.XMLSave(projPropsNode)
	End Sub
	Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
		MyBase.XMLLoadMetadata(xmlLayer)
		Dim paramsNode As XmlElement = xmlLayer.SelectSingleNode("Parameters")
		If paramsNode IsNot Nothing Then
			' The new profile is built from Result, which both constructors set; when there is no
			' Parameters node, the current Profile is kept.
			Me.Profile = New ResultProfile(Me.Result)
			Me.Profile.XMLLoad(paramsNode)
		End If
	End Sub

End Class
