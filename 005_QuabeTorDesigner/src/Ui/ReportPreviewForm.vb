' Shows the progress and the result of a preview creation duty run on the server, in a modal
' dialog. ShowDialog creates the duty, starts a background thread and then blocks in the dialog.
' The thread polls the duty status every two seconds and stores the latest reply and its timestamp
' under a lock. On the UI thread, RefreshTmr calls RefreshData, which shows the newest reply in
' the log viewer and, once a result arrives, writes out and opens the single created document.
' IsComplete is shared by both threads: it ends the polling loop, stops the timer, allows closing
' and switches PerformLayouting to the finished layout.
Imports System.ComponentModel
Imports System.Threading
Imports QuabeTor.Designer.Connectors
Imports QuabeTor.Designer.Io
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Friend Class ReportPreviewForm
    Inherits BaseForm

#Region "Private properties"
    ''' <summary>
    ''' Set in ShowDialog and used by every later status and abort call.
    ''' </summary>
    Private Property DutyId As Guid = Guid.Empty
    Private Property RefreshingData As Boolean = False
    ''' <summary>
    ''' Only set on the UI thread, by a result reply or by a connection failure; the polling thread
    ''' checks it on each loop.
    ''' </summary>
    Private Property IsComplete As Boolean = False

    ''' <summary>
    ''' Guards the hand-off of LastReceivedData and its timestamp between the polling thread and
    ''' RefreshData.
    ''' </summary>
    Private ReadOnly Property DataCommunicationLock As New Threading.ReaderWriterLockSlim
    Private Property DataCommunicationThread As Thread = Nothing
    ''' <summary>
    ''' Set by the polling thread when a status request throws; RefreshData then reports it and
    ''' finishes the dialog.
    ''' </summary>
    Private Property DataCommunicationException As Exception = Nothing
    Private Property LastReceivedData As InteropStructure = Nothing
    Private Property LastReceivedDataTimeStamp As DateTime = DateTime.MinValue
    ''' <summary>
    ''' RefreshData loads data only when LastReceivedDataTimeStamp is later than this value, which
    ''' starts at construction time.
    ''' </summary>
    Private Property LastUiLoadedDataTimeStamp As DateTime = DateTime.Now
#End Region

#Region "Constructor and inititalization"
    Friend Sub New()
        InitializeComponent()
        Initialize()
    End Sub

    Friend Overrides Sub Initialize()
        ' Size is scaled before centering, so the centering uses the final size.
        Width = DpiContext.Scale(900.0F)
        Height = DpiContext.Scale(500.0F)
        CenterToParent()

        Text = RuntimeContext.Localize("[@Designer.Ui.ReportPreviewForm.Title@]")

        MyBase.Initialize()
    End Sub
#End Region

#Region "Public methods"
    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        If Not IsComplete Then
            ' Centers horizontally: with a client width of 884 and a width of 160, Left = 442 - 80
            ' = 362.
            With PreloaderPbx : .Width = DpiContext.Scale(160.0F) : .Height = DpiContext.Scale(24.0F) : .Top = DpiContext.Scale(15.0F) : .Left = Convert.ToInt32((ClientRectangle.Width / 2D) - (.Width / 2D)) : End With
            With AbortExecutionLnk : .Top = PreloaderPbx.Bottom + DpiContext.Scale(10.0F) : .Left = Convert.ToInt32((ClientRectangle.Width / 2D) - (.Width / 2D)) : End With
            With LogVwr
                .Left = DpiContext.Scale(15.0F)
                .Top = AbortExecutionLnk.Bottom + DpiContext.Scale(15.0F)
                .Width = ClientRectangle.Width - DpiContext.Scale(30.0F)
                .Height = ClientRectangle.Height - DpiContext.Scale(15.0F) - .Top
            End With
        End If

        ' The finished layout hides the progress controls, puts the close button in the
        ' bottom-right corner and lets the log fill the space above it.
        If IsComplete Then
            PreloaderPbx.Visible = False
            AbortExecutionLnk.Visible = False

            With CloseBtn : .Width = DpiContext.Scale(28.0F) : .Height = DpiContext.Scale(26.0F) : .Image = DpiContext.Scale(My.Resources.Image_Okay_016) : .Top = ClientRectangle.Height - .Height - DpiContext.Scale(15.0F) : .Left = ClientRectangle.Width - .Width - DpiContext.Scale(15.0F) : .Visible = True : End With

            With LogVwr
                .Top = DpiContext.Scale(15.0F)
                .Left = DpiContext.Scale(15.0F)
                .Width = ClientRectangle.Width - DpiContext.Scale(30.0F)
                .Height = CloseBtn.Top - DpiContext.Scale(30.0F)
            End With
        End If
    End Sub

    Public Overloads Function ShowDialog(pFileType As FileType, pApplySingleTemplateName As Boolean, pSingleTemplateName As String) As DialogResult
        ' The duty is created before the thread starts, so the first poll already has a valid
        ' DutyId.
        DutyId = RuntimeContext.ServerConnector.CreatePreviewCreationDuty(pFileType, pApplySingleTemplateName, pSingleTemplateName)

        DataCommunicationThread = New Threading.Thread(AddressOf LoadDataFromServer)
        DataCommunicationThread.Name = "ReportPreviewForm.LoadDataFromServer"
        DataCommunicationThread.Start()

        ' Stays open until IsComplete, because the Closing handler cancels any earlier close.
        Return MyBase.ShowDialog()
    End Function
#End Region

#Region "Non-public methods"
    Private Sub RefreshData()
        Dim lExecutionState As InteropStructure = Nothing
        Dim lResultFilePath As String = String.Empty

        'Get the last server connection exception if there was any. Otherwise get the execution state of the server.
        If DataCommunicationException IsNot Nothing Then
            ServerConnector.DisplayServerConnectionExceptionNotification(DataCommunicationException)
            IsComplete = True
            PerformLayouting()
            Return
        End If

        'Check whether there are updates to display. Exit if there where none.
        If LastReceivedDataTimeStamp <= LastUiLoadedDataTimeStamp Then Return

        ' Stamped before the data is read, so a reply stored in between still counts as newer and
        ' is loaded again on the next tick.
        LastUiLoadedDataTimeStamp = DateTime.Now

        'Get the latest data which where received from the server.
        DataCommunicationLock.EnterWriteLock()
        lExecutionState = LastReceivedData
        DataCommunicationLock.ExitWriteLock()

        ' No reply has arrived yet; the timer tries again on its next tick.
        If lExecutionState Is Nothing Then Return

        ' Matches the exact runtime type: a status reply only refreshes the log, and a result
        ' reply also ends the execution. Other types are ignored.
        Select Case lExecutionState.GetType()
            Case GetType(ExecutionStatusStructure)
                With CType(lExecutionState, ExecutionStatusStructure)
                    'updating the log display
                    LogVwr.Entries = .LogEntries
                End With
            Case GetType(ExecutionResultStructure)
                With CType(lExecutionState, ExecutionResultStructure)
                    'marking execution as completed
                    IsComplete = True

                    'updating the log display
                    LogVwr.Entries = .LogEntries

                    ' Only a successful run with exactly one document opens a preview; otherwise
                    ' only the log is shown.
                    If .Status = ExecutionStatus.Success AndAlso .CreatedReportDocuments.Count = 1 Then
                        With .CreatedReportDocuments.First()
                            ' The path is the temporary directory plus the sanitized title plus
                            ' the extension for the file type, so repeated previews of the same
                            ' report reuse one path.
                            lResultFilePath = IoSupporter.GetTemporaryDirectoryPath() &
                                              "\" &
                                              IoSupporter.GetValidFileName(.Title, "_") &
                                              IoSupporter.GetExtension(.FileType)

                            ' A previous copy must be removed first; while deletion fails, the
                            ' user is asked to close the file and the attempt repeats.
                            While Not IoSupporter.TryDeleteFile(lResultFilePath)
                                MessageBox.Show(RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.ClosePreviewFile.Text@]",
                                                                                           lResultFilePath),
                                                RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.ClosePreviewFile.Title@]"),
                                                MessageBoxButtons.OK,
                                                MessageBoxIcon.Warning)
                            End While

                            System.IO.File.WriteAllBytes(lResultFilePath, .Content)

                            ' Text files open in Notepad; every other type goes to
                            ' IoSupporter.LaunchFile.
                            Select Case .FileType
                                Case FileType.TextFile
                                    Process.Start("notepad.exe", lResultFilePath)
                                Case Else
                                    IoSupporter.LaunchFile(lResultFilePath)
                            End Select
                        End With
                    End If
                End With

                'Trigger re-layouting of the user interace.
                PerformLayouting()
        End Select
    End Sub

    Private Sub LoadDataFromServer()
        Dim lExecutionState As InteropStructure = Nothing

        Try
            ' Left when IsComplete is set on the UI thread, or after the first failed request.
            While True
                If IsComplete Then Return

                Try
                    lExecutionState = RuntimeContext.ServerConnector.GetPreviewCreationDutyStatus(DutyId)

                    DataCommunicationLock.EnterWriteLock()
                    Try
                        LastReceivedData = lExecutionState
                        LastReceivedDataTimeStamp = DateTime.Now
                    Finally
                        DataCommunicationLock.ExitWriteLock()
                    End Try
                Catch ex As Threading.ThreadAbortException
                    Throw
                Catch ex As Exception
                    'Communication to server failed.
                    'Noticing this exception and aborting the communication with the server.
                    DataCommunicationException = ex
                    Return
                End Try

                ' Sets the two-second polling interval.
                Threading.Thread.Sleep(2000)
            End While
        Catch ex As Threading.ThreadAbortException
            'In the case of thread abort - silently leave
        End Try
    End Sub
#End Region

#Region "UI Event handlers"
    Private Sub ReportPreviewForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The UI refresh starts only once the form is visible.
        RefreshTmr.Enabled = True
    End Sub

    Private Sub ReportPreviewForm_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Closing is blocked until a result or a connection failure has been processed.
        If Not IsComplete Then e.Cancel = True
    End Sub

    Private Sub CloseBtn_Click(sender As Object, e As EventArgs) Handles CloseBtn.Click
        Close()
    End Sub

    Private Sub AbortExecutionLnk_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles AbortExecutionLnk.LinkClicked
        ' Disabled so the abort is requested only once; the form stays open and keeps polling
        ' until the server's result arrives.
        AbortExecutionLnk.Enabled = False

        RuntimeContext.ServerConnector.AbortPreviewCreationDuty(DutyId)
    End Sub

    Private Sub RefreshTmr_Tick(sender As Object, e As EventArgs) Handles RefreshTmr.Tick
        ' Stopped while RefreshData runs, so message boxes shown inside it can't trigger
        ' re-entrant ticks; once complete, it is not restarted.
        RefreshTmr.Stop()

        If IsComplete Then Return

        RefreshData()

        RefreshTmr.Start()
    End Sub
#End Region
End Class
End Namespace
