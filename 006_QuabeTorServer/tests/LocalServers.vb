Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Local servers for the delivery tests, each started on 127.0.0.1 on a free port in a temporary
''' folder and stopped again: vsftpd (anonymous uploads), OpenSSH's sshd (SFTP with a key made for
''' the test) and moto_server (an S3 stand-in). The Debian packages vsftpd, openssh-server and the
''' moto server must be installed.
''' </summary>
Friend NotInheritable Class LocalServer
  Implements IDisposable

  Private ReadOnly _Process As Process
  Friend ReadOnly Property Port As Integer
  Friend ReadOnly Property Folder As String = Path.Combine(Path.GetTempPath(), "quabetor-server-" & Guid.NewGuid().ToString("N"))

  Private Sub New(pProgram As String, pArguments As Func(Of LocalServer, String))
    Directory.CreateDirectory(Folder)
    Port = FreePort()
    _Process = Process.Start(New ProcessStartInfo(pProgram, pArguments(Me)) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
    Dim lWatch = Stopwatch.StartNew()
    Do Until CanConnect(Port)
      If _Process.HasExited OrElse lWatch.Elapsed > TimeSpan.FromSeconds(20) Then Throw New Exception(pProgram & " did not start: " & _Process.StandardError.ReadToEnd())
      Threading.Thread.Sleep(100)
    Loop
  End Sub

  ''' <summary>vsftpd serving Folder/ftp (owned by root, not writable) with an upload folder "pub".</summary>
  Friend Shared Function StartFtp() As LocalServer
    Return New LocalServer("/usr/sbin/vsftpd", Function(s)
                                                  Directory.CreateDirectory(Path.Combine(s.Folder, "ftp", "pub"))
                                                  Process.Start("chmod", "555 """ & Path.Combine(s.Folder, "ftp") & """").WaitForExit()
                                                  Process.Start("chmod", "777 """ & Path.Combine(s.Folder, "ftp", "pub") & """").WaitForExit()
                                                  Directory.CreateDirectory("/var/run/vsftpd/empty")
                                                  Dim lConfig = Path.Combine(s.Folder, "vsftpd.conf")
                                                  File.WriteAllLines(lConfig, {"listen=YES", "listen_address=127.0.0.1", "listen_port=" & s.Port, "background=NO",
                                                    "anonymous_enable=YES", "local_enable=NO", "write_enable=YES", "anon_upload_enable=YES", "anon_mkdir_write_enable=YES",
                                                    "anon_umask=000", "anon_root=" & Path.Combine(s.Folder, "ftp"), "pasv_enable=YES", "pasv_address=127.0.0.1",
                                                    "seccomp_sandbox=NO", "secure_chroot_dir=/var/run/vsftpd/empty"})
                                                  Return """" & lConfig & """"
                                                End Function)
  End Function

  ''' <summary>sshd on Folder with a host key and a client key (ClientKey) that logs the current user in, SFTP starting in Folder.</summary>
  Friend Shared Function StartSsh() As LocalServer
    Return New LocalServer("/usr/sbin/sshd", Function(s)
                                               For Each lKey In {"host", "client"}
                                                 Process.Start("ssh-keygen", "-q -t rsa -b 2048 -m PEM -N """" -f """ & Path.Combine(s.Folder, lKey) & """").WaitForExit()
                                               Next
                                               Dim lConfig = Path.Combine(s.Folder, "sshd_config")
                                               File.WriteAllLines(lConfig, {"ListenAddress 127.0.0.1", "Port " & s.Port, "HostKey " & Path.Combine(s.Folder, "host"),
                                                 "AuthorizedKeysFile " & Path.Combine(s.Folder, "client.pub"), "PermitRootLogin yes", "StrictModes no", "UsePAM no",
                                                 "PasswordAuthentication no", "PidFile " & Path.Combine(s.Folder, "sshd.pid"), "Subsystem sftp internal-sftp -d " & s.Folder})
                                               Directory.CreateDirectory("/run/sshd")
                                               Return "-D -e -f """ & lConfig & """"
                                             End Function)
  End Function

  Friend ReadOnly Property ClientKey As String
    Get
      Return File.ReadAllText(Path.Combine(Folder, "client"))
    End Get
  End Property

  ''' <summary>moto_server, an S3 stand-in keeping its buckets in memory.</summary>
  Friend Shared Function StartS3() As LocalServer
    Return New LocalServer("moto_server", Function(s) "-H 127.0.0.1 -p " & s.Port)
  End Function

  ' A free port below 32768: the upload actions keep their port in 16 bits.
  Friend Shared Function FreePort() As Integer
    Dim lRandom As New Random
    Do
      Dim lPort = lRandom.Next(20000, 32000)
      If Not CanConnect(lPort) Then Return lPort
    Loop
  End Function

  Private Shared Function CanConnect(pPort As Integer) As Boolean
    Try
      Using lClient As New TcpClient
        lClient.Connect(IPAddress.Loopback, pPort)
        Return True
      End Using
    Catch lException As SocketException
      Return False
    End Try
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    Try
      If Not _Process.HasExited Then _Process.Kill()
      _Process.WaitForExit(5000)
    Catch
    End Try
    _Process.Dispose()
    Directory.Delete(Folder, True)
  End Sub
End Class
