Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports QuabeTor.Interop

''' <summary>
''' Plays the server's DesignerService on a loopback port: answers each RequestType with the
''' structure given for it and keeps the bodies that were posted.
''' </summary>
Friend Class DesignerServiceListener
    Implements IDisposable

    Private ReadOnly Listener As New HttpListener()
    Private ReadOnly Answers As New Dictionary(Of String, Func(Of String, IInteropObject))
    Friend ReadOnly Property PostedBodies As New Dictionary(Of String, String)
    Friend ReadOnly Property ServiceTokens As New List(Of String)
    Friend ReadOnly Property Url As String

    Friend Sub New()
        Dim lSocket As New TcpListener(IPAddress.Loopback, 0)
        lSocket.Start()
        Me._Url = String.Format("http://127.0.0.1:{0}", CType(lSocket.LocalEndpoint, IPEndPoint).Port)
        lSocket.Stop()
        Me.Listener.Prefixes.Add(Me.Url & "/")
        Me.Listener.Start()
        Dim lThread As New Thread(AddressOf Me.Serve) With {.IsBackground = True}
        lThread.Start()
    End Sub

    Friend Sub Answer(ByVal pRequestType As String, ByVal pAnswer As Func(Of String, IInteropObject))
        Me.Answers(pRequestType) = pAnswer
    End Sub

    Private Sub Serve()
        While Me.Listener.IsListening
            Dim lContext As HttpListenerContext
            Try
                lContext = Me.Listener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Dim lRequestType As String = lContext.Request.QueryString("RequestType")
            Dim lBody As String = New StreamReader(lContext.Request.InputStream).ReadToEnd()
            SyncLock Me.PostedBodies
                Me.PostedBodies(lRequestType) = lBody
                Me.ServiceTokens.Add(lContext.Request.Headers("QuabeTorServiceToken"))
            End SyncLock
            Dim lBytes As Byte() = Encoding.UTF8.GetBytes(Me.Answers(lRequestType)(lBody).Serialize())
            lContext.Response.OutputStream.Write(lBytes, 0, lBytes.Length)
            lContext.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Listener.Close()
    End Sub

End Class
