Partial Class MainForm
    Inherits BaseForm
    ''' <summary>
    ''' Every load overwrites "Installation Err.txt" in Documents. On success it holds only
    ''' "Application Loaded.".
    ''' </summary>
    Friend Overrides Sub LoadSettings()
        Dim logMessage As String = String.Empty
        If SetupProgram.LastException Is Nothing Then
            logMessage = "Application Loaded."
        Else
            Dim errMessage As String = String.Concat("While initializing an error has occured. Error message: ", SetupProgram.LastException.ToString)
            ' Loader exceptions are added to the log because they carry the details of the type
            ' load failure.
            Dim raiseEx = TryCast(SetupProgram.LastException, System.Reflection.ReflectionTypeLoadException)
            If (raiseEx IsNot Nothing) Then
                For Each ex As Exception In raiseEx.LoaderExceptions
                    errMessage &= Environment.NewLine & "LoaderException: " & ex.ToString & Environment.NewLine & "StackTrace: " & ex.StackTrace & Environment.NewLine & "InnerException: " & ex.InnerException?.ToString
                Next
            End If
            errMessage &= Environment.NewLine & Environment.NewLine & "The software is exiting now."
            ' The label shows only the message. The full text with loader exceptions goes to the
            ' file.
            MessageLabel.Text = String.Concat("While initializing an error has occured. Error message: ", SetupProgram.LastException.Message, ResourceStrings.GetEntry(4203))
            logMessage = errMessage
        End If
        IO.File.WriteAllText(String.Concat(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "\Installation Err.txt"), logMessage)
    End Sub

    Friend Overrides Sub SaveSettings()
        ' Saving is the only way out, because Back and Next are both disabled.
        Application.Exit()
    End Sub
    Friend Overrides Function btnBackAllowed() As Boolean
        Return False
    End Function
    Friend Overrides Function btnNextAllowed() As Boolean
        Return False
    End Function
    Friend Overrides Function ShowsSaveButton() As Boolean
        Return True
    End Function
    Friend Overrides Function GetFormTitle() As String
        Return ResourceStrings.GetEntry(4523)
    End Function
End Class
