' Read-only record of one e-mailed report: a UTC timestamp, the address, the report, task and
' workspace ids, and the subject, all fixed by the constructor.
Namespace Data
  Friend Class TrackedEMailedReport
    Friend Sub New(ByVal pDateTimeUtc As DateTime, ByVal pEMailAddress As String, ByVal pReportId As Guid, ByVal pTaskId As Guid, ByVal pWorkspaceId As Guid, ByVal pSubject As String)
      _DateTimeUtc = pDateTimeUtc
      _EMailAddress = pEMailAddress
      _ReportId = pReportId
      _TaskId = pTaskId
      _WorkspaceId = pWorkspaceId
      _Subject = pSubject
    End Sub
    ''' <summary>
    ''' The local-time initializer is always overwritten by the only constructor, so the value seen
    ''' is the one passed in.
    ''' </summary>
    Friend ReadOnly Property DateTimeUtc As DateTime = DateTime.Now
    Friend ReadOnly Property EMailAddress As String = String.Empty
    Friend ReadOnly Property ReportId As Guid = Guid.Empty
    Friend ReadOnly Property TaskId As Guid = Guid.Empty
    Friend ReadOnly Property WorkspaceId As Guid = Guid.Empty
    Friend ReadOnly Property Subject As String = String.Empty
  End Class
End Namespace
