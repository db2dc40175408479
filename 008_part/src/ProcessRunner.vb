Imports System.IO

Class ProcessRunner
    Friend Shared Function RunProcess(fileName As String, arguments As String) As Integer
        ' This waits with no timeout, so a tool that never exits blocks setup.
        Using process As Process = Process.Start(New ProcessStartInfo With {.FileName = fileName, .Arguments = arguments, .CreateNoWindow = True, .WindowStyle = ProcessWindowStyle.Hidden})
            process.WaitForExit()
            Return process.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' The bytes go to a uniquely named temp .exe. Finally deletes it after the process exits, or
    ''' if writing or starting fails.
    ''' </summary>
    Friend Shared Function RunBytesAsProcess(ByVal appBinary As Byte(), arguments As String) As Integer
        Dim filePath As String = String.Empty
        Try
            'create temporary file path
            filePath = Path.GetTempPath() & Guid.NewGuid().ToString() & ".exe"
            ' write binary to temporary file path
            IO.File.WriteAllBytes(filePath, appBinary)
            ' execute the program
            Return RunProcess(filePath, arguments)
        Finally
            If IO.File.Exists(filePath) Then
                IO.File.Delete(filePath)
            End If
        End Try
    End Function
End Class
