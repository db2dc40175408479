Namespace Ui
''' <summary>
''' A property grid row with a check box for a Boolean value.
''' </summary>
Friend Class CheckboxPropertyGridEditor
    Inherits InputFieldPropertyGridEditor

    Friend WithEvents ValueChk As CheckBox

    Public Sub New()
        MyBase.New()

        Me.ValueChk = New CheckBox With {.Text = String.Empty, .AutoSize = True, .BackColor = Color.White}
        Me.FieldContainerPnl.Controls.Add(Me.ValueChk)
    End Sub

    Public Property Value() As Boolean
        Get
            Return Me.ValueChk.Checked
        End Get
        Set(value As Boolean)
            ' An unchanged value raises no ValueCommitted.
            Me.ValueChk.Checked = value
        End Set
    End Property

    Friend Overrides Sub ApplyLayout()
        MyBase.ApplyLayout()

        If Me.CalculatedEffectiveVisibility = False Then
            Exit Sub
        End If

        With Me.ValueChk
            .Left = Me.DpiContext.Scale(5.0!)
            .Top = (Me.FieldContainerPnl.Height - .Height) \ 2
        End With
    End Sub

    Private Sub ValueChk_CheckedChanged(sender As Object, e As EventArgs) Handles ValueChk.CheckedChanged
        MyBase.RaiseValueCommitted()
    End Sub

End Class
End Namespace
