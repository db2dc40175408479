' Stand-in for the embedded Chromium library (see Engine.vb): one page of the machine's Chromium,
' commanded over its remote-debugging protocol (Chrome DevTools protocol, JSON messages on the
' page's web socket). Each command waits for the answer with its id; events are not asked for.
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Namespace DotNetBrowser.Engine

  Friend Class DevToolsPage
    Implements IDisposable

    Private ReadOnly Port As Integer
    Private ReadOnly TargetId As String
    Private ReadOnly Socket As New ClientWebSocket
    Private ReadOnly Replies As New Dictionary(Of Integer, TaskCompletionSource(Of JObject))
    Private ReadOnly SendLock As New Object
    Private NextId As Integer = 0

    ''' <summary>Opens a new blank page of the Chromium that listens on the port, and connects to it.</summary>
    Friend Sub New(pPort As Integer)
      Port = pPort
      Dim lTarget As JObject = JObject.Parse(Ask("PUT", "/json/new?about:blank"))
      TargetId = CStr(lTarget("id"))
      Socket.Options.Proxy = Nothing
      Socket.ConnectAsync(New Uri(CStr(lTarget("webSocketDebuggerUrl"))), CancellationToken.None).Wait()
      Dim lThread As New Thread(AddressOf Receive) With {.IsBackground = True, .Name = "DevToolsPage"}
      lThread.Start()
    End Sub

    ''' <summary>An HTTP request to Chromium's debugging endpoint, on this machine and past any proxy.</summary>
    Private Function Ask(pMethod As String, pPath As String) As String
      Dim lRequest As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & Port & pPath), HttpWebRequest)
      lRequest.Method = pMethod
      lRequest.Proxy = Nothing
      Using lResponse As WebResponse = lRequest.GetResponse(), lReader As New StreamReader(lResponse.GetResponseStream())
        Return lReader.ReadToEnd()
      End Using
    End Function

    ''' <summary>Sends one command and returns its result; an error answer throws.</summary>
    Friend Function Send(pMethod As String, pParameters As JObject, pTimeout As TimeSpan) As JObject
      Dim lReply As New TaskCompletionSource(Of JObject)
      Dim lMessage As New JObject From {{"method", pMethod}, {"params", pParameters}}
      SyncLock SendLock
        NextId += 1
        lMessage("id") = NextId
        SyncLock Replies
          Replies(NextId) = lReply
        End SyncLock
        Socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(lMessage.ToString(Newtonsoft.Json.Formatting.None))), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
      End SyncLock
      If Not lReply.Task.Wait(pTimeout) Then Throw New TimeoutException("Chromium did not answer '" & pMethod & "' within " & pTimeout.ToString() & ".")
      Dim lError As JToken = lReply.Task.Result("error")
      If lError IsNot Nothing Then Throw New InvalidOperationException("Chromium refused '" & pMethod & "': " & CStr(lError("message")))
      Return If(TryCast(lReply.Task.Result("result"), JObject), New JObject)
    End Function

    ''' <summary>Runs a script in the page; its value (by value) or, where the script threw, the JavaScript error.</summary>
    Friend Function Evaluate(pScript As String, pUserGesture As Boolean, ByRef pError As String) As JToken
      Dim lResult As JObject = Send("Runtime.evaluate", New JObject From {{"expression", pScript}, {"returnByValue", True}, {"userGesture", pUserGesture}}, TimeSpan.FromMinutes(1))
      pError = CStr(lResult.SelectToken("exceptionDetails.exception.description"))
      If pError Is Nothing AndAlso lResult("exceptionDetails") IsNot Nothing Then pError = CStr(lResult.SelectToken("exceptionDetails.text"))
      Return lResult.SelectToken("result.value")
    End Function

    ''' <summary>Reads the answers; when the socket ends, every waiting command fails.</summary>
    Private Sub Receive()
      Dim lBuffer(65535) As Byte
      Try
        Do
          Dim lResult As WebSocketReceiveResult
          Using lMessage As New MemoryStream
            Do
              lResult = Socket.ReceiveAsync(New ArraySegment(Of Byte)(lBuffer), CancellationToken.None).Result
              lMessage.Write(lBuffer, 0, lResult.Count)
            Loop Until lResult.EndOfMessage
            If lResult.MessageType = WebSocketMessageType.Close Then Exit Do
            Dim lAnswer As JObject = JObject.Parse(Encoding.UTF8.GetString(lMessage.ToArray()))
            Dim lReply As TaskCompletionSource(Of JObject) = Nothing
            SyncLock Replies
              If lAnswer("id") IsNot Nothing AndAlso Replies.TryGetValue(CInt(lAnswer("id")), lReply) Then Replies.Remove(CInt(lAnswer("id")))
            End SyncLock
            If lReply IsNot Nothing Then lReply.TrySetResult(lAnswer)
          End Using
        Loop
      Catch ex As Exception
        Logging.LoggerProvider.Instance.Write("DevTools connection ended: " & ex.Message)
      End Try
      SyncLock Replies
        For Each lReply In Replies.Values
          lReply.TrySetException(New IOException("The connection to Chromium was closed."))
        Next
        Replies.Clear()
      End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Try
        Socket.CloseAsync(WebSocketCloseStatus.NormalClosure, String.Empty, CancellationToken.None).Wait(TimeSpan.FromSeconds(5))
        Ask("GET", "/json/close/" & TargetId)
      Catch ex As Exception
        Logging.LoggerProvider.Instance.Write("Closing a page: " & ex.Message)
      End Try
    End Sub

  End Class

End Namespace
