' Serves page-based user interfaces. Each GET builds a new session and page, and later HandleEvent
' and DownloadFile requests find that session through the SessionId header. GetResponse first
' removes expired sessions, then resolves the session, then does the page work inside a
' UiServiceRequestContext whose recorded changes become the response. Subclasses supply CreatePage
' and may override InitializeSession.
Namespace Services

  Friend MustInherit Class UiService
    Inherits Service

    Private ReadOnly Property Sessions As New Collections.ConcurrentList(Of UiServiceSession)

    Protected Sub New()
      MyBase.New
    End Sub

    Friend NotOverridable Overrides Function GetResponse(pRequest As Http.HttpRequest) As Http.HttpResponse
      Dim lSession As UiServiceSession = Nothing
      Dim lSessionId As String = Nothing
      Dim lRequestType As String = String.Empty

      ' A request without a RequestType parameter is treated as GET; an unknown type falls through
      ' and returns Nothing.
      lRequestType = If(pRequest.Parameters.ContainsKey("RequestType"), pRequest.Parameters("RequestType"), "GET")

      Using Sessions.CreateLock
        For Each lCandidate In Sessions.ToList
          If lCandidate.HasExpired Then Sessions.Remove(lCandidate)
        Next
      End Using

      ' The SessionId must be sent as a HTTP Header
      Dim lHasSessionIdRequestParameter As Boolean = pRequest.Parameters.ContainsKey("SessionId")
      If lHasSessionIdRequestParameter Then Throw New Exception("SessionId must be sent as HTTP Header.")

      lSessionId = pRequest.FindHttpHeader("SessionId")
      ' A header that names an unknown or already removed session gives SessionExpired rather than
      ' a new session. Without the header, only a GET can proceed.
      If lSessionId IsNot Nothing Then
        lSession = GetAndExtendSession(lSessionId)
        If lSession Is Nothing Then Throw New Http.HttpException(Http.HttpExceptionReason.SessionExpired)
      End If

      Select Case lRequestType
        Case "GET"
          ' A GET always gets a fresh session and page, even when the header matched an existing
          ' session.
          lSession = CreateSession(pRequest.Url.Host, pRequest.User)
          If lSession Is Nothing Then Throw New Exception("Session not found for GET.")

          Using New UiServiceRequestContext(Me, pRequest.Url, pRequest.Parameters, lSession, pRequest.User, lSession.Page)
            lSession.Page.Initialize()

            Return Http.HttpResponse.FromHtmlCode(lSession.Page.ToOuterHtmlCode())
          End Using
        Case "HandleEvent"
          If lSession Is Nothing Then Throw New Exception("Session not found for HandleEvent.")

          Using New UiServiceRequestContext(Me, pRequest.Url, pRequest.Parameters, lSession, pRequest.User, lSession.Page)
            ' The client's view state is applied before the event runs, so the handler works on
            ' the state the client sent. A missing parameter throws KeyNotFoundException, and a
            ' malformed ComponentId throws from the Guid constructor.
            lSession.Page.ApplyViewState(Ui.ViewState.FromXmlDocumentCode(pRequest.Parameters("RequestData")))
            lSession.Page.ProcessEventHandlingRequest(New Ui.EventHandlingRequest(New Guid(pRequest.Parameters("ComponentId")), pRequest.Parameters("EventName"), pRequest.Parameters("EventSender"), pRequest.Parameters("EventParameter"), Convert.ToBoolean(pRequest.Parameters("IsBlockingEvent"))))
            ' This is evaluated before the Using ends, which matters because disposal clears the
            ' component sets the response is built from.
            Return UiServiceRequestContext.GetClientInstructionsResponse
          End Using
        Case "DownloadFile"
          If lSession Is Nothing Then Throw New Exception("Session not found for DownloadFile.")

          Using New UiServiceRequestContext(Me, pRequest.Url, pRequest.Parameters, lSession, pRequest.User, lSession.Page)
            Return GetFileDownloadResponse(lSession, New Guid(pRequest.Parameters("DownloadId")))
          End Using
        Case Else
      End Select

      Return Nothing
    End Function

    Private Function CreateSession(pHost As String, pUser As Persistency.Entities.User) As UiServiceSession
      Dim lSession As UiServiceSession = Nothing

      lSession = New UiServiceSession(pHost, pUser, AddressOf CreatePage)
      ' The hook runs before the session is added to the list, so GetSession cannot return a
      ' half-initialized session.
      InitializeSession(lSession)

      Sessions.Add(lSession)

      Return lSession
    End Function

    Protected Overridable Sub InitializeSession(pSession As UiServiceSession)
    End Sub

    Friend MustOverride Function CreatePage() As Ui.Page

    Friend Function GetSession(pId As String) As UiServiceSession
      Using Sessions.CreateLock
        For Each lSession In Sessions
          If lSession.Id = pId Then Return lSession
        Next
        Return Nothing
      End Using
    End Function

    Private Function GetAndExtendSession(pId As String) As UiServiceSession
      Dim lSession As UiServiceSession = Nothing

      Using Sessions.CreateLock
        lSession = GetSession(pId)
        If lSession Is Nothing Then Return Nothing

        ' Each successful lookup moves the expiry out by the configured SessionTimeout, so active
        ' sessions stay alive.
        lSession.ExtendExpiration(Persistency.Entities.ServerConfiguration.Read.SessionTimeout)
        Return lSession
      End Using
    End Function

    Friend Overridable Function GetFileDownloadResponse(pSession As UiServiceSession, pDownloadId As Guid) As Http.HttpResponse
      ' UiServiceRequestContext.InstructFileDownload registers downloads during an earlier event.
      ' They are not removed after being served, so the same id can be fetched again.
      If pSession.DownloadsById.ContainsKey(pDownloadId) = False Then
        Return Nothing
      End If

      Return Http.HttpResponse.FromFileDownload(pSession.DownloadsById(pDownloadId))
    End Function

  End Class

End Namespace
