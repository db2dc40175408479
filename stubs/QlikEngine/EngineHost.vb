' Stand-in for a Qlik Sense engine and its proxy (a host program, not to be had here), listening on
' localhost. It serves what the server's Qlik Sense connectors reach:
'   ws://host:port[/virtualproxy]/app[/<appId>[/identity/<id>]]   the engine's JSON-RPC web socket;
'       it sends OnConnected first, then answers requests (see EngineSession)
'   GET  [/virtualproxy]/qrs/about                    200, or with users set and no session a 302
'                                                     to the login form below; a Bearer token gets
'                                                     a session cookie (JWT sign-in is not checked)
'   POST [/virtualproxy]/internal_forms_authentication/   form fields username, pwd: 200 with the
'                                                     X-Qlik-Session cookie, or 401
'   GET  [/virtualproxy]/qps/csrftoken                the qlik-csrf-token header
'   GET  .../sense-themes-default/<id>/theme.json and .../extensions/<id>/theme.json   app themes
'   GET  [/virtualproxy]/single/?appid=<appId>&obj=<id>[&identity=<id>]   the object drawn as a
'                                                     plain page (see SingleObjectPage), 404 for
'                                                     an unknown app or object
' Mono's HttpListener has no web sockets (AcceptWebSocketAsync is not implemented), so HTTP and
' the web socket handshake and frames (RFC 6455) are served here over a TcpListener.
' With users set, web sockets and pages without a valid session cookie or Bearer token are refused
' (401). A page with the identity of an open web socket shows the object in that socket's session.
' Not served: TLS (https/wss, which the SaaS connector always uses), the SaaS REST API, and the
' rendered sheets of the client (/sense/app/..., /single/?...&sheet=...).
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading

