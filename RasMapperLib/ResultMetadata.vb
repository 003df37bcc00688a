''' <summary>
''' Plain result summary filled by ResultHelper, where ErrorMessage stays Nothing unless reading or
''' copying failed.
''' </summary>
Public Class ResultMetadata
  Public ErrorMessage As String
  Public ProfileDateTimes() As Date
  Public ProfileNames() As String
  Public SteadyHydraulics As Boolean
  Public QuasiUnsteadyHydraulics As Boolean
  Public UnsteadyHydraulics As Boolean
  Public UnsteadySediment As Boolean
  Public UncertaintyAnalysis As Boolean
End Class
