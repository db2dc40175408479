' Keeps an ordered, lock-guarded list of execution log entries and turns it into other forms.
' Entries arrive through the constructor, AppendEntry or DeserializeFromByteArray. Only those
' passed to AppendEntry without the deserialised flag are also written, in English, to
' EnhancedTaskExecutionLogger. Readers work on a snapshot from GetEntries, so no caller iterates
' the live list. CalculateIndents walks that snapshot to assign nesting levels, which Export uses
' to indent rows in CSV, tab-separated text or HTML. SerializeToByteArray and
' DeserializeFromByteArray share one binary layout: a count followed by the entries.
Imports System.IO
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Threading
Imports QuabeTor.Server.Web

Namespace Execution

	Friend Class ExecutionLog

#Region "Construction and Destruction"

		''' <summary>
		''' Adds the given entries in argument order directly to the list, bypassing AppendEntry, so
		''' none of them goes to the enhanced logger; with no arguments the log starts empty.
		''' </summary>
		Friend Sub New(ParamArray pEntries() As ExecutionLogEntry)
			For Each lEntry In pEntries
				Me.Entries.Add(lEntry)
			Next
		End Sub

#End Region

#Region "Properties"

		''' <summary>
		''' Insertion order here drives both the indent calculation and serialisation; after
		''' construction every access goes through Lock.
		''' </summary>
		Private ReadOnly Property Entries As New List(Of ExecutionLogEntry)

		''' <summary>
		''' Shared by all instances so the enhanced logger always receives English text, whatever
		''' dictionary an export uses.
		''' </summary>
		Private Shared ReadOnly Property EnLanguageDictionaryForEnhancedTaskExecutionLogger As New LanguageDictionary("en", True)

		Private ReadOnly Property Lock As New Lockable

#End Region

