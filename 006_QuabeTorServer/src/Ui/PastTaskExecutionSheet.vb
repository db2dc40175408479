' Builds a read-only window sheet for one recorded task execution, showing its result, task name,
' user name and run duration on a single page, plus a Close header button. The constructor fills
' each shown field from the entity once, and nothing refreshes them later. Closing works by
' matching the header button's key in the click handler.
Namespace Ui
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

        ''' <summary>
        ''' Shows the result, task, user and duration of a past execution.
        ''' </summary>
        Friend Sub New(pExecution As QuabeTor.Server.Persistency.Entities.PastTaskExecution)
            MyBase.New(Symbol.Task, "[@Core.Ui.PastTaskExecutionSheet.Title@]")
            Me.Execution = pExecution
            Me.GeneralPage_ResultField = New TextField("[@Core.Ui.PastTaskExecutionSheet.GeneralPage.ResultField.Title@]") With {.Text = pExecution.Result.ToString, .IsReadOnly = True}
            ' Task and User may be Nothing on the entity. In that case the field shows an empty
            ' string instead of failing.
            Me.GeneralPage_NameField = New TextField("[@Core.Ui.PastTaskExecutionSheet.GeneralPage.NameField.Title@]") With {.Text = If(pExecution.Task Is Nothing, String.Empty, pExecution.Task.Name), .IsReadOnly = True}
            Me.GeneralPage_UserField = New TextField("[@Core.Ui.PastTaskExecutionSheet.GeneralPage.UserField.Title@]") With {.Text = If(pExecution.User Is Nothing, String.Empty, pExecution.User.Name), .IsReadOnly = True}
            ' The duration is end minus start as a TimeSpan in its default text form. For example,
            ' a start at 10:00:00 and an end at 10:01:30 show 00:01:30.
            Me.GeneralPage_DurationField = New TextField("[@Core.Ui.PastTaskExecutionSheet.GeneralPage.DurationField.Title@]") With {.Text = (pExecution.EndDateTimeUtc - pExecution.StartDateTimeUtc).ToString, .IsReadOnly = True}
            ' Adds one page holding one group. The four fields appear in the order they are added
            ' below.
            With Me.Pages.AddItem(New SheetPage("[@Core.Ui.PastTaskExecutionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
                .Add(Me.GeneralPage_ResultField)
                .Add(Me.GeneralPage_NameField)
                .Add(Me.GeneralPage_UserField)
                .Add(Me.GeneralPage_DurationField)
            End With
            Me.HeaderButtons.Add(New Button(Symbol.Cancel, "[@Core.Ui.EntitySheet.HeaderButton.Close.Tooltip@]"))
            ' Last() is the button just added. Its key, Close, is the value the header click
            ' handler matches.
            Me.HeaderButtons.Last().Key = "Close"
            AddHandler Me.HeaderButtonClicked, AddressOf Me.PastTaskExecutionSheet_HeaderButtonClicked
        End Sub

        Friend Overrides Function GetWindowWidth() As ComponentLength
            Return ComponentLength.FromAbsolute(1000)
        End Function
        Friend Overrides Function GetWindowHeight() As ComponentLength
            Return ComponentLength.FromAbsolute(665)
        End Function

        ''' <summary>
        ''' pSender carries the key of the clicked header button. Keys other than Close are ignored.
        ''' </summary>
        Private Sub PastTaskExecutionSheet_HeaderButtonClicked(pSender As String)
            Select Case pSender
                Case "Close"
                    ' Closes the sheet's window with a result that carries no values and has both
                    ' flags False.
                    Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, Nothing, False, False))
            End Select
        End Sub
    End Class
End Namespace
