''' <summary>
''' Non-entity log record, so it has no Id and is raw-cloned when an entity duplicates it; holds an
''' indent kind (default None), an Int16 parameter defaulting to Int16.MinValue, a UTC occurrence
''' time and a notification.
''' </summary>
Public Class ExecutionLogEntryStructure
    Inherits InteropStructure

#Region "Properties"

    <InteropStructureProperty(False)>
    Public Property IndentType() As ExecutionLogEntryIndentType = ExecutionLogEntryIndentType.None

    <InteropStructureProperty(False)>
    Public Property IndentParameter() As Int16 = Int16.MinValue

    <InteropStructureProperty(False)>
    Public Property DateTimeOfOccurrenceUtc() As Date = Date.MinValue

    <InteropStructureProperty(False)>
    Public Property Notification() As LocalizedNotificationStructure = Nothing

#End Region

    Public Enum ExecutionLogEntryIndentType As Byte
        None
        Fixed
        KeepCurrent
        OpenGroup
        CloseGroup
    End Enum
End Class
