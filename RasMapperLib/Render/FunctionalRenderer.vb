' Empty placeholder class that has only a parameterless constructor.
Imports H5Assist.Caching.VB


Namespace Render
    Public Class FunctionalRenderer

        Public Sub New()

        End Sub

    End Class

End Namespace