Namespace QlikEngine.StandIn

  Public Class EngineHost
    Implements IDisposable

    ''' <summary>One HTTP request as read from the connection.</summary>
    Private Class Request
      Public Method As String
      Public Path As String
      Public Query As String
      Public ReadOnly Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      Public Body As Byte() = {}

      Public Function Header(pName As String) As String
        Dim lValue As String = Nothing
        Return If(Headers.TryGetValue(pName, lValue), lValue, String.Empty)
      End Function

      Public Function Cookie(pName As String) As String
        For Each lPart In Header("Cookie").Split(";"c)
          Dim lPair As String() = lPart.Trim.Split({"="c}, 2)
          If lPair.Length = 2 AndAlso lPair(0) = pName Then Return lPair(1)
        Next
        Return Nothing
      End Function
    End Class

    Public ReadOnly Property Port As Integer
    Public ReadOnly Property Apps As New List(Of EngineApp)
    ''' <summary>Accounts for the forms login (name, password); empty means no login is asked.</summary>
    Public ReadOnly Property Users As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property Log As Action(Of String)

    Private ReadOnly Listeners As New List(Of TcpListener)
    Private ReadOnly Tickets As New HashSet(Of String)
    Private ReadOnly SessionsByIdentity As New Dictionary(Of String, EngineSession)
    Private ReadOnly CsrfToken As String = Guid.NewGuid.ToString("N")
    Private Stopped As Boolean

    Public Sub New(pPort As Integer, pAppFiles As IEnumerable(Of String))
      Port = pPort
      For Each lFile In pAppFiles
        Apps.Add(New EngineApp(lFile))
      Next
    End Sub

    ''' <summary>Listens on the loopback addresses of this machine, IPv4 and (where there is one) IPv6.</summary>
    Public Sub Start()
      Listeners.Add(New TcpListener(IPAddress.Loopback, Port))
      Listeners(0).Start()
      Try
        Dim lListener As New TcpListener(IPAddress.IPv6Loopback, Port)
        lListener.Start()
        Listeners.Add(lListener)
      Catch ex As SocketException
      End Try
      For Each lListener In Listeners
        Dim lThread As New Thread(Sub() AcceptLoop(lListener)) With {.IsBackground = True, .Name = "QlikEngine"}
        lThread.Start()
      Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Stopped = True
      For Each lListener In Listeners
        lListener.Stop()
      Next
    End Sub

    Private Sub AcceptLoop(pListener As TcpListener)
      Do While Not Stopped
        Dim lClient As TcpClient
        Try
          lClient = pListener.AcceptTcpClient()
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
          Exit Do
        End Try
        Dim lThread As New Thread(Sub() Serve(lClient)) With {.IsBackground = True}
        lThread.Start()
      Loop
    End Sub

    Private Sub Write(pText As String)
      If Log IsNot Nothing Then Log.Invoke(pText)
    End Sub

    Private Sub Serve(pClient As TcpClient)
      Using pClient
        Dim lStream As NetworkStream = pClient.GetStream()
        Try
          Dim lRequest As Request = ReadRequest(lStream)
          If lRequest Is Nothing Then Return
          Write(lRequest.Method & " " & lRequest.Path & lRequest.Query)
          If lRequest.Header("Upgrade").Equals("websocket", StringComparison.OrdinalIgnoreCase) Then
            ServeSocket(lStream, lRequest)
          ElseIf lRequest.Path.EndsWith("/qrs/about") Then
            ServeAbout(lStream, lRequest, lRequest.Path.Substring(0, lRequest.Path.Length - "/qrs/about".Length))
          ElseIf lRequest.Path.Contains("/internal_forms_authentication") AndAlso lRequest.Method = "POST" Then
            ServeLogin(lStream, lRequest)
          ElseIf lRequest.Path.EndsWith("/qps/csrftoken") Then
            Answer(lStream, 200, "application/json", "{}", "qlik-csrf-token: " & CsrfToken)
          ElseIf lRequest.Path.EndsWith("/theme.json") Then
            ServeTheme(lStream, lRequest.Path)
          ElseIf lRequest.Path.EndsWith("/single/") Then
            ServeSingleObject(lStream, lRequest)
          Else
            Answer(lStream, 404, "text/plain", "Not found")
          End If
        Catch ex As IOException
          Write("Connection closed: " & ex.Message)
        Catch ex As Exception
          Write("Error: " & ex.ToString)
        End Try
      End Using
    End Sub

    Private Shared Function ReadRequest(pStream As Stream) As Request
      Dim lHead As New List(Of Byte)
      Do
        Dim lByte As Integer = pStream.ReadByte()
        If lByte < 0 Then Return Nothing
        lHead.Add(CByte(lByte))
        If lHead.Count >= 4 AndAlso lHead(lHead.Count - 4) = 13 AndAlso lHead(lHead.Count - 3) = 10 AndAlso lHead(lHead.Count - 2) = 13 AndAlso lHead(lHead.Count - 1) = 10 Then Exit Do
        If lHead.Count > 65536 Then Throw New IOException("The request head is too long.")
      Loop
      Dim lLines As String() = Encoding.ASCII.GetString(lHead.ToArray).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
      Dim lRequestLine As String() = lLines(0).Split(" "c)
      Dim lRequest As New Request With {.Method = lRequestLine(0)}
      Dim lTarget As String = If(lRequestLine.Length > 1, lRequestLine(1), "/")
      Dim lQueryStart As Integer = lTarget.IndexOf("?"c)
      lRequest.Path = Uri.UnescapeDataString(If(lQueryStart < 0, lTarget, lTarget.Substring(0, lQueryStart)))
      lRequest.Query = If(lQueryStart < 0, String.Empty, lTarget.Substring(lQueryStart))
      For Each lLine In lLines.Skip(1)
        Dim lColon As Integer = lLine.IndexOf(":"c)
        If lColon <= 0 Then Continue For
        Dim lName As String = lLine.Substring(0, lColon).Trim
        Dim lValue As String = lLine.Substring(lColon + 1).Trim
        If lRequest.Headers.ContainsKey(lName) Then lValue = lRequest.Headers(lName) & If(lName.Equals("Cookie", StringComparison.OrdinalIgnoreCase), "; ", ", ") & lValue
        lRequest.Headers(lName) = lValue
      Next
      Dim lLength As Integer
      If Integer.TryParse(lRequest.Header("Content-Length"), lLength) AndAlso lLength > 0 Then lRequest.Body = ReadExactly(pStream, lLength)
      Return lRequest
    End Function

    Private Shared Sub Answer(pStream As Stream, pStatus As Integer, pContentType As String, pBody As String, ParamArray pHeaders As String())
      Dim lBody As Byte() = Encoding.UTF8.GetBytes(pBody)
      Dim lReason As String = If(pStatus = 200, "OK", If(pStatus = 302, "Found", If(pStatus = 401, "Unauthorized", If(pStatus = 404, "Not Found", "Error"))))
      Dim lHead As New StringBuilder
      lHead.Append("HTTP/1.1 " & pStatus & " " & lReason & vbCrLf)
      lHead.Append("Content-Type: " & pContentType & vbCrLf)
      lHead.Append("Content-Length: " & lBody.Length & vbCrLf)
      lHead.Append("Connection: close" & vbCrLf)
      For Each lHeader In pHeaders
        lHead.Append(lHeader & vbCrLf)
      Next
      lHead.Append(vbCrLf)
      Dim lHeadBytes As Byte() = Encoding.ASCII.GetBytes(lHead.ToString)
      pStream.Write(lHeadBytes, 0, lHeadBytes.Length)
      pStream.Write(lBody, 0, lBody.Length)
      pStream.Flush()
    End Sub

    Private Function HasSession(pRequest As Request) As Boolean
      Dim lTicket As String = pRequest.Cookie("X-Qlik-Session")
      SyncLock Tickets
        If lTicket IsNot Nothing AndAlso Tickets.Contains(lTicket) Then Return True
      End SyncLock
      Return pRequest.Header("Authorization").StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function NewTicketCookie() As String
      Dim lTicket As String = Guid.NewGuid.ToString("N")
      SyncLock Tickets
        Tickets.Add(lTicket)
      End SyncLock
      Return "Set-Cookie: X-Qlik-Session=" & lTicket & "; Path=/; HttpOnly"
    End Function

    Private Sub ServeAbout(pStream As Stream, pRequest As Request, pVirtualProxy As String)
      If pRequest.Header("Authorization").StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then
        Answer(pStream, 200, "application/json", "{""buildVersion"":""stand-in""}", NewTicketCookie())
      ElseIf Users.Count > 0 AndAlso Not HasSession(pRequest) Then
        Answer(pStream, 302, "text/plain", String.Empty, "Location: http://" & pRequest.Header("Host") & pVirtualProxy & "/internal_forms_authentication/?targetId=" & Guid.NewGuid.ToString)
      Else
        Answer(pStream, 200, "application/json", "{""buildVersion"":""stand-in""}")
      End If
    End Sub

    ''' <summary>The names and values of a form body or query string (name=value pairs joined by &amp;).</summary>
    Private Shared Function ParseUrlEncoded(pText As String) As Dictionary(Of String, String)
      Dim lValues As New Dictionary(Of String, String)
      For Each lPair In pText.Split("&"c)
        Dim lParts As String() = lPair.Split({"="c}, 2)
        If lParts.Length = 2 Then lValues(Uri.UnescapeDataString(lParts(0).Replace("+", " "))) = Uri.UnescapeDataString(lParts(1).Replace("+", " "))
      Next
      Return lValues
    End Function

    Private Sub ServeLogin(pStream As Stream, pRequest As Request)
      Dim lForm As Dictionary(Of String, String) = ParseUrlEncoded(Encoding.UTF8.GetString(pRequest.Body))
      Dim lName As String = If(lForm.ContainsKey("username"), lForm("username"), String.Empty)
      lName = lName.Substring(lName.LastIndexOf("\"c) + 1)
      Dim lPassword As String = Nothing
      If Users.TryGetValue(lName, lPassword) AndAlso lForm.ContainsKey("pwd") AndAlso lForm("pwd") = lPassword Then
        Answer(pStream, 200, "text/html", "<html><body>Logged in.</body></html>", NewTicketCookie())
      Else
        Answer(pStream, 401, "text/html", "<html><body>The user name or password is not correct.</body></html>")
      End If
    End Sub

    Private Sub ServeTheme(pStream As Stream, pPath As String)
      Dim lParts As String() = pPath.Split("/"c)
      Dim lId As String = If(lParts.Length >= 2, lParts(lParts.Length - 2), String.Empty)
      For Each lApp In Apps
        If lApp.Themes(lId) IsNot Nothing Then
          Answer(pStream, 200, "application/json", lApp.Themes(lId).ToString)
          Return
        End If
      Next
      If lId = "sense" Then
        Answer(pStream, 200, "application/json", "{""fontFamily"":""QlikView Sans, sans-serif""}")
      Else
        Answer(pStream, 404, "text/plain", "Theme not found")
      End If
    End Sub

    Private Sub ServeSocket(pStream As Stream, pRequest As Request)
      If Not pRequest.Path.Contains("/app") Then
        Answer(pStream, 404, "text/plain", "Not found")
        Return
      End If
      If Users.Count > 0 AndAlso Not HasSession(pRequest) Then
        Answer(pStream, 401, "text/plain", "Unauthorized")
        Return
      End If
      Dim lAccept As String
      Using lSha1 As SHA1 = SHA1.Create()
        lAccept = Convert.ToBase64String(lSha1.ComputeHash(Encoding.ASCII.GetBytes(pRequest.Header("Sec-WebSocket-Key") & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
      End Using
      Dim lHandshake As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & lAccept & vbCrLf & vbCrLf)
      pStream.Write(lHandshake, 0, lHandshake.Length)
      Dim lSession As New EngineSession(Me)
      Dim lIdentityAt As Integer = pRequest.Path.IndexOf("/identity/")
      Dim lIdentity As String = If(lIdentityAt < 0, Nothing, pRequest.Path.Substring(lIdentityAt + "/identity/".Length))
      SyncLock SessionsByIdentity
        If lIdentity IsNot Nothing Then SessionsByIdentity(lIdentity) = lSession
      End SyncLock
      SendFrame(pStream, 1, Encoding.UTF8.GetBytes("{""jsonrpc"":""2.0"",""method"":""OnConnected"",""params"":{""qSessionState"":""SESSION_CREATED""}}"))
      Try
        Do
          Dim lMessage As String = ReceiveMessage(pStream)
          If lMessage Is Nothing Then Exit Do
          Write("  <- " & If(lMessage.Length > 300, lMessage.Substring(0, 300) & "...", lMessage))
          Dim lReply As String
          Try
            SyncLock lSession
              lReply = lSession.HandleMessage(lMessage)
            End SyncLock
          Catch ex As Exception
            lReply = New JObject From {{"jsonrpc", "2.0"}, {"id", Nothing}, {"error", New JObject From {{"code", -32700}, {"parameter", ""}, {"message", ex.Message}}}}.ToString(Newtonsoft.Json.Formatting.None)
          End Try
          If lReply IsNot Nothing Then SendFrame(pStream, 1, Encoding.UTF8.GetBytes(lReply))
        Loop
      Finally
        SyncLock SessionsByIdentity
          If lIdentity IsNot Nothing AndAlso SessionsByIdentity.ContainsKey(lIdentity) AndAlso SessionsByIdentity(lIdentity) Is lSession Then SessionsByIdentity.Remove(lIdentity)
        End SyncLock
      End Try
    End Sub

    ''' <summary>The single-object page, drawn in the session of its identity or in a new session of the app.</summary>
    Private Sub ServeSingleObject(pStream As Stream, pRequest As Request)
      If Users.Count > 0 AndAlso Not HasSession(pRequest) Then
        Answer(pStream, 401, "text/plain", "Unauthorized")
        Return
      End If
      Dim lQuery As Dictionary(Of String, String) = ParseUrlEncoded(pRequest.Query.TrimStart("?"c))
      Dim lApp As EngineApp = Apps.FirstOrDefault(Function(a) lQuery.ContainsKey("appid") AndAlso a.Id = lQuery("appid"))
      Dim lSession As EngineSession = Nothing
      SyncLock SessionsByIdentity
        If lQuery.ContainsKey("identity") Then SessionsByIdentity.TryGetValue(lQuery("identity"), lSession)
      End SyncLock
      Dim lPage As String = Nothing
      If lApp IsNot Nothing AndAlso lQuery.ContainsKey("obj") Then
        If lSession Is Nothing OrElse lSession.App IsNot lApp Then
          lSession = New EngineSession(Me)
          lSession.HandleMessage(New JObject From {{"jsonrpc", "2.0"}, {"id", 1}, {"handle", -1}, {"method", "OpenDoc"}, {"params", New JObject From {{"qDocName", lApp.Id}}}}.ToString)
        End If
        SyncLock lSession
          lPage = SingleObjectPage.Render(lSession, lQuery("obj"))
        End SyncLock
      End If
      If lPage Is Nothing Then
        Answer(pStream, 404, "text/plain", "Not found")
      Else
        Answer(pStream, 200, "text/html; charset=utf-8", lPage)
      End If
    End Sub

    Private Shared Sub SendFrame(pStream As Stream, pOpcode As Integer, pPayload As Byte())
      Dim lHead As New List(Of Byte) From {CByte(&H80 Or pOpcode)}
      If pPayload.Length < 126 Then
        lHead.Add(CByte(pPayload.Length))
      ElseIf pPayload.Length <= UShort.MaxValue Then
        lHead.Add(126)
        lHead.Add(CByte(pPayload.Length >> 8))
        lHead.Add(CByte(pPayload.Length And &HFF))
      Else
        lHead.Add(127)
        For lShift As Integer = 56 To 0 Step -8
          lHead.Add(CByte((CLng(pPayload.Length) >> lShift) And &HFF))
        Next
      End If
      SyncLock pStream
        pStream.Write(lHead.ToArray, 0, lHead.Count)
        pStream.Write(pPayload, 0, pPayload.Length)
        pStream.Flush()
      End SyncLock
    End Sub

    Private Shared Function ReadExactly(pStream As Stream, pCount As Long) As Byte()
      Dim lBuffer(CInt(pCount) - 1) As Byte
      Dim lRead As Integer = 0
      Do While lRead < pCount
        Dim lCount As Integer = pStream.Read(lBuffer, lRead, CInt(pCount) - lRead)
        If lCount <= 0 Then Throw New IOException("The connection was closed.")
        lRead += lCount
      Loop
      Return lBuffer
    End Function

    ''' <summary>One whole text message (fragments joined, pings answered), or Nothing on close.</summary>
    Private Shared Function ReceiveMessage(pStream As Stream) As String
      Dim lMessage As New List(Of Byte)
      Do
        Dim lHead As Byte() = ReadExactly(pStream, 2)
        Dim lFinal As Boolean = (lHead(0) And &H80) <> 0
        Dim lOpcode As Integer = lHead(0) And &HF
        Dim lLength As Long = lHead(1) And &H7F
        If lLength = 126 Then
          Dim lExtended As Byte() = ReadExactly(pStream, 2)
          lLength = (CLng(lExtended(0)) << 8) Or lExtended(1)
        ElseIf lLength = 127 Then
          lLength = 0
          For Each lByte In ReadExactly(pStream, 8)
            lLength = (lLength << 8) Or lByte
          Next
        End If
        Dim lMask As Byte() = If((lHead(1) And &H80) <> 0, ReadExactly(pStream, 4), Nothing)
        Dim lPayload As Byte() = If(lLength > 0, ReadExactly(pStream, lLength), New Byte() {})
        If lMask IsNot Nothing Then
          For lIndex As Integer = 0 To lPayload.Length - 1
            lPayload(lIndex) = lPayload(lIndex) Xor lMask(lIndex Mod 4)
          Next
        End If
        Select Case lOpcode
          Case 8
            SendFrame(pStream, 8, lPayload.Take(2).ToArray)
            Return Nothing
          Case 9
            SendFrame(pStream, 10, lPayload)
          Case 10
          Case Else
            lMessage.AddRange(lPayload)
            If lFinal Then Return Encoding.UTF8.GetString(lMessage.ToArray)
        End Select
      Loop
    End Function

  End Class

End Namespace
