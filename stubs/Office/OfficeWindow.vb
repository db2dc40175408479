' Stand-in for Microsoft Office (a Windows host that is not to be had here): the window of an
' Office application, a plain form that lists what the open file holds. The designer embeds it
' as it embeds Office's own window.
Namespace Office

    Public Class OfficeWindow
        Inherits Form

        Private ReadOnly ApplicationName As String
        Private ReadOnly ContentLst As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}

        Friend Sub New(ByVal pApplicationName As String)
            Me.ApplicationName = pApplicationName
            Me.Text = pApplicationName
            ' Room for the frame of Office's window (title bar, ribbon), which a host that embeds
            ' the window hides.
            Me.Padding = New Padding(8, 50, 8, 8)
            Me.Controls.Add(Me.ContentLst)
        End Sub

        ''' <summary>
        ''' Shows a file: its name in the title, as Office does, and its parts in the list.
        ''' </summary>
        Friend Sub ShowFile(ByVal pFilePath As String, ByVal pLines As IEnumerable(Of String))
            Me.Text = Path.GetFileName(pFilePath) & " - " & Me.ApplicationName
            Me.ContentLst.Items.Clear()
            Me.ContentLst.Items.AddRange(pLines.Cast(Of Object)().ToArray())
        End Sub

    End Class

End Namespace
