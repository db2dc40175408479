Imports QuabeTor.Designer.Runtime

Namespace Ui
''' <summary>
''' Base of the editors that ContentEditorHost opens in its tabs: a toolstrip with a close
''' button, a separator below it, and the content the editor loads and saves.
''' </summary>
Friend Class ContentEditor
    Inherits BaseControl

    Friend Event RequiresShutdown(ByVal pEditor As ContentEditor, ByVal pContent As Object)

    Friend WithEvents MainTsp As ToolStrip
    Friend WithEvents MainTsp_CloseItm As ToolStripButton
    Friend WithEvents SeparatorPnl As Panel

    Protected ReadOnly Property Content As Object

    Public Sub New()
        MyBase.New()

        Me.MainTsp = New ToolStrip() With {.GripStyle = ToolStripGripStyle.Hidden, .Dock = DockStyle.None}
        Me.MainTsp_CloseItm = New ToolStripButton(My.Resources.Image_Cancel_016) With {.Alignment = ToolStripItemAlignment.Right}
        Me.MainTsp.Items.Add(Me.MainTsp_CloseItm)
        Me.SeparatorPnl = New Panel() With {.BackColor = SystemColors.ControlDark}
        Me.Controls.Add(Me.MainTsp)
        Me.Controls.Add(Me.SeparatorPnl)
    End Sub

    Friend Overridable Sub Initialize()
        Me.MainTsp_CloseItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.ContentEditor.MainTsp.CloseItm.Tooltip@]")
    End Sub

    Friend Overridable Sub PerformLayouting()
        Dim lDpiContext As DpiContext = Me.DpiContext
        If lDpiContext Is Nothing Then Exit Sub

        With Me.MainTsp
            .Top = 0
            .Left = 0
            .Width = Me.ClientRectangle.Width
            .Height = lDpiContext.Scale(30.0F)
            .ImageScalingSize = New Size(lDpiContext.Scale(16.0F), lDpiContext.Scale(16.0F))
        End With

        With Me.SeparatorPnl
            .Top = Me.MainTsp.Bottom
            .Left = 0
            .Width = Me.ClientRectangle.Width
            .Height = 1
        End With
    End Sub

    ''' <summary>
    ''' Adds a button to the editor's toolstrip, left of the close button.
    ''' </summary>
    Protected Sub AddButton(ByVal pItem As ToolStripItem)
        Me.MainTsp.Items.Insert(Me.MainTsp.Items.IndexOf(Me.MainTsp_CloseItm), pItem)
    End Sub

    ''' <summary>
    ''' Takes the content and loads it; False when the editor can't show it.
    ''' </summary>
    Friend Function SetContent(ByVal pContent As Object) As Boolean
        Me._Content = pContent
        Return Me.LoadContent()
    End Function

    Friend Overridable Sub Shutdown()
    End Sub

    Protected Overridable Function HasUnsavedChanges() As Boolean
        Return False
    End Function

    Protected Overridable Function LoadContent() As Boolean
        Return True
    End Function

    Friend Overridable Function SaveContent() As Boolean
        Return True
    End Function

    Private Sub MainTsp_CloseItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CloseItm.Click
        If Me.HasUnsavedChanges() Then
            Select Case MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.ContentEditor.UnsavedChanges.Question@]"), RuntimeContext.Localize("[@Designer.Ui.ContentEditor.UnsavedChanges.Title@]"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                Case DialogResult.Yes
                    If Not Me.SaveContent() Then Exit Sub
                Case DialogResult.Cancel
                    Exit Sub
            End Select
        End If

        RaiseEvent RequiresShutdown(Me, Me.Content)
    End Sub

End Class
End Namespace
