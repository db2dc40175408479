Imports System.IO
Imports System.Reflection

Module Program
    ' This is the main entry point of the application
    Sub Main(args As String())

        Dim directory As String = String.Empty
        Dim exeArguments As New List(Of String)
        Dim parameters As New Dictionary(Of String, String)
        Dim key As String = String.Empty
        Dim value As String = String.Empty
        Dim silent As Boolean = False

        directory = Reflection.Assembly.GetExecutingAssembly().Location
        ' Keeps only the folder of the executable by cutting at the last directory separator.
        directory = directory.Substring(0, directory.LastIndexOf(Path.DirectorySeparatorChar))
        ' Default values (File Path)
        parameters.Add("FilePath", Path.Combine(directory, "Error.ets"))

        ' Handle arguments
        For Each arg In args
            ' The flags are matched case-insensitively and passed on in lower case.
            If arg.ToLower = "/silent" Then
                exeArguments.Add(arg.ToLower)
                silent = True
            ElseIf arg.ToLower = "/merge" Then
                exeArguments.Add(arg.ToLower)
                SetupState.AllowSameVersion = True
            ElseIf arg.Contains("=") = False Then
                exeArguments.Add(arg)
            Else
                ' The argument is split at the first "=", so the value may itself contain "=".
                ' Dictionary keys are case-sensitive, and a repeated key overwrites the earlier
                ' one. A "FilePath=" argument replaces the default error file. For "port=25" the
                ' key is "port" and the value is "25", and "port=25." is recorded.
                key = arg.Substring(0, arg.IndexOf("="))
                value = arg.Substring(arg.IndexOf("=") + 1)
                exeArguments.Add(String.Concat(key, "=", value, "."))
                parameters(key) = value
            End If
        Next

        ' This only applies when the value matches exactly.
        If parameters.ContainsKey("importFromSoftwareInstead") AndAlso parameters("importFromSoftwareInstead") = "myServer" Then
            SetupState.RootPath = ResourceStrings.GetEntry(5171)
            SetupState.AccountName = ResourceStrings.GetEntry(5196)
            SetupState.DomainName = ResourceStrings.GetEntry(5184)
        End If

        ' In silent mode the process always ends here: exit code 0 on success, 1 after the error
        ' is written to the file.
        If silent Then
            Try
                ' Silent installation
                If Not parameters.ContainsKey("mode") Then Throw New Exception("A mode is required to install the program. Example: /mode=installService.")
                ' All required options are checked before SetupState.SetModeDefault changes any
                ' state.
                If parameters("mode").ToLower = "installservice" Then
                    If Not parameters.ContainsKey("edition") Then Throw New Exception("An edition are required.")
                    If Not parameters.ContainsKey("directory") Then Throw New Exception("A directory is required.")
                    If Not parameters.ContainsKey("port") Then Throw New Exception("A port is required.")
                    If Not parameters.ContainsKey("ipAddress") Then Throw New Exception("An IP address is required.")
                    If Not parameters.ContainsKey("importMySmtpClients") Then Throw New Exception("A value indicating whether to import MySmtpClients data is required.")
                    If Not parameters.ContainsKey("accountType") Then Throw New Exception("An account type is required.")
                    If Not parameters.ContainsKey("username") Then Throw New Exception("A username is required.")
                    If parameters("accountType").ToLower = "user" AndAlso Not parameters.ContainsKey("password") Then Throw New Exception("A password is required.")
                    If SetupState.RootPath.ToLower = "myserver" AndAlso parameters("accountType").ToLower = ResourceStrings.GetEntry(4659) Then Throw New Exception(ResourceStrings.GetEntry(4683))
                End If

                ' The mode is matched case-insensitively. An unknown mode throws into the catch
                ' below.
                Select Case parameters("mode").ToLower
                    Case "installservice"
                        SetupState.SetModeDefault()
                        SetupState.FilePath = parameters("edition")
                        SetupState.ServiceName = parameters("directory")
                        ' CInt throws on a non-numeric port, which ends the install with exit code
                        ' 1.
                        SetupState.RetryCount = CInt(parameters("port"))
                        SetupState.AccountName = parameters("ipAddress")
                        SetupState.AccountPassword = parameters("importMySmtpClients")
                        If parameters.ContainsKey(ResourceStrings.GetEntry(5008)) Then SetupState.TimeoutSeconds = CInt(parameters(ResourceStrings.GetEntry(5008)))
                        If parameters.ContainsKey(ResourceStrings.GetEntry(5030)) Then SetupState.LogPath = parameters(ResourceStrings.GetEntry(5030))
                        If parameters.ContainsKey(ResourceStrings.GetEntry(5048)) Then SetupState.Comment = parameters(ResourceStrings.GetEntry(5048))
                        If parameters.ContainsKey(ResourceStrings.GetEntry(5045)) Then SetupState.Flags = CShort(parameters(ResourceStrings.GetEntry(5045)))
                        ' The accountType must match one of these cases once lowercased. Anything
                        ' else aborts.
                        Select Case parameters("accountType").ToLower
                            Case ResourceStrings.GetEntry(4659)
                                SetupState.Elevation = AccountKind.LocalSystem
                            Case "user"
                                SetupState.Elevation = AccountKind.User
                            Case Else
                                Throw New Exception(ResourceStrings.GetEntry(5056))
                        End Select
                        SetupState.DomainName = parameters("username")
                        ' The password stays optional here because the "user" case already
                        ' required it above.
                        If parameters.ContainsKey("password") Then SetupState.DomainPassword = parameters("password")
                        If parameters.ContainsKey(ResourceStrings.GetEntry(4875)) Then SetupState.ValidationTarget = parameters(ResourceStrings.GetEntry(4875))
                    Case ResourceStrings.GetEntry(4995)
                        SetupState.UseUpgradePath()
                    Case ResourceStrings.GetEntry(5018)
                        SetupState.UseInstalledPath()
                    Case Else
                        Throw New Exception(ResourceStrings.GetEntry(4890))
                End Select

                SetupProgram.Run()

                ' Run reports failure through LastException rather than throwing. Rethrowing sends
                ' it through the same logging and exit code.
                If Not SetupProgram.LastException Is Nothing Then Throw SetupProgram.LastException

            Catch ex As Exception
                ' This overwrites any earlier error file. The stack trace is written again after
                ' ToString.
                IO.File.WriteAllText(parameters("FilePath"), ex.ToString & Environment.NewLine & ex.StackTrace & Environment.NewLine)
                ' Each loader exception is appended separately with its stack and inner exception.
                If TypeOf (ex) Is ReflectionTypeLoadException Then
                    Dim typeLoadException As ReflectionTypeLoadException = TryCast(ex, ReflectionTypeLoadException)
                    Dim loaderExceptions As Exception() = typeLoadException.LoaderExceptions
                    For Each e As Exception In loaderExceptions
                        IO.File.AppendAllText(parameters("FilePath"), Environment.NewLine & "LoaderException: " & e.ToString & Environment.NewLine & "StackTrace: " & e.StackTrace & Environment.NewLine & "InnerException: " & e?.InnerException?.ToString)
                    Next
                End If
                ' Exit ends the process at once, so the form below never starts in silent mode.
                Environment.Exit(1)
            End Try
            Environment.Exit(0)
        End If

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Application.Run(New SetupForm)
    End Sub
