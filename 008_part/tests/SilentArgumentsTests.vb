Imports System.IO
Imports Xunit

''' <summary>
''' main.vb's silent mode, run as the setup program itself: the error file tells how the arguments
''' were read.
''' </summary>
Public Class SilentArgumentsTests

    Private Shared Function RunSilent(errorFile As String, ParamArray args As String()) As Integer
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe")
        Dim arguments As String = String.Join(" ", args.Concat({"FilePath=" & errorFile}).Select(Function(a) """" & a & """"))
        Dim start As New ProcessStartInfo With {.UseShellExecute = False, .CreateNoWindow = True}
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            start.FileName = "mono"
            start.Arguments = """" & exe & """ " & arguments
        Else
            start.FileName = exe
            start.Arguments = arguments
        End If
        Using process As Process = Process.Start(start)
            process.WaitForExit()
            Return process.ExitCode
        End Using
    End Function

    Private Shared Function InstallArguments() As List(Of String)
        Return New List(Of String) From {"/SILENT", "mode=InstallService", "edition=" & Path.GetTempPath, "directory=English", "port=8080", "ipAddress=service", "importMySmtpClients=secret", "accountType=User", "username=admin"}
    End Function

    <Fact>
    Public Sub WithoutMode_WritesTheErrorFileAndExitsWithOne()
        Dim errorFile As String = Path.GetTempFileName
        Assert.Equal(1, RunSilent(errorFile, "/silent"))
        Assert.Contains("A mode is required", File.ReadAllText(errorFile))
    End Sub

    <Fact>
    Public Sub UserAccountWithoutPassword_IsRefused()
        Dim errorFile As String = Path.GetTempFileName
        Assert.Equal(1, RunSilent(errorFile, InstallArguments.ToArray))
        Assert.Contains("A password is required.", File.ReadAllText(errorFile))
    End Sub

    <Fact>
    Public Sub NonNumericPort_EndsTheInstall()
        Dim errorFile As String = Path.GetTempFileName
        Dim args As List(Of String) = InstallArguments()
        args.Remove("port=8080")
        args.Add("port=eighty")
        args.Add("password=a=b")
        Assert.Equal(1, RunSilent(errorFile, args.ToArray))
        Assert.Contains("InvalidCastException", File.ReadAllText(errorFile))
    End Sub

    ''' <summary>
    ''' With every argument given, the install runs on the folder until it needs the first payload,
    ''' which is not part of this build.
    ''' </summary>
    <Fact>
    Public Sub CompleteArguments_InstallStopsAtTheAbsentPayload()
        Dim errorFile As String = Path.GetTempFileName
        Dim root As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString) & Path.DirectorySeparatorChar
        Dim args As List(Of String) = InstallArguments()
        args(2) = "edition=" & root
        args.Add("password=secret")
        Try
            Assert.Equal(1, RunSilent(errorFile, args.ToArray))
            Assert.Contains("is not part of this build", File.ReadAllText(errorFile))
            Assert.True(Directory.Exists(root))
        Finally
            If Directory.Exists(root) Then Directory.Delete(root, True)
        End Try
    End Sub
End Class
