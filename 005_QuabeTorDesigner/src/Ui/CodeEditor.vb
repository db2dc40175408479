Namespace Ui
''' <summary>
''' The code and text editor of the designer (VB.NET code, XML and CSV text): a plain text box
''' in a fixed-width font that colours the keywords of the syntax it was initialized with. A
''' syntax file lists one keyword a line; lines starting with ' are comments.
''' </summary>
Friend Class CodeEditor
    Inherits BaseControl

    Friend WithEvents CodeRtb As RichTextBox

    Private Property Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        MyBase.New()

        Me.CodeRtb = New RichTextBox With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.None, .WordWrap = False, .AcceptsTab = True, .DetectUrls = False, .AllowDrop = True, .Font = New Font(FontFamily.GenericMonospace, 10.0F)}
        Me.Controls.Add(Me.CodeRtb)
    End Sub

    Friend Property Content As String
        Get
            Return Me.CodeRtb.Text
        End Get
        Set(value As String)
            Me.CodeRtb.Text = If(value, String.Empty)
            Me.HighlightKeywords()
        End Set
    End Property

    Friend Property FontSize As Single
        Get
            Return Me.CodeRtb.Font.Size
        End Get
        Set(value As Single)
            If value > 0 AndAlso value <> Me.CodeRtb.Font.Size Then
                Me.CodeRtb.Font = New Font(Me.CodeRtb.Font.FontFamily, value)
                Me.HighlightKeywords()
            End If
        End Set
    End Property

    Friend Property IsReadOnly As Boolean
        Get
            Return Me.CodeRtb.ReadOnly
        End Get
        Set(value As Boolean)
            Me.CodeRtb.ReadOnly = value
        End Set
    End Property

    Friend Sub InitializeVbNet()
        Me.LoadSyntax(My.Resources.File_Syntax_VisualBasicNet_syn)
    End Sub

    Friend Sub InitializeXml()
        Me.LoadSyntax(My.Resources.File_Syntax_Xml_syn)
    End Sub

    ''' <summary>
    ''' Replaces the selection with pCode; the caret ends pCaretOffset characters before its end.
    ''' </summary>
    Friend Sub Insert(ByVal pCode As String, Optional ByVal pCaretOffset As Integer = 0)
        Dim lStart As Integer = Me.CodeRtb.SelectionStart

        Me.CodeRtb.SelectedText = pCode
        Me.CodeRtb.SelectionStart = Math.Max(lStart, lStart + pCode.Length - pCaretOffset)
        Me.CodeRtb.SelectionLength = 0
    End Sub

    Private Sub CodeRtb_DragOver(sender As Object, e As DragEventArgs) Handles CodeRtb.DragEnter, CodeRtb.DragOver
        e.Effect = If(e.Data.GetDataPresent(DataFormats.Text), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    ''' <summary>
    ''' Inserts dropped text (an element's placeholder from the content tree) at the caret.
    ''' </summary>
    Private Sub CodeRtb_DragDrop(sender As Object, e As DragEventArgs) Handles CodeRtb.DragDrop
        Me.Insert(CStr(e.Data.GetData(DataFormats.Text)))
    End Sub

    Private Sub LoadSyntax(ByVal pSyntax As String)
        Me.Keywords.Clear()
        For Each lLine As String In pSyntax.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If Not lLine.TrimStart().StartsWith("'") Then Me.Keywords.Add(lLine.Trim())
        Next lLine
        Me.HighlightKeywords()
    End Sub

    Private Sub HighlightKeywords()
        Dim lText As String = Me.CodeRtb.Text
        Dim lSelectionStart As Integer = Me.CodeRtb.SelectionStart

        If Me.Keywords.Count = 0 OrElse lText.Length = 0 Then Exit Sub

        Me.CodeRtb.SelectAll()
        Me.CodeRtb.SelectionColor = Me.CodeRtb.ForeColor
        For Each lMatch As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(lText, "[\w#]+")
            If Me.Keywords.Contains(lMatch.Value) Then
                Me.CodeRtb.Select(lMatch.Index, lMatch.Length)
                Me.CodeRtb.SelectionColor = Color.Blue
            End If
        Next lMatch
        Me.CodeRtb.Select(lSelectionStart, 0)
    End Sub

End Class
End Namespace
