' Edits a report template's HTML, which is stored as UTF-8 bytes, through an editor that switches
' between a visual designer and a code view. The designer holds only the document body. `CodeFld`
' holds the full document, so each switch and each read merges the two: the body is taken from the
' full text for the designer, and the designer's body is patched back into the full text.
' `FullDocumentHtmlCode` is the single source for saving and for change detection. Loading and
' saving run inside a `DataContext` lock.
Imports System.ComponentModel
Imports System.Text
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Web

Namespace Ui
Friend Class HtmlTemplateContentEditor
    Inherits ContentEditor

#Region "[properties]"

    Private ReadOnly Property Template As ReportTemplateStructure
        Get
            Return CType(Me.Content, ReportTemplateStructure)
        End Get
    End Property

    ''' <summary>
    ''' Reading this property can change `CodeFld`. In code view it writes back the normalized text.
    ''' In design view it builds the result from the designer body and the surrounding markup held
    ''' in `CodeFld`.
    ''' </summary>
    Private ReadOnly Property FullDocumentHtmlCode As String
        Get
            If Me.HtmlEdt.InCodeView Then
                Me.CodeFld.Text = Me.NormalizeTemplate(Me.CodeFld.Text)
                Return Me.CodeFld.Text
            Else
                Return HtmlSupporter.PatchBody(Me.CodeFld.Text, Me.HtmlEdt.DocumentHTML)
            End If
        End Get
    End Property

#End Region


#Region "[methods]"

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Friend Overrides Sub PerformLayouting()
        Call MyBase.PerformLayouting()

        With Me.HtmlEdt
            .Top = Me.SeparatorPnl.Bottom
            .Left = 0
            .Width = Me.ClientRectangle.Width
            .Height = Me.ClientRectangle.Height - .Top
        End With

        With Me.CodePnl
            ' Places the code panel exactly over the editor's nested inner control, so the panel
            ' covers that control's area in code view.
            .Top = Me.HtmlEdt.Top + Me.HtmlEdt.Controls(0).Controls(1).Top
            .Left = Me.HtmlEdt.Left + Me.HtmlEdt.Controls(0).Controls(1).Left
            .Width = Me.HtmlEdt.Controls(0).Controls(1).Width
            .Height = Me.HtmlEdt.Controls(0).Controls(1).Height
        End With
    End Sub

    Protected Overrides Function HasUnsavedChanges() As Boolean
        ' Compares the merged current document with the stored bytes decoded as UTF-8. Any text
        ' difference, including whitespace, counts as unsaved.
        If Me.FullDocumentHtmlCode = Encoding.UTF8.GetString(Me.Template.Content) Then
            Return False
        Else
            Return True
        End If
    End Function

    Friend Overrides Function SaveContent() As Boolean

        Using DataContext.CreateLock
            ' Runs before encoding, because the conversion can rewrite both views and the saved
            ' text must include the converted image sources.
            Call Me.ConvertImagesToBase64EncodedImages()
            Me.Template.Content = Encoding.UTF8.GetBytes(Me.FullDocumentHtmlCode)
            Return True
        End Using
    End Function

    Protected Overrides Function LoadContent() As Boolean

        Using DataContext.CreateLock
            ' The text is normalized first, so `GetBody` has a body element to extract for the
            ' designer.
            Me.CodeFld.Text = Me.NormalizeTemplate(Encoding.UTF8.GetString(Me.Template.Content))
            Me.HtmlEdt.DocumentHTML = HtmlSupporter.GetBody(Me.CodeFld.Text)
        End Using
        Return True
    End Function

    Private Function NormalizeTemplate(pHtmlCode As String) As String
        Dim htmlCode As String = pHtmlCode

        ' Wraps body-less markup. For example, "<p>x</p>" becomes "<body><p>x</p></body>", while
        ' text that already has a body node is returned unchanged.
        If HtmlSupporter.GetBodyNode(htmlCode) Is Nothing Then
            htmlCode = "<body>" & htmlCode & "</body>"
        End If
        Return htmlCode
    End Function

    Private Sub ConvertImagesToBase64EncodedImages()
        Dim newHtmlCode As String = String.Empty
        Dim htmlTextWasChanged As Boolean = False

        newHtmlCode = HtmlSupporter.ConvertImageSourcesToBase64ImageSources(Me.FullDocumentHtmlCode, htmlTextWasChanged)

        ' Both views are refreshed only when the conversion reports a change. Otherwise they keep
        ' their current text.
        If htmlTextWasChanged Then
            Me.CodeFld.Text = Me.NormalizeTemplate(newHtmlCode)
            Me.HtmlEdt.DocumentHTML = HtmlSupporter.GetBody(newHtmlCode)
        End If
    End Sub

#End Region


#Region "[event handlers]"

    Private Sub HtmlEdt_AfterChangeEditingViews(sender As Object, e As Zoople.AfterChangeEditingViewsEventArgs) Handles HtmlEdt.AfterChangeEditingViews
        If e.InCodeEditView Then
            Call Me.PerformLayouting()
            ' Entering code view moves the designer's edits into the full document before the
            ' panel is shown.
            Me.CodeFld.Text = HtmlSupporter.PatchBody(Me.CodeFld.Text, Me.HtmlEdt.DocumentHTML)
            Me.CodePnl.Visible = True
        Else
            ' Leaving code view normalizes the full text and pushes its body back into the
            ' designer, so edits made in code view carry over.
            Me.CodeFld.Text = Me.NormalizeTemplate(Me.CodeFld.Text)
            Me.HtmlEdt.DocumentHTML = HtmlSupporter.GetBody(Me.CodeFld.Text)
            Me.CodePnl.Visible = False
        End If
    End Sub

#End Region

End Class
End Namespace
