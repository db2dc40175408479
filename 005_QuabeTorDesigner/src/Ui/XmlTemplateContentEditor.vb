' Shows a report template's content as editable XML text. LoadContent decodes the stored bytes as
' UTF-8 into the editor, and SaveContent encodes the editor text back. Both run inside a
' data-context lock. HasUnsavedChanges compares the editor text with the decoded stored bytes.
Imports System.Text.Encoding
Imports QuabeTor.Designer.Data

Namespace Ui
Friend Class XmlTemplateContentEditor
    Inherits ContentEditor

    Private ReadOnly Property Template As QuabeTor.Interop.ReportTemplateStructure
        Get
            Return DirectCast(Me.Content, QuabeTor.Interop.ReportTemplateStructure)
        End Get
    End Property

    Friend Overrides Sub Initialize()
        Me.XmlEdt.InitializeXml()
    End Sub

    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        With Me.XmlEdt
            ' Starts one pixel above the separator's bottom, so the editor covers the separator's
            ' last row.
            .Top = Me.SeparatorPnl.Bottom - 1
            .Left = 0
            .Width = Me.ClientRectangle.Width
            .Height = Me.ClientRectangle.Height - .Top
            .FontSize = Me.DpiContext.Scale(12)
        End With
    End Sub

    Protected Overrides Function HasUnsavedChanges() As Boolean
        ' The comparison is done on text, so any editor content that differs from the decoded
        ' stored bytes counts as unsaved.
        Return (Me.XmlEdt.Content <> UTF8.GetString(Me.Template.Content))
    End Function

    Friend Overrides Function SaveContent() As Boolean
        Using DataContext.CreateLock()
            Me.Template.Content = UTF8.GetBytes(Me.XmlEdt.Content)
            Return True
        End Using
    End Function

    Protected Overrides Function LoadContent() As Boolean
        Using DataContext.CreateLock()
            Me.XmlEdt.Content = UTF8.GetString(Me.Template.Content)
        End Using
        Return True
    End Function
End Class
End Namespace
