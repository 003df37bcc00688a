' Turns a result HDF file into either a RiverMap, through RASGeometry, or a ResultMetadata
' snapshot of profile times, profile names and result-type flags taken from RASResults.
' ReadResultInfo builds the RASResults itself, while ParseResultInfo applies the same copying
' rules to one the caller already holds. A nonempty ErrorMessage on the source, or an exception
' while copying, is reported in ResultMetadata.ErrorMessage and not thrown.
Imports RasMapperLib.Mapping

Public Class ResultHelper

  ''' <summary>
  ''' A new RASGeometry is built on every call, and its RiverMap is returned directly.
  ''' </summary>
  Public Shared Function ReadGeometryInfo(resultHdfFile As String) As RiverMap
    Dim geoFile = New RASGeometry(resultHdfFile)
    Return geoFile.CreateRiverMap(False)
  End Function

  Public Shared Function ReadResultInfo(resultHdfFile As String) As ResultMetadata
    Dim resultsFile = New RASResults(resultHdfFile)

    Dim res = New ResultMetadata()
    ' Any nonempty ErrorMessage takes this branch, and the result-type flags are still copied from
    ' the results object.
    If resultsFile.ErrorMessage <> "" Then
      res.ErrorMessage = resultsFile.ErrorMessage
      ' New Date(0) {} has upper bound 0, so it is a one-element array holding the default Date,
      ' not an empty one, and the names array likewise holds one Nothing.
      res.ProfileDateTimes = New Date(0) {}
      res.ProfileNames = New String(0) {}
      res.SteadyHydraulics = resultsFile.SteadyHydraulics
      res.QuasiUnsteadyHydraulics = resultsFile.QuasiUnsteadyHydraulics
      res.UnsteadyHydraulics = resultsFile.UnsteadyHydraulics
      res.UnsteadySediment = resultsFile.UnsteadySediment
      res.UncertaintyAnalysis = resultsFile.UncertaintyAnalysis
    Else
      ' Arrays are copied before the flags. If Clone throws, the flags stay False and ErrorMessage
      ' holds the exception message.
      Try
        ' Clone gives a shallow copy, so later changes to the RASResults arrays do not reach the
        ' metadata, and a Nothing array makes the call throw into the Catch.
        res.ProfileDateTimes = TryCast(resultsFile.ProfileDateTimes.Clone(), Date())
        res.ProfileNames = TryCast(resultsFile.ProfileNames.Clone(), String())
        res.SteadyHydraulics = resultsFile.SteadyHydraulics
        res.QuasiUnsteadyHydraulics = resultsFile.QuasiUnsteadyHydraulics
        res.UnsteadyHydraulics = resultsFile.UnsteadyHydraulics
        res.UnsteadySediment = resultsFile.UnsteadySediment
        res.UncertaintyAnalysis = resultsFile.UncertaintyAnalysis
      Catch ex As Exception
        ' Only the message is kept, and the exception object with its stack trace is dropped.
        res.ErrorMessage = ex.Message
        res.ProfileDateTimes = New Date(0) {}
        res.ProfileNames = New String(0) {}
      End Try
    End If

    Return res
  End Function

  ''' <summary>
  ''' Applies the same rules as ReadResultInfo to a RASResults the caller already created, so no new
  ''' one is constructed here.
  ''' </summary>
  Public Shared Function ParseResultInfo(res As RASResults) As ResultMetadata
    Dim data = New ResultMetadata()
    If res.ErrorMessage <> "" Then
      data.ErrorMessage = res.ErrorMessage
      data.ProfileDateTimes = New Date(0) {}
      data.ProfileNames = New String(0) {}
      data.SteadyHydraulics = res.SteadyHydraulics
      data.QuasiUnsteadyHydraulics = res.QuasiUnsteadyHydraulics
      data.UnsteadyHydraulics = res.UnsteadyHydraulics
      data.UnsteadySediment = res.UnsteadySediment
      data.UncertaintyAnalysis = res.UncertaintyAnalysis
    Else
      Try
        data.ProfileDateTimes = TryCast(res.ProfileDateTimes.Clone(), Date())
        data.ProfileNames = TryCast(res.ProfileNames.Clone(), String())
        data.SteadyHydraulics = res.SteadyHydraulics
        data.QuasiUnsteadyHydraulics = res.QuasiUnsteadyHydraulics
        data.UnsteadyHydraulics = res.UnsteadyHydraulics
        data.UnsteadySediment = res.UnsteadySediment
        data.UncertaintyAnalysis = res.UncertaintyAnalysis
      Catch ex As Exception
        data.ErrorMessage = ex.Message
        ' The fallback arrays again have one element each, matching the error branch above.
        data.ProfileDateTimes = New Date(0) {}
        data.ProfileNames = New String(0) {}
      End Try
    End If

    Return data
  End Function

End Class
