' Declares a public class that has no members or behavior of its own.
Imports Geospatial
Imports Utility.Extensions

Public Class CommandQueue

End Class
