Imports QuabeTor.Server.Data

Namespace Execution
	''' <summary>
	''' Represents the logged entry of a task execution.
	''' </summary>
	Friend Class ExecutionLogEntry

#Region "nested types"
		''' <summary>
		''' Defines, how the <see cref="ExecutionLogEntry"/> will be treated during display of the log.
		''' </summary>
		Friend Enum ExecutionLogEntryIndentType As Byte
			''' <summary>
			''' The entry will always be displayed in the root level of the log display
			''' </summary>
			None
			''' <summary>
			''' The entry will be displayed at the specified indent level
			''' </summary>
			Fixed
			''' <summary>
			''' The entry will be displayed at the same indent level as the previous entry
			''' </summary>
			KeepCurrent
			''' <summary>
			''' The entry will be displayed at the same indent level as the previous entry and will cause an increase of the indent level for all subsequent entries
			''' </summary>
			OpenGroup
			''' <summary>
			''' The entry will be displayed at a one level lower indent level as the previous entry and will reset the indent level decrease caused by the preceeding opening entry
			''' </summary>
			CloseGroup
		End Enum
#End Region

#Region "properties"
		Friend Property IndentType As ExecutionLogEntryIndentType = ExecutionLogEntryIndentType.None
		''' <summary>
		''' Short.MinValue unless a caller supplies a level. The value is only meaningful for Fixed,
		''' but it is serialized for every type.
		''' </summary>
		Friend Property IndentParameter As Short = Short.MinValue
		Friend Property DateTimeOfOccurrenceUtc As Date = Date.MaxValue
		Friend Property Notification As Notification = Nothing
#End Region

		''' <summary>
		''' Creates a new <see cref="ExecutionLogEntry"/> instance, which does not cause indent level changes.
		''' </summary>
		''' <param name="pIndentType">Defines, how the <see cref="ExecutionLogEntry"/> will be treated during display of the log</param>
		''' <param name="pNotificationType">The <see cref="Notification.NotificationType"/> of the <see cref="Notification"/> to be distplayed to the user</param>
		''' <param name="pNotificationMessagePath">The localization path of the message text of the <see cref="Notification"/> to be distplayed to the user</param>
		''' <param name="pNotificationParameters">The parameters of the message text of the <see cref="Notification"/> to be distplayed to the user</param>
		''' <param name="pNotificationAdditionalInformation">Additional information about the <see cref="Notification"/> to be distplayed to the user</param>
		''' <param name="pNotificationStackTrace">The stack trace of the <see cref="Notification"/> to be distplayed to the user</param>
		Friend Sub New(pIndentType As ExecutionLogEntryIndentType, pNotificationType As Notification.NotificationType, pNotificationMessagePath As String, pNotificationParameters() As Localization.LocalizableString, Optional pNotificationAdditionalInformation As String = "", Optional pNotificationStackTrace As String = "")
			' Non-fixed entries get Short.MinValue as the indent parameter.
			Me.New(pIndentType, Short.MinValue, pNotificationType, pNotificationMessagePath, pNotificationParameters, pNotificationAdditionalInformation, pNotificationStackTrace)
		End Sub

		''' <summary>
		''' Creates a new <see cref="ExecutionLogEntry"/> instance.
		''' </summary>
		''' <param name="pIndentType">Defines, how the <see cref="ExecutionLogEntry"/> will be treated during display of the log</param>
		''' <param name="pIndentParameter">The indent level to be used for display of the <see cref="ExecutionLogEntry"/> - only used, if the <see cref="ExecutionLogEntryIndentType"/> is defined as <see cref="ExecutionLogEntryIndentType.Fixed"/></param>
		''' <param name="pNotificationType">The <see cref="Notification.NotificationType"/> of the <see cref="Notification"/> to be distplayed to the user</param>
		''' <param name="pNotificationMessagePath">The localization path of the message text of the <see cref="Notification"/> to be distplayed to the user</param>
		''' <param name="pNotificationParameters">The parameters of the message text of the <see cref="Notification"/> to be distplayed to the user</param>
		''' <param name="pNotificationAdditionalInformation">Additional information about the <see cref="Notification"/> to be distplayed to the user</param>
		''' <param name="pNotificationStackTrace">The stack trace of the <see cref="Notification"/> to be distplayed to the user</param>
		Friend Sub New(pIndentType As ExecutionLogEntryIndentType, pIndentParameter As Short, pNotificationType As Notification.NotificationType, pNotificationMessagePath As String, pNotificationParameters() As Localization.LocalizableString, pNotificationAdditionalInformation As String, pNotificationStackTrace As String)
			' The timestamp is taken now in UTC. The title is a fixed localization path under the
			' root namespace of ExecutionLogEntry, with no parameters. The message uses the
			' caller's path and parameters.
			Me.New(pIndentType, pIndentParameter, DateTime.UtcNow, New Notification(pNotificationType, New Localization.LocalizableString("[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(GetType(ExecutionLogEntry)) & ".Notification.Title@]", {}), New Localization.LocalizableString(pNotificationMessagePath, pNotificationParameters), pNotificationAdditionalInformation, pNotificationStackTrace))
		End Sub

		''' <summary>
		''' Creates a new <see cref="ExecutionLogEntry"/> instance.
		''' </summary>
		''' <param name="pIndentType">Defines, how the <see cref="ExecutionLogEntry"/> will be treated during display of the log</param>
		''' <param name="pIndentParameter">The indent level to be used for display of the <see cref="ExecutionLogEntry"/> - only used, if the <see cref="ExecutionLogEntryIndentType"/> is defined as <see cref="ExecutionLogEntryIndentType.Fixed"/></param>
		''' <param name="pDateTimeOfOccurrenceUtc">The point in time, when the <see cref="ExecutionLogEntry"/> occured</param>
		''' <param name="pNotification">The <see cref="Notification"/> to be distplayed to the user</param>
		Private Sub New(pIndentType As ExecutionLogEntryIndentType, pIndentParameter As Short, pDateTimeOfOccurrenceUtc As DateTime, pNotification As Notification)
			' All public constructors end here. The deserializer calls this directly, so no
			' timestamp or notification is rebuilt on read.
			Me.IndentType = pIndentType
			Me.IndentParameter = pIndentParameter
			Me.DateTimeOfOccurrenceUtc = pDateTimeOfOccurrenceUtc
			Me.Notification = pNotification
		End Sub

		''' <summary>
		''' Writes the log entry to a specified <see cref="IO.BinaryWriter"/>.
		''' </summary>
		''' <param name="pWriter">The <see cref="IO.BinaryWriter"/> to serialize the log entry to</param>
		Friend Sub Serialize(pWriter As System.IO.BinaryWriter)

			' Binary layout: 1 byte indent type, 2 bytes indent parameter, 8 bytes ticks, then the
			' notification. Deserialize must read in exactly this order.
			pWriter.Write(Convert.ToByte(Me.IndentType))
			pWriter.Write(Me.IndentParameter)
			' Only ticks are written, so the DateTimeKind is lost. An entry written with Kind Utc
			' reads back with the same ticks but Kind Unspecified.
			pWriter.Write(Me.DateTimeOfOccurrenceUtc.Ticks)
			Me.Notification.Serialize(pWriter)

		End Sub

		''' <summary>
		''' Reads the log entry from a specifed <see cref="IO.BinaryReader"/>.
		''' </summary>
		''' <param name="pReader">The <see cref="IO.BinaryReader"/> to deserialize the log entry from</param>
		''' <returns>The deserialized log entry</returns>
		Friend Shared Function Deserialize(pReader As System.IO.BinaryReader) As ExecutionLogEntry
			' VB evaluates arguments left to right, so this argument order is the read order.
			' Reordering the constructor parameters would break the format. CType does not
			' validate the byte, so an unknown value yields an undefined indent type instead of an
			' error.
			Return New ExecutionLogEntry(CType(pReader.ReadByte(), ExecutionLogEntryIndentType), pReader.ReadInt16(), New Date(pReader.ReadInt64(), DateTimeKind.Unspecified), Notification.Deserialize(pReader))
		End Function

	End Class
End Namespace
