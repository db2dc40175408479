Imports System.Diagnostics
Imports System.IO
Imports QuabeTor.Server.Runtime

Namespace Tools

''' <summary>
''' Contains functionality for running command line tools.
''' </summary>
Friend Class ToolsSupporter
  ''' <summary>
  ''' Runs the specified command line tool.
  ''' </summary>
  ''' <param name="pFilePath">The path to the command line tool.</param>
  ''' <param name="pArguments">The arguments to the command line tool.</param>
  ''' <returns>The exit code of the command line tool.</returns>
  Friend Shared Function RunCommandlineTool(pFilePath As String, pArguments As String) As Integer
    Dim lProcess As Process

    ' The tool's output is not redirected.
    lProcess = Process.Start(New ProcessStartInfo() With {
                               .FileName = pFilePath,
                               .Arguments = pArguments,
                               .CreateNoWindow = True,
                               .WindowStyle = ProcessWindowStyle.Hidden
                             })
    ' Blocks without a timeout until the tool exits. ExitCode can only be read after the process
    ' has exited.
    lProcess.WaitForExit()
    Return lProcess.ExitCode
  End Function

  ''' <summary>
  ''' Runs the specified command line tool.
  ''' </summary>
  ''' <param name="pExeContent">The content of the executable to run.</param>
  ''' <param name="pArguments">The arguments to the command line tool.</param>
  ''' <returns>The exit code of the command line tool.</returns>
  Friend Shared Function RunCommandlineTool(pExeContent As Byte(), pArguments As String) As Integer
    Dim lTempFilePath As String = String.Empty

    Try
      ' A new GUID per call keeps concurrent runs from overwriting each other's executables.
      lTempFilePath = $"{RuntimeContext.TemporaryDataDirectoryPath}\{Guid.NewGuid.ToString()}.exe"
      File.WriteAllBytes(lTempFilePath, pExeContent)
      Return RunCommandlineTool(lTempFilePath, pArguments)
    Finally
      ' Runs after the tool has exited, or after writing or starting failed. If the file was never
      ' written, nothing is deleted.
      If (File.Exists(lTempFilePath)) Then
        File.Delete(lTempFilePath)
      End If
    End Try
  End Function
End Class

End Namespace
