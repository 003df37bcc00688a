''' <summary>
''' Point feature layer exposing a settable result profile through IResultProfile.
''' </summary>
Public Class PointResultLayer
	Inherits PointFeatureLayer
	Implements IResultProfile

	Public Sub New()
	End Sub

	Public Property Profile As ResultProfile Implements IResultProfile.Profile
End Class
