' Lets the user edit a report template's stored bytes as CSV text. LoadContent decodes
' Template.Content as UTF-8 into CsvEdt, and SaveContent encodes the editor text back; both run
' under a DataContext lock. HasUnsavedChanges compares the editor text with a fresh decode of the
' stored bytes.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Interop

Namespace Ui
Partial Friend Class CsvTemplateContentEditor
    Inherits ContentEditor

    Private ReadOnly Property Template As ReportTemplateStructure
        Get
            Return CType(Me.Content, ReportTemplateStructure)
        End Get
    End Property

    Friend Overrides Sub PerformLayouting()
        Call MyBase.PerformLayouting()

        'CSV
        With Me.CsvEdt
            ' Starting one pixel above the separator's bottom lets the editor overlap that edge,
            ' so no double line shows; the editor then fills the rest of the client area.
            .Top = Me.SeparatorPnl.Bottom - 1
            .Left = 0
            .Width = Me.ClientRectangle.Width
            .Height = Me.ClientRectangle.Height - .Top
            .FontSize = Me.DpiContext.Scale(12.0F)
        End With
    End Sub

    Protected Overrides Function HasUnsavedChanges() As Boolean
        ' Any difference from the stored bytes, including the line-ending or whitespace text
        ' CsvEdt returns, counts as unsaved.
        If (Me.CsvEdt.Content = System.Text.Encoding.UTF8.GetString(Me.Template.Content)) Then
            Return False
        End If

        Return True
    End Function

    Friend Overrides Function SaveContent() As Boolean
        Using lock = DataContext.CreateLock
            Me.Template.Content = System.Text.Encoding.UTF8.GetBytes(Me.CsvEdt.Content)

            Return True
        End Using
    End Function

    Protected Overrides Function LoadContent() As Boolean
        Using lock = DataContext.CreateLock
            Me.CsvEdt.Content = System.Text.Encoding.UTF8.GetString(Me.Template.Content)
        End Using

        Return True
    End Function

End Class
End Namespace