#Region "Methods"

		''' <summary>
		''' Copies the list under the lock and returns the copy, so callers can enumerate while
		''' other threads append; entries added after the copy is taken are not in it.
		''' </summary>
		Friend Function GetEntries() As IEnumerable(Of ExecutionLogEntry)
			Dim lEntriesCopy As New List(Of ExecutionLogEntry)

			Using Lock.CreateLock
				lEntriesCopy.AddRange(Me.Entries)
			End Using

			Return lEntriesCopy
		End Function

		Friend Sub AppendEntry(pEntry As ExecutionLogEntry, Optional pIsFromDeserialisedEntry As Boolean = False)
			' The add and the logger call share one lock scope, so Write is called in the same
			' order the entries are stored.
			Using Lock.CreateLock
				Me.Entries.Add(pEntry)

				' DeserializeFromByteArray passes True here, so restoring a stored log produces no
				' enhanced-logger output.
				If Not pIsFromDeserialisedEntry Then
					EnhancedTaskExecutionLogger.Instance.Write(
						"ExecutionLogEntry" _
						, Function()
							' The English message is converted from HTML to plain text;
							' AdditionalInformation and StackTrace become Nothing when the
							' notification reports none.
							Return New With {
								.Message = Web.HtmlSupporter.ConvertHtmlToPlainText(pEntry.Notification.Message.GetLocalizedText(EnLanguageDictionaryForEnhancedTaskExecutionLogger)),
								.Type = pEntry.Notification.Type.ToString(),
								.AdditionalInformation = If(pEntry.Notification.HasAdditionalInformation, pEntry.Notification.AdditionalInformation, Nothing),
								.StackTrace = If(pEntry.Notification.HasStackTrace, pEntry.Notification.StackTrace, Nothing)
							}
						End Function
					)
				End If
			End Using
		End Sub

		''' <summary>
		''' Recomputes the levels of the whole log on each call; an entry that is not in the current
		''' snapshot makes the indexer throw KeyNotFoundException.
		''' </summary>
		Friend Function CalculateIndent(pEntry As ExecutionLogEntry) As Int16
			Return CalculateIndents()(pEntry)
		End Function

		''' <summary>
		''' CloseGroup lowers the level before its row is recorded, and OpenGroup raises it only
		''' after, so a group's closing entry lines up with its opening entry: for OpenGroup,
		''' OpenGroup, CloseGroup the recorded levels are 0, 1, 1. Fixed sets the level to
		''' IndentParameter and None resets it to 0, both before recording. Surplus CloseGroup
		''' entries drive the level below zero. Entries are dictionary keys, so two entries that
		''' compare equal make Add throw.
		''' </summary>
		Friend Function CalculateIndents() As Dictionary(Of ExecutionLogEntry, Int16)
			Dim lCurrentLevel As Int16 = 0
			Dim lResult As New Dictionary(Of ExecutionLogEntry, Int16)

			For Each lEntry In Me.GetEntries()
				Select Case lEntry.IndentType
					Case ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup
						lCurrentLevel -= 1
					Case ExecutionLogEntry.ExecutionLogEntryIndentType.Fixed
						lCurrentLevel = lEntry.IndentParameter
					Case ExecutionLogEntry.ExecutionLogEntryIndentType.None
						lCurrentLevel = 0
				End Select

				lResult.Add(lEntry, lCurrentLevel)

				Select Case lEntry.IndentType
					Case ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup
						lCurrentLevel += 1
				End Select
			Next

			Return lResult
		End Function

		''' <summary>
		''' Writes an Int32 count followed by each entry's own serialised form;
		''' DeserializeFromByteArray reads exactly this layout back.
		''' </summary>
		Friend Function SerializeToByteArray() As Byte()
			Dim lEntries = Me.GetEntries()

			Using lMemoryStream = New MemoryStream()
				Using lBinaryWriter = New BinaryWriter(lMemoryStream)
					'Number of Entries
					lBinaryWriter.Write(lEntries.Count())

					For Each lEntry In lEntries
						lEntry.Serialize(lBinaryWriter)
					Next
				End Using

				' ToArray runs after the BinaryWriter is disposed, which flushes it into the
				' stream; MemoryStream.ToArray still works after the stream is closed.
				Return lMemoryStream.ToArray()
			End Using
		End Function

		''' <summary>
		''' Reads the Int32 count, then that many entries through ExecutionLogEntry.Deserialize. A
		''' count of zero or less yields an empty log, and truncated content makes the reader throw
		''' EndOfStreamException.
		''' </summary>
		Friend Shared Function DeserializeFromByteArray(pContent As Byte()) As ExecutionLog
			Dim lResult As New ExecutionLog()

			Using lMemoryStream = New MemoryStream(pContent)
				Using lBinaryReader = New BinaryReader(lMemoryStream)
					Dim lEntriesLength = lBinaryReader.ReadInt32()

					For I = 0 To lEntriesLength - 1
						lResult.AppendEntry(ExecutionLogEntry.Deserialize(lBinaryReader), True)
					Next
				End Using
			End Using

			Return lResult
		End Function

		''' <summary>
		''' Each format walks CalculateIndents and localizes every notification with pDictionary.
		''' Each row carries the date, type caption, message, additional information and stack
		''' trace, and the result is UTF-8 bytes; unsupported file types throw.
		''' </summary>
		Friend Function Export(pFileType As FileType, pDictionary As LanguageDictionary) As Byte()
			Dim lValueComplete As String = String.Empty
			Dim lBackgroundColor As String = String.Empty
			Dim lNotification As LocalizedNotification = Nothing

			Dim lResult() As Byte = Nothing

			Select Case pFileType
				Case FileType.CsvFile
					Dim lCsvContent As New System.Text.StringBuilder()

					' Fields are separated by semicolons, and all except the date are wrapped in
					' double quotes with inner quotes doubled. The message is indented by four
					' spaces per level, so level 2 adds eight spaces. Line breaks in additional
					' information and stack trace become a literal \n, and no header row is
					' written.
					For Each lEntry In Me.CalculateIndents()
						lNotification = lEntry.Key.Notification.GetLocalizedNotification(pDictionary)

						'Date
						lValueComplete = lEntry.Key.DateTimeOfOccurrenceUtc.ToString("yyyy-MM-dd HH:mm:ss")

						'Type
						lValueComplete &= ";""" & LocalizationSupporter.GetEnumValueCaption(lNotification.Type).GetLocalizedText(pDictionary) & """"

						'Message
						lValueComplete &= ";""" & New String(" ", lEntry.Value * 4) & Web.HtmlSupporter.ConvertHtmlToPlainText(lNotification.Message).Replace("""", """""") & """"

						'AdditionalInformation
						lValueComplete &= ";""" & lNotification.AdditionalInformation.Replace(Environment.NewLine, "\n").Replace("""", """""") & """"

						'StackTrace
						lValueComplete &= ";""" & lNotification.StackTrace.Replace(Environment.NewLine, "\n").Replace("""", """""") & """"

						lCsvContent.AppendLine(lValueComplete)
					Next

					lResult = System.Text.UTF8Encoding.UTF8.GetBytes(lCsvContent.ToString())

				Case FileType.TextFile
					Dim lTextContent As New System.Text.StringBuilder()

					' Columns are tab-separated and the type caption is padded to 15 characters.
					' The message gets one extra tab per indent level, so level 2 starts after
					' three tabs.
					For Each lEntry In Me.CalculateIndents()
						lNotification = lEntry.Key.Notification.GetLocalizedNotification(pDictionary)

						'Date
						lValueComplete = lEntry.Key.DateTimeOfOccurrenceUtc.ToString("yyyy-MM-dd HH:mm:ss")

						'Type
						lValueComplete &= vbTab & LocalizationSupporter.GetEnumValueCaption(lNotification.Type).GetLocalizedText(pDictionary).PadRight(15)

						'Message
						lValueComplete &= vbTab & New String(vbTab, lEntry.Value) & Web.HtmlSupporter.ConvertHtmlToPlainText(lNotification.Message)

						'AdditionalInformation
						lValueComplete &= vbTab & lNotification.AdditionalInformation.Replace(Environment.NewLine, "\n")

						'StackTrace
						lValueComplete &= vbTab & lNotification.StackTrace.Replace(Environment.NewLine, "\n")

						lTextContent.AppendLine(lValueComplete)
					Next

					lResult = System.Text.UTF8Encoding.UTF8.GetBytes(lTextContent.ToString())

				Case FileType.HtmlDocument
					Dim lHtmlContent As New System.Text.StringBuilder()

					lHtmlContent.Append("<html><body><table style='font-family:Segoe UI;font-size:10pt;'>")

					For Each lEntry In Me.CalculateIndents()
						lNotification = lEntry.Key.Notification.GetLocalizedNotification(pDictionary)

						'Background Color
						Select Case lNotification.Type
							Case Notification.NotificationType.Information
								lBackgroundColor = "#ebedf5;"

							Case Notification.NotificationType.Warning
								lBackgroundColor = "#ededd5;"

							Case Notification.NotificationType.Exception
								lBackgroundColor = "#edd6d5;"
						End Select

						lHtmlContent.Append("<tr style='background-color:" & lBackgroundColor & "'>")

						'Date
						lHtmlContent.Append("<td style='vertical-align:top;padding:5px;'>")
						lHtmlContent.Append(lEntry.Key.DateTimeOfOccurrenceUtc.ToString("yyyy-MM-dd HH:mm:ss"))
						lHtmlContent.Append("</td>")

						'Type
						lHtmlContent.Append("<td style='vertical-align:top;padding:5px;'>")
						lHtmlContent.Append(LocalizationSupporter.GetEnumValueCaption(lNotification.Type).GetLocalizedText(pDictionary))
						lHtmlContent.Append("</td>")

						'Message
						lHtmlContent.Append("<td style='vertical-align:top;padding:5px;padding-left:" & (lEntry.Value * 10).ToString() & "px;'>")
						' The message goes in as is because it already carries HTML; the next two
						' fields are HTML-encoded and their line breaks turned into <br>.
						lHtmlContent.Append(lNotification.Message)
						lHtmlContent.Append("</td>")

						'AdditionalInformation
						lHtmlContent.Append("<td style='vertical-align:top;padding:5px;'>")
						lHtmlContent.Append(System.Net.WebUtility.HtmlEncode(lNotification.AdditionalInformation).Replace(Environment.NewLine, "<br>"))
						lHtmlContent.Append("</td>")

						'StackTrace
						lHtmlContent.Append("<td style='vertical-align:top;padding:5px;'>")
						lHtmlContent.Append(System.Net.WebUtility.HtmlEncode(lNotification.StackTrace).Replace(Environment.NewLine, "<br>"))
						lHtmlContent.Append("</td>")

						lHtmlContent.Append("</tr>")
					Next

					lHtmlContent.Append("</table></body></html>")

					lResult = System.Text.UTF8Encoding.UTF8.GetBytes(lHtmlContent.ToString())

				Case Else
					Throw New Exception("Execution logs cannot be exported to files of type '" & pFileType.ToString() & "'.")
			End Select

			Return lResult
		End Function

#End Region

	End Class

End Namespace
