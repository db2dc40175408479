Namespace Ui
''' <summary>
''' Base of the designer's controls: takes its DpiContext from the BaseForm it stands on.
''' </summary>
Friend Class BaseControl
    Inherits UserControl

    Friend Event DpiContextChanged()

    ''' <summary>
    ''' The DpiContext of the form that holds the control, else of the main form; Nothing before
    ''' either exists.
    ''' </summary>
    Friend ReadOnly Property DpiContext As DpiContext
        Get
            Dim lForm As BaseForm = TryCast(Me.FindForm(), BaseForm)
            If lForm Is Nothing Then lForm = Runtime.RuntimeContext.MainForm
            If lForm Is Nothing Then Return Nothing
            Return lForm.DpiContext
        End Get
    End Property

    Private ReadOnly Property ToolTips As New ToolTip

    ''' <summary>
    ''' Shows the localized text as the control's tooltip.
    ''' </summary>
    Protected Sub AssignToolTip(ByVal pControl As Control, ByVal pText As String)
        Me.ToolTips.SetToolTip(pControl, Runtime.RuntimeContext.Localize(pText))
    End Sub

    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)
        RaiseEvent DpiContextChanged()
    End Sub

End Class
End Namespace
