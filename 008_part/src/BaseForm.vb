Imports System.Threading

''' <summary>
''' A page of the setup wizard. SetupForm shows one page at a time, asks it which buttons to show
''' and moves to the page whose menu tile the page names when it completes.
''' </summary>
Friend Class BaseForm
    Inherits UserControl

    Friend Event Completed(ByVal nextTile As HoverLabelPanel)

    ''' <summary>
    ''' Ends the page; the wizard goes on with the page of the tile.
    ''' </summary>
    Protected Sub RaiseCompleted(ByVal nextTile As HoverLabelPanel)
        RaiseEvent Completed(nextTile)
    End Sub

    ''' <summary>
    ''' Runs the work on its own thread and keeps the window painting until it ends.
    ''' </summary>
    Protected Sub RunWithMessagePump(ByVal work As Action)
        ThreadHelper.RunThreadAndPump(New Thread(Sub() work()))
    End Sub

    ''' <summary>
    ''' Shows the settings when the page opens.
    ''' </summary>
    Friend Overridable Sub LoadSettings()
    End Sub

    ''' <summary>
    ''' The Save button: stores the page's settings.
    ''' </summary>
    Friend Overridable Sub SaveSettings()
    End Sub

    ''' <summary>
    ''' The Next button: goes on without storing.
    ''' </summary>
    Friend Overridable Sub SkipSettings()
    End Sub

    ''' <summary>
    ''' The Back button.
    ''' </summary>
    Friend Overridable Sub GoBack()
    End Sub

    Friend Overridable Function ShowsBackButton() As Boolean
        Return False
    End Function

    Friend Overridable Function CanGoBack() As Boolean
        Return True
    End Function

    Friend Overridable Function btnBackAllowed() As Boolean
        Return True
    End Function

    Friend Overridable Function CanNext() As Boolean
        Return False
    End Function

    Friend Overridable Function btnNextAllowed() As Boolean
        Return True
    End Function

    Friend Overridable Function ShowsSaveButton() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Whether the installation folder is checked before the page saves.
    ''' </summary>
    Friend Overridable Function MustCheckSetupProperties() As Boolean
        Return True
    End Function

    Friend Overridable Function GetFormTitle() As String
        Return String.Empty
    End Function
End Class
