Imports System.IO

Class FileHelper
    Friend Shared Function IsFileAccessible(ByVal fullPath As String) As Boolean
        ' Loops until the file exists and opens for read/write with no sharing. It only ever
        ' returns True and blocks the caller until then.
        While True
            Try
                If Not IO.File.Exists(fullPath) Then Throw New System.Exception
                Using fileStream As FileStream = File.Open(fullPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    ' If we're here the file can be accessed.
                End Using
                Return True
            Catch ex As System.Exception
                ' the file is unavailable because it is:
                ' still being written to
                ' or being processed by another thread
                ' or does not exist(has already been processed)
                Continue While
            End Try
        End While
    End Function

    Friend Shared Sub EnsureDirectory(dir As String)
        If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
    End Sub

    Friend Shared Sub DeleteDirectoryAndWait(dir As String)
        ' Delete can fail while files inside are still held open, so it retries every 200 ms until
        ' the directory is gone.
        While IO.Directory.Exists(dir)
            Try
                IO.Directory.Delete(dir, True)
            Catch
            End Try
            Threading.Thread.Sleep(200)
        End While
    End Sub

    Friend Shared Sub RecreateDirectory(dir As String)
        DeleteDirectoryAndWait(dir)
        EnsureDirectory(dir)
    End Sub

    Friend Shared Function IsValidPath(path As String) As Boolean
        ' GetFullPath throws on malformed paths, so any exception here means the path is not
        ' usable.
        Try
            IO.Path.GetFullPath(path)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
