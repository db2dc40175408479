' Stores report documents in a shared, lock-guarded dictionary keyed by id, so one request can
' store a download and a later one can collect it once.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Threading

Friend Class HttpDownloadCache
	Inherits Lockable

	Private Shared ReadOnly Property Lock As New Lockable
	Private Shared ReadOnly Property Cache As New Dictionary(Of String, ReportDocument)

	Friend Shared Sub SetContent(pId As String, pDownload As ReportDocument)
		Using Lock.CreateLock
			Cache(pId) = pDownload
		End Using
	End Sub

	''' <summary>
	''' Returns Nothing when the id is absent, since the result is never assigned in that case.
	''' </summary>
	Friend Shared Function GetAndRemoveContent(pId As String) As ReportDocument
		Using Lock.CreateLock
			If Cache.ContainsKey(pId) Then
				GetAndRemoveContent = Cache(pId)

				Cache.Remove(pId)
			End If
		End Using
	End Function

End Class
