' Holds the descriptive attributes of a plan and writes them to or reads them from a binary
' stream. The attributes are file names and titles, start and end times as both text and Date
' values, and compute and output timestep bases as both text and seconds. StreamOut and StreamIn
' visit the fields in one fixed sequence, and that sequence alone defines the stream layout, since
' no field names or tags are written.
Imports System.IO
Imports Utility.Extensions

Public Class PlanAttributes
  Implements Utility.Systems.IStreamableObject

  ''' <summary>
  ''' Strings start empty rather than Nothing, while the Date and Single fields start at their type
  ''' defaults (midnight on 1/1/0001 and 0).
  ''' </summary>
  Public PlanFilename As String = ""
  Public PlanTitle As String = ""
  Public PlanShortID As String = ""
  Public GeometryFilename As String = ""
  Public GeometryTitle As String = ""
  Public FlowFilename As String = ""
  Public FlowTitle As String = ""
  Public StartTimeString As String = ""
  Public EndTimeString As String = ""
  Public StartTime As Date
  Public EndTime As Date
  Public ComputeTimestepBaseString As String = ""
  Public ComputeTimestepBaseSeconds As Single
  Public OutputTimestepBaseString As String = ""
  Public OutputTimestepBaseSeconds As Single

  ''' <summary>
  ''' Writes all fifteen fields, strings through the WriteStringA extension and dates and singles
  ''' through Write overloads.
  ''' </summary>
  Public Sub StreamOut(bw As BinaryWriter) Implements Utility.Systems.IStreamableObject.StreamOut
    bw.WriteStringA(PlanFilename)
    bw.WriteStringA(PlanTitle)
    bw.WriteStringA(PlanShortID)
    bw.WriteStringA(GeometryFilename)
    bw.WriteStringA(GeometryTitle)
    bw.WriteStringA(FlowFilename)
    bw.WriteStringA(FlowTitle)
    bw.WriteStringA(StartTimeString)
    bw.WriteStringA(EndTimeString)
    bw.Write(StartTime)
    bw.Write(EndTime)
    bw.WriteStringA(ComputeTimestepBaseString)
    bw.Write(ComputeTimestepBaseSeconds)
    bw.WriteStringA(OutputTimestepBaseString)
    bw.Write(OutputTimestepBaseSeconds)
  End Sub

  ''' <summary>
  ''' Must read in exactly the order StreamOut writes, because adding, removing or reordering a
  ''' field on only one side shifts every later read.
  ''' </summary>
  Public Sub StreamIn(br As BinaryReader) Implements Utility.Systems.IStreamableObject.StreamIn
    PlanFilename = br.ReadStringA()
    PlanTitle = br.ReadStringA()
    PlanShortID = br.ReadStringA()
    GeometryFilename = br.ReadStringA()
    GeometryTitle = br.ReadStringA()
    FlowFilename = br.ReadStringA()
    FlowTitle = br.ReadStringA()
    StartTimeString = br.ReadStringA()
    EndTimeString = br.ReadStringA()
    StartTime = br.ReadDate()
    EndTime = br.ReadDate()
    ComputeTimestepBaseString = br.ReadStringA()
    ComputeTimestepBaseSeconds = br.ReadSingle()
    OutputTimestepBaseString = br.ReadStringA()
    OutputTimestepBaseSeconds = br.ReadSingle()
  End Sub
End Class
