' Embeds an Excel document window inside this control. OpenContent builds the content object from
' the bytes and file type, reparents its window into the control, positions it and starts the base
' class's timer-driven activation handling. CloseContent stops that handling before closing and
' dropping the content. Only one content can be held at a time, and a second OpenContent throws
' until CloseContent has cleared it.
Imports QuabeTor.Designer.Interop.MsExcel
Imports QuabeTor.Interop

Namespace Ui
<System.ComponentModel.ToolboxItem(true)> _
Partial Friend Class MsExcelEditor
    Inherits MsOfficeEditor


    Public Sub New()
        MyBase.New

        Me.Content = Nothing
        InitializeComponent
    End Sub

    '-----------------
    ' Content-Handling
    '-----------------

    Private Property Content As MsExcelContent
    Friend overrides Function OpenContent(pContent As Byte(), pFileType As FileType) As Boolean
        ' The guard relies on Content being Nothing, which the constructor and CloseContent both
        ' ensure.
        If Me.Content IsNot Nothing Then Throw New Exception("This editor already contains content.")

        Me.Content = New MsExcelContent(pContent, pFileType)
       
        ' The window must be a child of this control before it is positioned, because SetPosition
        ' uses client coordinates.
        Me.Content.Window.SetParent(Me)
        Me.UpdateContentPosition
        Me.EnableRegularUiUpdates(Me.Content.Window)

        Return True
    End Function

    Friend overrides Function GetContent() As Byte()
        Return Me.Content.GetBytes
    End Function

    Friend overrides Sub CloseContent()
        ' The timer is stopped first so that no tick queries the Office window while it is being
        ' closed.
        Me.DisableRegularUiUpdates
        Me.Content.Close
        Me.Content = Nothing
    End Sub

    Friend overrides Function HasUnsavedChanges() As Boolean
        If Me.Content Is Nothing Then
            Return False
        Else
            Return Me.Content.HasUnsavedChanges
        End If
    End Function

    '--------------------------
    ' Positionen aktualisieren
    '--------------------------

    Protected overrides Sub UpdateContentPosition
        If Me.Content IsNot Nothing Then
            ' The left is -8, the top is -50, the width is +16 and the height is +58 scaled
            ' pixels. This leaves the window's outer 8 px on the left, right and bottom, and its
            ' top 50 px, outside the client area.
            Me.Content.Window.SetPosition(Me.DpiContext.Scale(-8), Me.DpiContext.Scale(-50), Me.ClientRectangle.Width + Me.DpiContext.Scale(16), Me.ClientRectangle.Height + Me.DpiContext.Scale(58))
        End If
    End Sub
End Class
End Namespace
