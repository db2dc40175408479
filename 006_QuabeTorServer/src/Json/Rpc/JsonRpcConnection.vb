' Runs JSON-RPC 2.0 over a client WebSocket with synchronous calls. The constructor sets cookies
' and headers and opens the socket. Send writes one request and then calls Receive repeatedly,
' passing server requests to RequestHandler, until a response arrives and is matched by Id.
' Receive assembles and parses one message, records a monitoring count for its outcome, and throws
' on transport, parse or server-reported errors; otherwise it hands the parsed object to
' RawMessageHandler before typing it. ConnectTime, set after connecting, supplies the connection
' age used in logs and exceptions.
Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports QuabeTor.Server.FeatureFlags
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Services.Metrics

Namespace Json.Rpc
    Friend Class JsonRpcConnection
        Inherits Data.Disposable

#Region "Properties"

        Private Shared ReadOnly Property LogWriter As New RawLogWriter(NameOf(JsonRpcConnection))
        Private ReadOnly Property ConnectTime As DateTime = DateTime.MinValue
        Private ReadOnly Property Uri As Uri = Nothing
        Private ReadOnly Property SessionIdFromHttpHeader As String = String.Empty
        Private ReadOnly Property Client As ClientWebSocket = Nothing
        ''' <summary>
        ''' Called for each server request that is read while Send waits for its response; with no
        ''' handler, such requests are read and discarded.
        ''' </summary>
        Friend Property RequestHandler As Action(Of JsonRpcRequest) = Nothing
        Friend Property RawMessageHandler As Action(Of JsonObject) = Nothing

#End Region

