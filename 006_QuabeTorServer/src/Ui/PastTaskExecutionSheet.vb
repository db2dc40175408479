Namespace Ui
    ''' <summary>
    ''' Window sheet showing one past task run, at a fixed size of 1000 by 665.
    ''' </summary>
    Friend Class PastTaskExecutionSheet
        Inherits WindowSheet

#Region "Properties"

        Private ReadOnly Property GeneralPage_ResultField As TextField
        Private ReadOnly Property GeneralPage_TypeField As TextField
        Private ReadOnly Property GeneralPage_NameField As TextField
        Private ReadOnly Property GeneralPage_WorkspaceField As TextField
        Private ReadOnly Property GeneralPage_JobNumberField As TextField
        Private ReadOnly Property GeneralPage_UserField As TextField
        Private ReadOnly Property GeneralPage_TriggerField As TextField
        Private ReadOnly Property GeneralPage_DurationField As TextField
        Private ReadOnly Property GeneralPage_LogViewer As ExecutionLogViewer
        Private ReadOnly Property GeneralPage_LogReplacementLabel As Label
        Private ReadOnly Property GeneralPage_DownloadLogButton As Button
        Private ReadOnly Property Execution As QuabeTor.Server.Persistency.Entities.PastTaskExecution

#End Region

        Friend Overrides Function GetWindowWidth() As ComponentLength
            Return ComponentLength.FromAbsolute(1000)
        End Function
        Friend Overrides Function GetWindowHeight() As ComponentLength
            Return ComponentLength.FromAbsolute(665)
        End Function

        ''' <summary>
        ''' Only the "Close" header button is handled. Any other sender is ignored.
        ''' </summary>
        Private Sub PastTaskExecutionSheet_HeaderButtonClicked(pSender As String)
            Select Case pSender
                Case "Close"
                    Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, Nothing, False, False))
            End Select
        End Sub
    End Class
End Namespace
