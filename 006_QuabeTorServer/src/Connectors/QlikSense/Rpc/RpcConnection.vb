' Keeps one JSON-RPC conversation with a server over a client WebSocket. The constructor connects,
' then reads handshake messages until "OnConnected", and on the way may log in with a form post,
' reconnect and pick up a new cookie. After that, every Send overload runs through
' Send(RpcMessage, TimeSpan). It writes one text frame, then reads frames until one carries the
' request id, and each frame read is first checked by ProcessResponse for errors and changed
' handles. If a WebSocketException occurs, ReconnectSocket rebuilds the socket under the reset
' settings, and the callback recipient decides whether the message is sent again with a remapped
' handle. Socket, Url and Cookies are replaced in place during login and reconnects, and Dispose
' closes the socket once.
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading

Namespace Connectors.QlikSense.Rpc

    Friend Class RpcConnection
        Implements IDisposable

        ''' <summary>
        ''' Shared by every instance and used only by SendMessage as the bound on each frame write.
        ''' </summary>
        Private Shared _DefaultSendTimeout As TimeSpan = TimeSpan.FromSeconds(120)
        Private Shared _LogWriter As New QuabeTor.Server.Logging.RawLogWriter("RpcConnection")

        ''' <summary>
        ''' The default recipient ignores invalidated handles and answers every reset with
        ''' "continue", so a connection whose owner never sets a recipient still resends after a
        ''' reconnect.
        ''' </summary>
        Private m_CallbackRecipient As IRpcConnectionCallbackRecipient = New DefaultCallbackRecipient

        Private _Id As Guid = Guid.NewGuid
        Private _Initiator As IRpcConnectionInitiator = Nothing
        Private _Url As String = String.Empty
        Private _Socket As ClientWebSocket = Nothing
        ''' <summary>
        ''' Headers and Cookies are iterated in ConnectSocket and GetAuthenticationCookie without a
        ''' null check, so they must be arrays, possibly empty, before the constructor connects.
        ''' </summary>
        Private _Headers As RpcHeader() = Nothing
        Private _Cookies As RpcCookie() = Nothing
        Private _AuthenticationMethod As RpcAuthenticationMethod = RpcAuthenticationMethod.None
        Private _Credentials As NetworkCredential = Nothing
        ''' <summary>
        ''' Dereferenced by ReconnectSocket, so it must be set whenever a send can fail with a
        ''' WebSocketException.
        ''' </summary>
        Private _ResetSettings As RpcConnectionResetSettings = Nothing
        ''' <summary>
        ''' The 600 second value only lasts until the constructor replaces it with the configured
        ''' connection timeout.
        ''' </summary>
        Private _DefaultReceiveTimeout As TimeSpan = TimeSpan.FromSeconds(600)
        Private _IsDisposed As Boolean = False


        Private ReadOnly Property Id As Guid
            Get
                Return _Id
            End Get
        End Property

        Private ReadOnly Property Initiator As IRpcConnectionInitiator
            Get
                Return _Initiator
            End Get
        End Property

        Private Property Url As String
            Get
                Return _Url
            End Get
            Set(ByVal value As String)
                _Url = value
            End Set
        End Property

        Private ReadOnly Property WebSocketUrlSchema As String
            Get
                If Url.Contains("wss://") Then
                    Return "wss"
                Else
                    Return "ws"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Uses the same test as WebSocketUrlSchema, so a wss URL maps to "https".
        ''' GetAuthenticationCookie needs this to build the http(s) address under which the cookie
        ''' container stores cookies.
        ''' </summary>
        Private ReadOnly Property HttpUrlSchema As String
            Get
                If Url.Contains("wss://") Then
                    Return "https"
                Else
                    Return "http"
                End If
            End Get
        End Property

        Private Property Socket As ClientWebSocket
            Get
                Return _Socket
            End Get
            Set(ByVal value As ClientWebSocket)
                _Socket = value
            End Set
        End Property

        Private ReadOnly Property Headers As RpcHeader()
            Get
                Return _Headers
            End Get
        End Property

        Private ReadOnly Property Cookies As RpcCookie()
            Get
                Return _Cookies
            End Get
        End Property

        Private ReadOnly Property AuthenticationMethod As RpcAuthenticationMethod
            Get
                Return _AuthenticationMethod
            End Get
        End Property

        Private ReadOnly Property Credentials As System.Net.NetworkCredential
            Get
                Return _Credentials
            End Get
        End Property

        Private ReadOnly Property ResetSettings As RpcConnectionResetSettings
            Get
                Return _ResetSettings
            End Get
        End Property

        Private Shared ReadOnly Property DefaultSendTimeout As TimeSpan
            Get
                Return _DefaultSendTimeout
            End Get
        End Property

        Private ReadOnly Property DefaultReceiveTimeout As TimeSpan
            Get
                Return _DefaultReceiveTimeout
            End Get
        End Property

        ''' <summary>
        ''' Outside code can only replace the recipient. Reads happen inside this class, from
        ''' ReconnectSocket and ProcessResponse.
        ''' </summary>
        Friend Property CallbackRecipient As IRpcConnectionCallbackRecipient
            Private Get
                Return m_CallbackRecipient
            End Get
            Set(ByVal value As IRpcConnectionCallbackRecipient)
                m_CallbackRecipient = value
            End Set
        End Property

        Private Shared ReadOnly Property LogWriter As QuabeTor.Server.Logging.RawLogWriter
            Get
                Return _LogWriter
            End Get
        End Property

        Private Property IsDisposed As Boolean
            Get
                Return _IsDisposed
            End Get
            Set(ByVal value As Boolean)
                _IsDisposed = value
            End Set
        End Property

        Friend Sub New(ByVal pInitiator As IRpcConnectionInitiator, ByVal pUrl As String, ByVal pHeaders As RpcHeader(), ByVal pCookies As RpcCookie(), ByVal pAuthenticationMethod As RpcAuthenticationMethod, ByVal pCredentials As NetworkCredential, ByVal pResetSettings As RpcConnectionResetSettings)

            Me._Initiator = pInitiator
            Me.Url = pUrl
            Me._Headers = pHeaders
            Me._Cookies = pCookies
            Me._AuthenticationMethod = pAuthenticationMethod
            Me._Credentials = pCredentials
            Me._ResetSettings = pResetSettings

            ' The configured timeout must be read before ConnectSocket, because the handshake loop
            ' below already waits with it.
            Me._DefaultReceiveTimeout = QuabeTor.Server.Persistency.Entities.ServerConfiguration.Read.QlikSenseConnectionTimeOut

            Me.ConnectSocket()

            'Throw away any handshake information. In previous Qlik Sense versions the initial synchronous "Connect" call would throw away those messages.
            Do
                ' The handshake is read with Receive directly, not through ProcessResponse, so an
                ' error or change frame here is not interpreted. Anything other than the two
                ' expected methods stops the constructor.
                Dim message = Me.Receive(Me.DefaultReceiveTimeout).AsObject

                Select Case message.GetString("method", "")
                    Case "OnConnected"
                        Exit Do
                    Case "OnAuthenticationInformation"
                        ' When login is required, PerformAuthentication returns the redirect
                        ' target as a ws/wss URL. The socket is rebuilt against that URL, and the
                        ' loop then reads the new socket's own handshake. If mustAuthenticate is
                        ' false, the message is dropped and the loop waits for the next one.
                        If message.GetBoolean("params/mustAuthenticate", False) Then
                            Me.Url = Me.PerformAuthentication(message.GetString("params/loginUri", ""))
                            Me.ConnectSocket()
                            ' The lookup scans the socket's cookie container for a cookie that is
                            ' new or has a changed value. The found cookie is appended to Cookies,
                            ' so later reconnects send it, and Cookies.Last is exactly that cookie
                            ' when the initiator is notified.
                            If Me.GetAuthenticationCookie IsNot Nothing Then
                                Dim addCookies As List(Of RpcCookie) = New List(Of RpcCookie)(Me.Cookies)
                                addCookies.Add(Me.GetAuthenticationCookie)
                                Me._Cookies = addCookies.ToArray
                                addCookies = Nothing
                                Me.Initiator.NotifyAuthenticationCookie(Me.Cookies.Last)
                            End If
                        End If
                    Case Else
                        Throw New Exception("The RPC connection flow was different than expected.", New Exception("Response 'OnAuthenticationInformation' or 'OnConnected' was expected, but '" & message.GetString("method", "") & "' has been received."))
                End Select
            Loop
        End Sub

        Private Sub ConnectSocket(Optional ByVal pAllowException As Boolean = True)

            ' Any previous socket is disposed first, because a ClientWebSocket cannot be connected
            ' twice, so every connect or reconnect needs a fresh instance.
            If Me.Socket IsNot Nothing Then
                Me.Socket.Dispose()
            End If
            Me.Socket = New ClientWebSocket

            Select Case Me.AuthenticationMethod
                ' Only NTLM hands the stored credentials to the socket. Every other method leaves
                ' credentials unset and relies on cookies and headers alone.
                Case RpcAuthenticationMethod.Ntlm
                    'ntlm over impersonation
                    Me.Socket.Options.UseDefaultCredentials = False
                    Me.Socket.Options.Credentials = Me.Credentials
                    Me.Socket.Options.SetRequestHeader("Authorization", "ntlm")
                Case Else
                    Me.Socket.Options.UseDefaultCredentials = False
            End Select

            ' Keep-alive pings every 30 seconds stop the connection from looking idle during long
            ' server operations.
            Me.Socket.Options.KeepAliveInterval = TimeSpan.FromSeconds(30)

            Me.Socket.Options.Cookies = New CookieContainer
            For Each rpcCookie In Me.Cookies
                ' Each cookie is scoped to the host of the current Url with path "/". The Url
                ' therefore must parse as a Uri, or the connect fails before any network call.
                Me.Socket.Options.Cookies.Add(New System.Net.Cookie(rpcCookie.Name, rpcCookie.Value, "/", New Uri(Me.Url).Host))
            Next

            For Each rpcHeader In Me.Headers
                Me.Socket.Options.SetRequestHeader(rpcHeader.Name, rpcHeader.Value)
            Next

            ' A failed connect is retried once immediately with pAllowException set to False, so
            ' one call makes at most two attempts. Only the second failure is raised.
            Try
                Debugging.DebuggingContext.DumpRpc("Connect", Me.Url, Nothing)
                Me.Socket.ConnectAsync(New Uri(Me.Url), CancellationToken.None).Await
            Catch ex As Exception
                If pAllowException = True Then
                    Me.ConnectSocket(pAllowException:=False)
                Else
                    ' A 401 is recognised only through an inner WebException whose response is an
                    ' HttpWebResponse, and it is wrapped in a message about failed authentication.
                    ' Every other failure is rethrown unchanged.
                    If ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is System.Net.WebException AndAlso TypeOf DirectCast(ex.InnerException, System.Net.WebException).Response Is System.Net.HttpWebResponse AndAlso DirectCast(DirectCast(ex.InnerException, System.Net.WebException).Response, System.Net.HttpWebResponse).StatusCode = HttpStatusCode.Unauthorized Then
                        Throw New Exception("The connection could not be established because authentication failed.", ex)
                    Else
                        Throw
                    End If
                End If
            End Try
        End Sub

        Private Function ReconnectSocket() As RpcConnectionResetResult

            Dim triesSinceFirstFault As Integer = 0

            ' A retry limit of zero means no reconnect is tried at all, and the caller is told not
            ' to continue.
            If Me.ResetSettings.MaximumNumberOfRetries = 0 Then
                Return New RpcConnectionResetResult(pRequestContinue:=False)
            End If

            ' Each pass calls ConnectSocket, which itself makes up to two attempts. With
            ' MaximumNumberOfRetries = 2, failures raise the counter to 1 and 2 with a sleep after
            ' each. The third failure makes it 3 > 2 and gives up, so at most three passes run.
            Do
                Try
                    RpcConnection.LogWriter.WriteWarning("Reconnecting socket to URL '" & Me.Url & "'.")
                    Me.ConnectSocket()
                    RpcConnection.LogWriter.WriteWarning("Successfully reconnected socket to URL '" & Me.Url & "'.")
                Catch ex As System.Threading.ThreadAbortException
                    Throw
                Catch ex As Exception
                    RpcConnection.LogWriter.WriteException(ex)

                    triesSinceFirstFault += 1
                    If triesSinceFirstFault > Me.ResetSettings.MaximumNumberOfRetries Then
                        Return New RpcConnectionResetResult(pRequestContinue:=False)
                    End If

                    System.Threading.Thread.Sleep(Me.ResetSettings.TimeBeforeRetry)
                    Continue Do
                End Try

                Exit Do
            Loop

            ' The recipient is consulted only after a successful reconnect. Its answer decides
            ' whether the message is resent and how handles are remapped.
            Return Me.CallbackRecipient.NotifyRpcConnectionReset
        End Function

        Private Function RequiresAuthentication() As AuthenticationRequirement

            Dim response As QuabeTor.Server.Json.JsonObject = Nothing

            response = Me.Receive(Me.DefaultReceiveTimeout)

            ' The requirement is true only when the single message read is
            ' "OnAuthenticationInformation" with params.mustAuthenticate true. The login URL falls
            ' back to an empty string.
            If response.HasProperty("method") AndAlso response.GetString("method", "") = "OnAuthenticationInformation" AndAlso response.HasProperty("params") AndAlso response.GetBoolean("params/mustAuthenticate", False) = True Then
                Return New RpcConnection.AuthenticationRequirement(pRequiresAuthentication:=True, pLoginUrl:=response.GetString("params/loginUri", ""))
            Else
                Return New RpcConnection.AuthenticationRequirement(pRequiresAuthentication:=False)
            End If
        End Function

        Private Function PerformAuthentication(ByVal pUrl As String) As String

            Dim parameters As System.Net.Http.FormUrlEncodedContent = Nothing

            ' The credentials go both as form fields and as handler credentials. Credentials must
            ' therefore be set whenever the server asks for a login.
            parameters = New System.Net.Http.FormUrlEncodedContent(New KeyValuePair(Of String, String)() {
                                                        New KeyValuePair(Of String, String)("username", Me.Credentials.UserName),
                                                        New KeyValuePair(Of String, String)("pwd", Me.Credentials.Password)})

            Using httpHandler As New System.Net.Http.HttpClientHandler
                httpHandler.CookieContainer = New CookieContainer
                httpHandler.Credentials = Me.Credentials
                httpHandler.UseDefaultCredentials = False
                ' Because redirects are not followed, the 302 response itself is available, and
                ' its Location header becomes the next socket URL.
                httpHandler.AllowAutoRedirect = False 'the call to ticketLoginProxyUrl will yield an HTTP Found status (302) with the redirect url found in the Location header value (req.paramsOutgoing.Headers.Location). No redirection is needed.
                Using httpClient As New System.Net.Http.HttpClient(httpHandler)
                    httpClient.DefaultRequestHeaders.Accept.Clear()
                    httpClient.DefaultRequestHeaders.Accept.Add(New System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
                    httpClient.DefaultRequestHeaders.Add("user-agent", "Windows")
                    httpClient.DefaultRequestHeaders.Referrer = New Uri(pUrl)

                    Dim request = httpClient.PostAsync(pUrl, parameters)
                    request.Wait()

                    ' A 200 or a 302 is accepted. Any other status aborts the login, and with it
                    ' the constructor.
                    If request.Result.StatusCode <> HttpStatusCode.OK AndAlso request.Result.StatusCode <> HttpStatusCode.Found Then
                        Throw New Exception("Ticket authentication has failed. Please make sure you're connecting to the correct virtual proxy and you're providing the correct authentication details.", New Exception("HTTP status code '" & request.Result.StatusCode.ToString & "' instead of '" & HttpStatusCode.Found.ToString & "' returned when retrieving ticket."))
                    End If

                    ' Only the scheme at the start of the URL is switched.
                    Dim location As String = request.Result.Headers.Location.ToString
                    If location.StartsWith("https", StringComparison.OrdinalIgnoreCase) Then
                        Return "wss" & location.Substring(5)
                    ElseIf location.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                        Return "ws" & location.Substring(4)
                    End If
                    Return location
                End Using
            End Using
        End Function

        Private Function GetAuthenticationCookie() As RpcCookie

            ' Cookie names in Cookies must be distinct, because Dictionary.Add throws on a
            ' repeated key.
            Dim oldCookiesByName As New Dictionary(Of String, RpcCookie)

            For Each cookie As RpcCookie In Me.Cookies
                oldCookiesByName.Add(cookie.Name, cookie)
            Next

            ' Only the first cookie that is new or carries a different value is returned. Further
            ' changed cookies are not reported, and Nothing means the container holds only the
            ' known cookies unchanged.
            For Each cookie As System.Net.Cookie In Me.Socket.Options.Cookies.GetCookies(New Uri(Me.HttpUrlSchema & "://" & New Uri(Me.Url).Host))
                If oldCookiesByName.ContainsKey(cookie.Name) Then
                    If oldCookiesByName(cookie.Name).Value <> cookie.Value Then
                        Return New RpcCookie(cookie.Name, cookie.Value)
                    End If
                Else
                    Return New RpcCookie(cookie.Name, cookie.Value)
                End If
            Next

            Return Nothing
        End Function

        Private Sub SendMessage(ByVal pMessage As RpcMessage)

            Debugging.DebuggingContext.DumpRpc("Send", Me.Url, pMessage)

            ' The whole message goes out as a single text frame with EndOfMessage set. The wait is
            ' bounded by the shared send timeout.
            Me.Socket.SendAsync(New ArraySegment(Of Byte)(pMessage.ToByteArray), WebSocketMessageType.Text, True, CancellationToken.None).Await(RpcConnection.DefaultSendTimeout)
        End Sub

        Friend Function Send(ByVal pMessage As RpcMessage) As QuabeTor.Server.Json.JsonObject

            Return Me.Send(pMessage, Me.DefaultReceiveTimeout)
        End Function

        ''' <summary>
        ''' Only a WebSocketException, including the one Receive raises on a close frame, leads to a
        ''' reconnect. RPC errors thrown by ProcessResponse reach the caller directly.
        ''' </summary>
        Friend Function Send(ByVal pMessage As RpcMessage, ByVal pTimeout As TimeSpan) As QuabeTor.Server.Json.JsonObject

            Dim returnValue As QuabeTor.Server.Json.JsonObject

            Try

                returnValue = Me.SendOnce(pMessage, pTimeout)

            Catch ex As System.Threading.ThreadAbortException

                Throw

            Catch ex As System.Net.WebSockets.WebSocketException

                RpcConnection.LogWriter.WriteException(ex)
                RpcConnection.LogWriter.WriteWarning("Reconnecting socket to '" & Me.Url.ToString & "' due to an exception.")

                Dim res As RpcConnectionResetResult = Me.ReconnectSocket

                If res.RequestContinue = True Then
                    ' The message is resent once, with the handle the recipient maps its old
                    ' handle to. A second failure reaches the caller without another reconnect.
                    pMessage.ResetHandle(res.GetNewHandle(pMessage.Handle))
                    Return Me.SendOnce(pMessage, pTimeout)
                Else
                    ' This rethrows the original WebSocketException when the retries are used up
                    ' or the recipient declines to continue.
                    Throw
                End If

            End Try

            Return returnValue
        End Function

        Friend Function Send(ByVal pHandle As Integer, ByVal pMethod As String, ByVal ParamArray pParameters() As RpcParameter) As Json.JsonObject

            Return Me.Send(Me.DefaultReceiveTimeout, pHandle, pMethod, pParameters)
        End Function

        Friend Function Send(ByVal pTimeout As TimeSpan, ByVal pHandle As Integer, ByVal pMethod As String, ByVal ParamArray pParameters() As RpcParameter) As Json.JsonObject

            ' Building the RpcMessage here gives each request the Id that WaitForResponse later
            ' matches.
            Return Me.Send(New RpcMessage(pHandle, pMethod, pParameters), pTimeout)
        End Function

        Private Function SendOnce(ByVal pMessage As RpcMessage, ByVal pTimeout As TimeSpan) As QuabeTor.Server.Json.JsonObject

            Me.SendMessage(pMessage)

            Return Me.WaitForResponse(pMessage.Id, pTimeout)
        End Function

        Private Function Receive(ByVal pTimeout As TimeSpan) As QuabeTor.Server.Json.JsonObject

            Dim completeMessage As New List(Of Byte)
            Dim chunk As Byte() = New Byte(1024) {}
            Dim receiveResult As WebSocketReceiveResult = Nothing
            Dim returnValue As QuabeTor.Server.Json.JsonObject = Nothing

            Do
                ' A fresh zero-filled 1024-byte buffer each pass means the unfilled tail reads as
                ' zero. That zero ends the byte copy below, so no leftover bytes from an earlier
                ' read are added.
                chunk = New Byte(1023) {}
                receiveResult = Me.Socket.ReceiveAsync(New ArraySegment(Of Byte)(chunk), CancellationToken.None).Await(pTimeout)
                Select Case receiveResult.MessageType
                    ' A close frame turns into a WebSocketException, so Send treats a server-side
                    ' close like a broken socket and tries to reconnect.
                    Case WebSocketMessageType.Close
                        Me.LogWriter.WriteWarning("Websocket of URL '" & Me.Url & "' has been closed due to code '" & receiveResult.CloseStatus.ToString & "' with reason '" & receiveResult.CloseStatusDescription & "'.")
                        Throw New WebSocketException
                    Case Else
                        ' Copying stops at the first zero byte, not at the reported byte count. A
                        ' 2500-byte message takes at least three reads, for example 1024, 1024 and
                        ' 452 bytes, before EndOfMessage.
                        For Each chunkByte As Byte In chunk
                            If chunkByte = 0 Then
                                Exit For
                            Else
                                completeMessage.Add(chunkByte)
                            End If
                        Next
                End Select
            Loop Until receiveResult.EndOfMessage

            ' The frames are decoded as UTF-8 only after the final one arrives, so a multi-byte
            ' character split across chunks is still decoded whole.
            returnValue = Json.JsonObject.FromJsonString(Encoding.UTF8.GetString(completeMessage.ToArray))

            Debugging.DebuggingContext.DumpRpc("Received", Me.Url, returnValue)

            Return returnValue
        End Function

        Private Function WaitForResponse(ByVal pId As Integer, ByVal pTimeout As TimeSpan) As Json.JsonObject

            Dim returnValue As QuabeTor.Server.Json.JsonObject = Nothing
            Dim response As QuabeTor.Server.Json.JsonObject = Nothing

            Do
                ' Every frame goes through ProcessResponse before the id check. Notifications and
                ' handshake messages without an id, such as those after a reconnect, are skipped,
                ' but an error or session-limit frame ends the wait even if it answers another
                ' request.
                response = Me.Receive(pTimeout)
                Me.ProcessResponse(response)

            Loop Until response("id") IsNot Nothing AndAlso response("id").GetInt32 = pId

            ' Only the "result" member is returned. The caller never sees the envelope with id,
            ' change or method.
            returnValue = response("result")
            Return returnValue
        End Function

        Private Sub ProcessResponse(ByVal pResponse As QuabeTor.Server.Json.JsonObject)

            Dim newInvalidHandles As New List(Of Integer)

            If pResponse.HasProperty("error") Then
                ' The exception text joins the error message, the code (0 when absent) and the
                ' parameter. For example, message "Not found", code 2 and parameter "x" give "Not
                ' found (Code 2): x".
                Throw New Exception(pResponse.GetString("error/message", "") & " (Code " & pResponse.GetInt32("error/code", 0).ToString & "): " & pResponse.GetString("error/parameter", ""))
            End If

            If pResponse.HasProperty("change") Then
                ' Each entry of "change" is read as an integer handle. The whole batch goes to the
                ' recipient in one call as a read-only list.
                For Each jsonValue As Json.JsonValue In pResponse.GetArray("change")
                    newInvalidHandles.Add(jsonValue.GetInt32)
                Next
                Me.CallbackRecipient.NotifyInvalidatedHandles(New ObjectModel.ReadOnlyCollection(Of Integer)(newInvalidHandles))
            End If

            Select Case pResponse.GetString("method", "")
                Case "OnMaxParallelSessionsExceeded"
                    Throw New Exception("The maximum number of parallel sessions has been exceeded (Host '" & New Uri(Me.Url).Host & "').")
            End Select
        End Sub

        Friend Sub Dispose() Implements IDisposable.Dispose

            ' The flag makes repeated Dispose calls do nothing after the first.
            If Me.IsDisposed = False Then
                Me.IsDisposed = True

                Try
                    ' The close handshake gets at most 5 seconds. Any failure except a thread
                    ' abort is ignored, so the socket is disposed in any case.
                    Me.Socket.CloseAsync(WebSocketCloseStatus.NormalClosure, String.Empty, CancellationToken.None).Wait(TimeSpan.FromSeconds(5))
                Catch ex As System.Threading.ThreadAbortException
                    Throw
                Catch ex As Exception
                End Try
                Me.Socket.Dispose()
            End If

            GC.SuppressFinalize(Me)
        End Sub

        Private Class DefaultCallbackRecipient

            Implements IRpcConnectionCallbackRecipient

            ''' <summary>
            ''' Invalidated handles are dropped when no recipient has been set.
            ''' </summary>
            Private Sub NotifyInvalidatedHandles(ByVal pHandles As System.Collections.Generic.IEnumerable(Of Integer)) Implements IRpcConnectionCallbackRecipient.NotifyInvalidatedHandles
            End Sub

            Private Function NotifyRpcConnectionReset() As RpcConnectionResetResult Implements IRpcConnectionCallbackRecipient.NotifyRpcConnectionReset

                Return New RpcConnectionResetResult(pRequestContinue:=True)
            End Function
        End Class

        ''' <summary>
        ''' Holds the answer from RequiresAuthentication. The login URL stays empty when no login is
        ''' needed.
        ''' </summary>
        Private Class AuthenticationRequirement

            Private _RequiresAuthentication As Boolean = False
            Private _LoginUrl As String = String.Empty

            Friend ReadOnly Property RequiresAuthentication As Boolean
                Get
                    Return _RequiresAuthentication
                End Get
            End Property

            Friend ReadOnly Property LoginUrl As String
                Get
                    Return _LoginUrl
                End Get
            End Property

            Friend Sub New(ByVal pRequiresAuthentication As Boolean, Optional ByVal pLoginUrl As String = "")

                Me._RequiresAuthentication = pRequiresAuthentication
                Me._LoginUrl = pLoginUrl
            End Sub
        End Class
    End Class

End Namespace