#Region "Constructors"

        Friend Sub New(pUri As Uri, pCookies As JsonRpcCookie(), pHeaders As JsonRpcHeader())
            _Uri = pUri

            _Client = New ClientWebSocket()
            Client.Options.UseDefaultCredentials = False
            Client.Options.Cookies = New CookieContainer()

            ' Each cookie is scoped to path "/" on the endpoint host so that it is sent with the
            ' handshake.
            For Each lCookie As JsonRpcCookie In pCookies
                Client.Options.Cookies.Add(New Cookie(lCookie.Name, lCookie.Value, "/", pUri.Host))
            Next

            For Each lHeader In pHeaders
                Client.Options.SetRequestHeader(lHeader.Name, lHeader.Value)
                ' The session header value is kept only to identify the connection in parse-error
                ' messages.
                If lHeader.Name = "X-Qlik-Session" Then _SessionIdFromHttpHeader = lHeader.Value
            Next

            Client.ConnectAsync(pUri, CancellationToken.None).Await()
            _ConnectTime = DateTime.Now
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Blocks until the matching response is read. For request Id 7, a message with Id 0 is
        ''' skipped, a server request with Id 3 goes to RequestHandler, and a response with Id 7 is
        ''' returned; a response with Id 5 throws instead.
        ''' </summary>
        Friend Function Send(pRequest As JsonRpcRequest, pTimeout As TimeSpan) As JsonRpcResponse
            Dim lJsonRpcMessage As JsonRpcMessage = Nothing
            Dim lJsonRpcRequestForHandler As JsonRpcRequest = Nothing
            Dim lReturn As JsonRpcResponse = Nothing

            Dim lStartTime = DateTime.Now
            Try
                Client.SendAsync(New ArraySegment(Of Byte)(pRequest.ToByteArray), WebSocketMessageType.Text, True, CancellationToken.None).Await()
                ' The log data is produced by a function. Parameters are turned into strings, and
                ' the raw JSON is included only when the traffic flag is on.
                EnhancedTaskExecutionLogger.Instance.Write(FeatureFlagService.Instance.EnhancedTaskExecutionLoggingRpc, "JsonRpcRequest", lStartTime,
                    Function()
                        Dim lParameters As New Dictionary(Of String, String)
                        For Each lParameter In pRequest.Parameters
                            lParameters.Add(lParameter.Name, lParameter.Value.ToString())
                        Next

                        Dim lLogData As Object = New Dynamic.ExpandoObject()
                        lLogData.Handle = pRequest.Handle
                        lLogData.RequestId = pRequest.Id
                        lLogData.RequestMethod = pRequest.Method
                        lLogData.Parameters = lParameters
                        lLogData.Uri = Uri
                        lLogData.ConnectionAge = CInt(DateTime.Now.Subtract(ConnectTime).TotalSeconds)

                        If FeatureFlagService.Instance.EnhancedTaskExecutionLoggingRpcIncludeTraffic Then lLogData.Json = pRequest.ToJsonObject.ToJsonString()

                        Return lLogData
                    End Function)
            Catch ex As Exception
                ' Failures while sending, or while logging the request, are wrapped with the
                ' connection age and the operation name "SendAsync".
                Throw New JsonConnectionRpcException(ex, DateTime.Now.Subtract(ConnectTime), "SendAsync")

            End Try

            Do
                lJsonRpcMessage = Receive(pTimeout, pRequest.Method, pRequest.Handle, True)

                ' If the received message is a request, then forward it to the set handler.
                If lJsonRpcMessage.Id <> 0 Then
                    ' Messages with Id 0 bypass this block and the loop reads again. A request
                    ' with a nonzero Id goes to the handler and the loop continues, while any
                    ' other message with a nonzero Id ends the loop.
                    Select Case lJsonRpcMessage.GetType
                        Case GetType(JsonRpcRequest)
                            lJsonRpcRequestForHandler = DirectCast(lJsonRpcMessage, JsonRpcRequest)
                            If RequestHandler IsNot Nothing Then RequestHandler.Invoke(lJsonRpcRequestForHandler)
                        Case Else
                            Exit Do
                    End Select
                End If
                ' Keep looping until we have received a message that is not a request.
            Loop

            ' Only if the ID matches (= the response is really a response to the request that was send) we can return this response.
            ' If we e.g. receive a request when we're expecting a response, then we do not have a problem, because we always keep looping until we receive the response.

            Select Case lJsonRpcMessage.GetType
                Case GetType(JsonRpcResponse)
                    Dim lResponseMessage = DirectCast(lJsonRpcMessage, JsonRpcResponse)
                    ' A mismatched Id fails the call rather than reading further.
                    If lResponseMessage.Id <> pRequest.Id Then Throw New Exception("The response ID is not equal to the request ID.")

                    EnhancedTaskExecutionLogger.Instance.Write(FeatureFlagService.Instance.EnhancedTaskExecutionLoggingRpc, "JsonRpcResponse", lStartTime,
                        Function()
                            Dim lLogData As Object = New Dynamic.ExpandoObject()
                            lLogData.ResponseId = lResponseMessage.Id
                            lLogData.RequestMethod = pRequest.Method
                            lLogData.Uri = Uri
                            lLogData.ConnectionAge = CInt(DateTime.Now.Subtract(ConnectTime).TotalSeconds)

                            If FeatureFlagService.Instance.EnhancedTaskExecutionLoggingRpcIncludeTraffic Then lLogData.Json = lJsonRpcMessage.ToJsonObject.ToJsonString()

                            Return lLogData
                        End Function)

                    lReturn = lResponseMessage
                Case Else
                    Throw New Exception("JSON RPC message type '" & lJsonRpcMessage.GetType.Name & "' is not supported.")
            End Select

            Return lReturn
        End Function

        ''' <summary>
        ''' Reads one whole WebSocket message, parses it and throws on errors; pMethod and pHandle
        ''' only label metrics and error text. Each outcome is counted under the method with a
        ''' label: the exception type, "Empty", a parse-failure label, an error-code label or "OK".
        ''' </summary>
        Friend Function Receive(pTimeout As TimeSpan, Optional pMethod As String = "Unknown", Optional pHandle As Integer = -1, Optional pReReadIfJsonEmpty As Boolean = True) As JsonRpcMessage
            Dim lBytes As New List(Of Byte)
            Dim lPartialBuffer As Byte() = Nothing
            Dim lJsonObject As JsonObject = Nothing

            Try
                Do
                    lPartialBuffer = New Byte(1023) {}
                    ' pTimeout applies to the wait for each chunk, not to the message as a whole.
                    Dim lJsonResponse = Client.ReceiveAsync(New ArraySegment(Of Byte)(lPartialBuffer), CancellationToken.None).Await(pTimeout)

                    ' Only nonzero bytes are kept, which drops the zero-filled unused tail of each
                    ' fresh buffer. For example, a 300-byte frame leaves 724 zeros that are
                    ' skipped.
                    For Each lOneByte In lPartialBuffer
                        If lOneByte > 0 Then lBytes.Add(lOneByte)
                    Next

                    If lJsonResponse.EndOfMessage Then Exit Do
                Loop
            Catch ex As ThreadAbortException
                Monitoring.Instance.IncrementQixCallsTotal(pMethod, ex.GetType.Name)
                Throw
            Catch ex As Exception
                Monitoring.Instance.IncrementQixCallsTotal(pMethod, ex.GetType.Name)
                Throw New JsonConnectionRpcException(ex, DateTime.Now.Subtract(ConnectTime), "ReceiveAsync")
            End Try

            Dim lJson = Encoding.UTF8.GetString(lBytes.ToArray())

            ' An empty message is counted as "Empty", and the method calls itself with the handle
            ' reset to 0, so the caller receives the next non-empty message.
            If lJson = String.Empty And pReReadIfJsonEmpty Then
                Monitoring.Instance.IncrementQixCallsTotal(pMethod, "Empty")
                LogWriter.WriteDebug("Received an empty JSON RPC response from Qlik. Retrying once to receive the message.")
                Return Receive(pTimeout, pMethod, 0, True)
            End If

            Try
                lJsonObject = JsonObject.FromJsonString(lJson)
            Catch ex As Exception
                ' The parse failure is classified for both the metric label and the message. Five
                ' spaces give the label "<type>_Whitespace" and the description "Whitespace of
                ' length 5", while other text gets "Length n" and the bare type name.
                Dim lLabel = ex.GetType().Name
                Dim lDescription = "Unknown"
                If lJson Is Nothing Then
                    lDescription = "Null"
                    lLabel = String.Format("{0}_{1}", lLabel, lDescription)
                ElseIf lJson = String.Empty Then
                    Debugger.Break()
                    lDescription = "Empty"
                    lLabel = String.Format("{0}_{1}", lLabel, lDescription)
                ElseIf String.IsNullOrWhiteSpace(lJson) Then
                    lDescription = String.Format("Whitespace of length {0}", lJson.Length)
                    lLabel = String.Format("{0}_Whitespace", lLabel)
                Else
                    lDescription = String.Format("Length {0}", lJson.Length)
                End If

                ' The URI up to its path, without any query, plus the session ID when known,
                ' identifies the connection in the message.
                Dim lConnectionDescription = Uri.GetLeftPart(UriPartial.Path)
                If Not String.IsNullOrEmpty(SessionIdFromHttpHeader) Then lConnectionDescription += String.Format(" (Session ID={0})", SessionIdFromHttpHeader)

                Monitoring.Instance.IncrementQixCallsTotal(pMethod, lLabel)

                Throw New Exception(String.Format("Error parsing result string (description='{0}') returned for command '{1}/{2}' from '{3}' at UTC '{4}' (Connection age = {5}s). Error was: {6}.", lDescription, pMethod, pHandle, lConnectionDescription, DateTime.UtcNow, CInt(DateTime.Now.Subtract(ConnectTime).TotalSeconds), ex))
            End Try

            If lJsonObject.HasProperty("error") Then
                ' The code defaults to 0 when absent, and the full JSON is kept as the inner
                ' exception.
                Dim lErrorCode = lJsonObject.GetInt32("error/code", 0).ToString()

                Monitoring.Instance.IncrementQixCallsTotal(pMethod, $"QlikError_{lErrorCode}")

                Throw New Exception(lJsonObject.GetString("error/message", "") & " (Code " & lErrorCode & ")." & " This error is returned from Qlik Sense. This page may contain more info on the error code: https://qlik.dev/apis/json-rpc/qix/errors/", New Exception(lJsonObject.ToJsonString()))
            End If

            ' Messages with an error property have already thrown, so this handler only sees
            ' non-error messages.
            If RawMessageHandler IsNot Nothing Then RawMessageHandler.Invoke(lJsonObject)

            Monitoring.Instance.IncrementQixCallsTotal(pMethod, "OK")
            Return JsonRpcMessage.FromJsonObject(lJsonObject)
        End Function

        Friend Function GetCookies() As IEnumerable(Of JsonRpcCookie)
            Dim lReturn As New List(Of JsonRpcCookie)

            For Each lCookie As Cookie In Client.Options.Cookies.GetCookies(New Uri(If(Uri.Scheme = "ws", "http", "https") & "://" & Uri.Host))
                lReturn.Add(New JsonRpcCookie(lCookie.Name, lCookie.Value))
            Next

            Return New ReadOnlyCollection(Of JsonRpcCookie)(lReturn)
        End Function

        Friend Overrides Sub OnDispose()
            Dispose()

            Try
                ' Dispose runs in Finally, so the socket is released even if the close handshake
                ' fails.
                Client.CloseAsync(WebSocketCloseStatus.NormalClosure, String.Empty, CancellationToken.None).Await()
            Finally
                Client.Dispose()
            End Try
        End Sub

#End Region

    End Class

End Namespace
