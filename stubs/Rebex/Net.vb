' Stand-in for the FTP and SFTP sessions of the paid file-transfer library that the server's
' upload action calls (the library is not to be used here). The work is handed on to FluentFTP
' (FTP) and SSH.NET (SFTP); Connect keeps host and port, and Login opens the session.
Imports FluentFTP
Imports Renci.SshNet

Namespace Rebex.Net

  Public Class FtpResponseReadEventArgs
    Inherits EventArgs

    Public Sub New(pResponse As String)
      Response = pResponse
    End Sub

    Public ReadOnly Property Response As String
  End Class

  Public Class SftpResponseReadEventArgs
    Inherits EventArgs

    Public Sub New(pResponse As String)
      Response = pResponse
    End Sub

    Public ReadOnly Property Response As String
  End Class

  ''' <summary>An SSH private key read from a stream (PEM/OpenSSH text), with its own password.</summary>
  Public Class SshPrivateKey

    Public Sub New(pStream As Stream, pPassword As String)
      KeyFile = If(String.IsNullOrEmpty(pPassword), New PrivateKeyFile(pStream), New PrivateKeyFile(pStream, pPassword))
    End Sub

    Friend ReadOnly Property KeyFile As PrivateKeyFile
  End Class

  ''' <summary>An FTP session: server responses are raised as ResponseRead, all traffic goes to LogWriter.</summary>
  Public Class Ftp
    Implements IDisposable

    Private Client As FtpClient = Nothing
    Private Host As String = String.Empty
    Private Port As Integer = 21

    Public Property Encoding As Encoding = Encoding.UTF8
    Public Property LogWriter As LogWriterBase = Nothing

    Public Event ResponseRead As EventHandler(Of FtpResponseReadEventArgs)

    Public Sub Connect(pHost As String, pPort As Integer)
      Host = pHost
      Port = pPort
    End Sub

    Public Sub Login(pUsername As String, pPassword As String)
      If Host = String.Empty Then Throw New InvalidOperationException("Not connected.")
      Client = New FtpClient(Host, pUsername, pPassword, Port)
      Client.Encoding = Encoding
      Client.LegacyLogger = AddressOf OnLog
      Client.Connect()
    End Sub

    Private Sub OnLog(pLevel As FtpTraceLevel, pMessage As String)
      If LogWriter IsNot Nothing Then
        LogWriter.Write(If(pLevel = FtpTraceLevel.Error, LogLevel.Error, If(pLevel = FtpTraceLevel.Verbose, LogLevel.Debug, LogLevel.Info)), pMessage)
      End If
      ' FluentFTP writes each server reply as "Response: <code> <text> [<time>]".
      If pMessage IsNot Nothing AndAlso pMessage.StartsWith("Response:") Then
        RaiseEvent ResponseRead(Me, New FtpResponseReadEventArgs(Text.RegularExpressions.Regex.Replace(pMessage.Substring(9), "\s\[[^\]]*\]$", String.Empty).Trim()))
      End If
    End Sub

    Public Function DirectoryExists(pPath As String) As Boolean
      Return Client.DirectoryExists(pPath)
    End Function

    Public Sub CreateDirectory(pPath As String)
      If Not Client.CreateDirectory(pPath, False) Then Throw New IOException("Could not create directory '" & pPath & "'.")
    End Sub

    Public Sub PutFile(pStream As Stream, pRemotePath As String)
      If Client.UploadStream(pStream, pRemotePath, FtpRemoteExists.Overwrite, False) <> FtpStatus.Success Then
        Throw New IOException("Could not upload '" & pRemotePath & "'.")
      End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      If Client IsNot Nothing Then Client.Dispose()
      Client = Nothing
    End Sub
  End Class

  ''' <summary>An SFTP session: the server's identification and each operation's outcome are raised as ResponseRead.</summary>
  Public Class Sftp
    Implements IDisposable

    Private Client As SftpClient = Nothing
    Private Host As String = String.Empty
    Private Port As Integer = 22

    Public Property Encoding As Encoding = Encoding.UTF8
    Public Property LogWriter As LogWriterBase = Nothing

    Public Event ResponseRead As EventHandler(Of SftpResponseReadEventArgs)

    Public Sub Connect(pHost As String, pPort As Integer)
      Host = pHost
      Port = pPort
    End Sub

    Public Sub Login(pUsername As String, pPassword As String)
      Login(pUsername, pPassword, Nothing)
    End Sub

    Public Sub Login(pUsername As String, pPassword As String, pPrivateKey As SshPrivateKey)
      If Host = String.Empty Then Throw New InvalidOperationException("Not connected.")
      Dim lMethods As New List(Of AuthenticationMethod)
      If pPrivateKey IsNot Nothing Then lMethods.Add(New PrivateKeyAuthenticationMethod(pUsername, pPrivateKey.KeyFile))
      If pPrivateKey Is Nothing OrElse Not String.IsNullOrEmpty(pPassword) Then lMethods.Add(New PasswordAuthenticationMethod(pUsername, If(pPassword, String.Empty)))
      Dim lConnectionInfo As New ConnectionInfo(Host, Port, pUsername, lMethods.ToArray())
      lConnectionInfo.Encoding = Encoding
      Log("Connecting to " & Host & ":" & Port & " as " & pUsername)
      Client = New SftpClient(lConnectionInfo)
      Client.Connect()
      Respond(lConnectionInfo.ServerVersion)
    End Sub

    Public Function DirectoryExists(pPath As String) As Boolean
      Return Client.Exists(pPath) AndAlso Client.GetAttributes(pPath).IsDirectory
    End Function

    Public Sub CreateDirectory(pPath As String)
      Client.CreateDirectory(pPath)
      Respond("Created directory " & pPath)
    End Sub

    Public Sub PutFile(pStream As Stream, pRemotePath As String)
      Client.UploadFile(pStream, pRemotePath, True)
      Respond("Uploaded " & pRemotePath & " (" & Client.GetAttributes(pRemotePath).Size & " bytes)")
    End Sub

    Private Sub Respond(pResponse As String)
      Log(pResponse)
      RaiseEvent ResponseRead(Me, New SftpResponseReadEventArgs(pResponse))
    End Sub

    Private Sub Log(pMessage As String)
      If LogWriter IsNot Nothing Then LogWriter.Write(LogLevel.Info, pMessage)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      If Client IsNot Nothing Then Client.Dispose()
      Client = Nothing
    End Sub
  End Class

End Namespace
