' Polyline feature layer that carries a result profile.
Option Strict On
Public Class PolylineResultLayer
	Inherits PolylineFeatureLayer
	Implements IResultProfile

	Public Property Profile As ResultProfile Implements IResultProfile.Profile

End Class
