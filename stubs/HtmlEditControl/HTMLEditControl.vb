' Stand-in for the commercial HTML editor control that the designer's HTML template editor
' embeds (not to be had here). It holds the members the designer calls: a toolstrip with a
' button that switches between the design view and the code view, and one text area in which
' the body HTML is edited as text and which takes dropped text and HTML at the caret. Its settings
' are kept and have no further effect.
Namespace Zoople

    Public Class AfterChangeEditingViewsEventArgs
        Inherits EventArgs

        Public Sub New(ByVal pInCodeEditView As Boolean)
            Me.InCodeEditView = pInCodeEditView
        End Sub

        Public ReadOnly Property InCodeEditView As Boolean
    End Class

    Public Class HTMLCodeEditorSettings
        Public Property Enabled As Boolean = True
        Public Property Locked As Boolean = False
        Public Property WordWrap As Boolean = False
    End Class

    Public Class HTMLEditControl
        Inherits UserControl

        Public Event AfterChangeEditingViews As EventHandler(Of AfterChangeEditingViewsEventArgs)

        Private WithEvents ContainerPnl As New Panel With {.Dock = DockStyle.Fill}
        Private WithEvents MainTsp As New ToolStrip With {.GripStyle = ToolStripGripStyle.Hidden}
        Private WithEvents CodeViewItm As New ToolStripButton("HTML") With {.CheckOnClick = True}
        Private WithEvents EditTxt As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .AcceptsTab = True, .AllowDrop = True}

        Public Sub New()
            Me.MainTsp.Items.Add(Me.CodeViewItm)
            ' Controls(0) of the container is the toolstrip, Controls(1) the editing area.
            Me.ContainerPnl.Controls.Add(Me.MainTsp)
            Me.ContainerPnl.Controls.Add(Me.EditTxt)
            Me.Controls.Add(Me.ContainerPnl)
        End Sub

        Public ReadOnly Property CodeEditor As New HTMLCodeEditorSettings
        Public Property AcceptsReturn As Boolean = True
        Public Property AllowDragInternal As Boolean
        Public Property BaseURL As String
        Public Property CleanMSWordHTMLOnPaste As Boolean
        Public Property CSSText As String
        Public Property EnableInlineSpelling As Boolean
        Public Property FontsList As String()
        Public Property HiddenButtons As String()
        Public Property ImageStorageLocation As String
        Public Property LanguageFile As String
        Public Property LicenceActivationKey As String
        Public Property LicenceKey As String
        Public Property LicenceKeyInlineSpelling As String
        Public Property SpellingAutoCorrectionList As Collections.Hashtable
        Public Property ToolstripImageScalingSize As Size
        Public Property UseParagraphAsDefault As Boolean

        Public Property EditingDisabled As Boolean
            Get
                Return Me.EditTxt.ReadOnly
            End Get
            Set(value As Boolean)
                Me.EditTxt.ReadOnly = value
            End Set
        End Property

        ''' <summary>
        ''' The HTML of the document's body.
        ''' </summary>
        Public Property DocumentHTML As String
            Get
                Return Me.EditTxt.Text
            End Get
            Set(value As String)
                Me.EditTxt.Text = If(value, String.Empty)
            End Set
        End Property

        Public Property InCodeView As Boolean
            Get
                Return Me.CodeViewItm.Checked
            End Get
            Set(value As Boolean)
                Me.CodeViewItm.Checked = value
            End Set
        End Property

        Private Sub CodeViewItm_CheckedChanged(sender As Object, e As EventArgs) Handles CodeViewItm.CheckedChanged
            RaiseEvent AfterChangeEditingViews(Me, New AfterChangeEditingViewsEventArgs(Me.CodeViewItm.Checked))
        End Sub

        Private Sub EditTxt_DragOver(sender As Object, e As DragEventArgs) Handles EditTxt.DragEnter, EditTxt.DragOver
            e.Effect = If(e.Data.GetDataPresent(DataFormats.Html) OrElse e.Data.GetDataPresent(DataFormats.Text), DragDropEffects.Copy, DragDropEffects.None)
        End Sub

        ''' <summary>
        ''' Inserts dropped HTML (the fragment of the clipboard's HTML format, which StartFragment
        ''' and EndFragment point at in UTF-8 bytes) or else dropped text at the caret, and leaves
        ''' the caret after it.
        ''' </summary>
        Private Sub EditTxt_DragDrop(sender As Object, e As DragEventArgs) Handles EditTxt.DragDrop
            Dim lText As String = TryCast(e.Data.GetData(DataFormats.Html), String)
            If lText Is Nothing Then
                lText = CStr(e.Data.GetData(DataFormats.Text))
            Else
                Dim lStart As Integer = Integer.Parse(System.Text.RegularExpressions.Regex.Match(lText, "StartFragment:(\d+)").Groups(1).Value)
                Dim lEnd As Integer = Integer.Parse(System.Text.RegularExpressions.Regex.Match(lText, "EndFragment:(\d+)").Groups(1).Value)
                lText = System.Text.Encoding.UTF8.GetString(System.Text.Encoding.UTF8.GetBytes(lText), lStart, lEnd - lStart)
            End If
            Dim lCaret As Integer = Me.EditTxt.SelectionStart
            Me.EditTxt.SelectedText = lText
            Me.EditTxt.SelectionStart = lCaret + lText.Length
        End Sub

        Private Sub ContainerPnl_Resize(sender As Object, e As EventArgs) Handles ContainerPnl.Resize
            Me.MainTsp.SetBounds(0, 0, Me.ContainerPnl.ClientSize.Width, Me.MainTsp.Height)
            Me.EditTxt.SetBounds(0, Me.MainTsp.Height, Me.ContainerPnl.ClientSize.Width, Math.Max(0, Me.ContainerPnl.ClientSize.Height - Me.MainTsp.Height))
        End Sub

    End Class

End Namespace
