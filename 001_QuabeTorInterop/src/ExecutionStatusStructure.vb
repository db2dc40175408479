''' <summary>
''' Records an execution's status, its UTC start and end times, and a read-only collection of log
''' entries. Until they are set, the status is NotStarted and both times are DateTime.MinValue.
''' </summary>
Public Class ExecutionStatusStructure
  Inherits InteropStructure

  <InteropStructureProperty(False)> Public Property Status As ExecutionStatus = ExecutionStatus.NotStarted

  <InteropStructureProperty(False)> Public Property StartDateTimeUtc As DateTime = DateTime.MinValue

  <InteropStructureProperty(False)> Public Property EndDateTimeUtc As DateTime = DateTime.MinValue

  <InteropStructureProperty(False)> Public ReadOnly Property LogEntries As InteropStructureCollection(Of ExecutionLogEntryStructure) = New InteropStructureCollection(Of ExecutionLogEntryStructure)

End Class