End Module

Class AppInfo
    ''' <summary>
    ''' The machine name is read once when the type is first used.
    ''' </summary>
    Private Shared machineNameValue As String = My.Computer.Name

    Friend Shared ReadOnly Property VersionString As String
        Get
            Dim version As Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
            Return FormatVersion(version.Major, version.Minor, version.Build, version.Revision)
        End Get
    End Property

    Friend Shared ReadOnly Property VersionNumber As Long
        Get
            Dim version As Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
            Return EncodeVersion(version.Major, version.Minor, version.Build, version.Revision)
        End Get
    End Property

    Friend Shared ReadOnly Property IsRevisionZero As Boolean
        Get
            ' This is True when the revision is non-zero.
            Return CBool(ToBoolean(Reflection.Assembly.GetExecutingAssembly.GetName.Version.Revision))
        End Get
    End Property

    Friend Shared ReadOnly Property MachineName As String
        Get
            Return machineNameValue
        End Get
    End Property

    Friend Shared Sub Initialize()
    End Sub

    Friend Shared Function FormatVersion(major As Integer, minor As Integer, build As Integer, revision As Integer) As String
        If AppInfo.IsRevisionZero = True Then
            ' The revision suffix is added only for a non-zero revision.
            Return String.Concat(major.ToString, ".", minor.ToString, ".", build.ToString, " Rev. ", revision.ToString)
        Else
            Return String.Concat(major.ToString, ".", minor.ToString, ".", build.ToString)
        End If
    End Function

    Friend Shared Function EncodeVersion(major As Integer, minor As Integer, build As Integer, revision As Integer) As Long
        Return CLng(major) * 1000000000000000000 + CLng(minor) * 1000000000000000 + CLng(build) * 1000000000000 + revision
    End Function

    ''' <summary>
    ''' Zero maps to False and every other value to True. The result is returned as Object.
    ''' </summary>
    Friend Shared Function ToBoolean(rev As Integer)
        Select Case rev
            Case 0
                Return False
            Case Else
                Return True
        End Select
    End Function
End Class
