' A property-grid field that edits an expression as plain text. Value converts between the text
' box and an ExpressionStructure, with empty text standing for Nothing. The edit label opens an
' ExpressionEditorForm for the current ExpressionType and writes an accepted result back into the
' text box. Any change to the text, whether typed or set through Value, raises
' RaiseValueCommitted.
Imports QuabeTor.Interop

Namespace Ui
Friend Class ExpressionPropertyGridEditor
    Public Property Value() As ExpressionStructure
        Get
            ' Empty text and Nothing map to each other, so the getter and setter round-trip a
            ' missing expression.
            If TextFld.Text = String.Empty Then
                Return Nothing
            End If

            Return New ExpressionStructure(TextFld.Text)
        End Get
        Set(ByVal value As ExpressionStructure)
            If value Is Nothing Then
                TextFld.Text = String.Empty
            Else
                ' Changing the text here fires TextFld_TextChanged, which commits the value as
                ' well.
                TextFld.Text = value.Code
            End If
        End Set
    End Property

    Private _ExpressionType As Data.ExpressionType = Data.ExpressionType.DefaultDynamic
    <System.ComponentModel.Browsable(True)> _
    Public Property ExpressionType() As Data.ExpressionType
        Get
            Return _ExpressionType
        End Get
        Set(ByVal value As Data.ExpressionType)
            _ExpressionType = value
        End Set
    End Property

    '/// <summary>Initializes a new instance of the <see cref="ExpressionPropertyGridEditor"/> class.</summary>
    Public Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub
    Friend Overrides Sub ApplyLayout()
        Call MyBase.ApplyLayout()

        With EditLbl
            .Font = DpiContext.Scale(New Font("Segoe UI", 6.0!, FontStyle.Regular))
            .Width = DpiContext.Scale(16.4!)
            .Height = DpiContext.Scale(21.0!)
            ' Centers the label vertically in the panel. For example, a panel at Top 4 with Height
            ' 30 and a label of Height 21 gives 4 + 15 − 10.5 = 8.5, which Convert.ToInt32 rounds
            ' to 8.
            .Top = Convert.ToInt32(FieldContainerPnl.Top + ((FieldContainerPnl.Height / 2D) - (.Height / 2D)))
            ' The panel's Top is reused as the inset from its right edge, plus 1.
            .Left = FieldContainerPnl.Right - .Width - 1 - FieldContainerPnl.Top
            .Image = DpiContext.Scale(My.Resources.Image_Browse_CCC)
        End With

        With TextFld
            .Font = DpiContext.Scale(New Font("Segoe UI", 9.0!, FontStyle.Regular))
            ' This offset is relative to the panel's height only. It is reused as both the left
            ' inset and the side margin.
            .Top = Convert.ToInt32((FieldContainerPnl.Height / 2D) - (TextFld.Height / 2D))
            .Left = FieldContainerPnl.Left + .Top
            ' Depends on EditLbl.Width set above. For example, a panel width of 200, a label of 16
            ' and a Top of 5 give 200 − 16 − 10 = 174.
            .Width = FieldContainerPnl.Width - EditLbl.Width - (2 * .Top)
        End With
    End Sub
    Private Sub EditLbl_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditLbl.MouseEnter
        EditLbl.BackColor = (New ProfessionalColorTable).ButtonCheckedHighlight
    End Sub
    Private Sub EditLbl_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditLbl.MouseLeave
        EditLbl.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub
    Private Sub EditLbl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditLbl.Click
        ' The dialog is built for the current ExpressionType and starts from the current Value.
        Dim pExpressionEditor As New ExpressionEditorForm(ExpressionType)
        pExpressionEditor.Expression = Value

        ' Only OK writes the edited expression back, so cancelling leaves the text untouched.
        If pExpressionEditor.ShowDialog = Windows.Forms.DialogResult.OK Then
            Value = pExpressionEditor.Expression
        End If
        ' A form shown with ShowDialog is not disposed when it closes, so it is released here.
        pExpressionEditor.Dispose()
        pExpressionEditor = Nothing
    End Sub
    Private Sub TextFld_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextFld.TextChanged
        Call RaiseValueCommitted()
    End Sub
End Class
End Namespace
