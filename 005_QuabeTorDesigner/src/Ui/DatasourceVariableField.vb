' A compact input control that shows a datasource variable reference as a bold datasource name
' followed by the variable name, with a browse button at its right edge. The reference lives in
' the control's Tag; setting Value repaints the canvas, whose paint handler looks up the
' datasource name under a DataContext lock. Clicking the button opens BrowseDatasourceVariableForm
' and takes its value only on OK. The owner calls PerformLayouting after sizing to place the
' panel, button and canvas.
Imports System.Drawing.Drawing2D
Imports QuabeTor.Designer.Rendering.GdiPlus
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data

Namespace Ui
Friend Class DatasourceVariableField
    Inherits BaseControl

#Region "Public Properties"

    ''' <summary>
    ''' Backed by Tag, not a field, so an unset Tag reads as Nothing and the canvas then draws
    ''' nothing.
    ''' </summary>
    Friend Property Value As DatasourceVariableReferenceStructure
        Get
            Return CType(Me.Tag, DatasourceVariableReferenceStructure)
        End Get
        Set(value As DatasourceVariableReferenceStructure)
            Me.Tag = value
            ' Repaint at once because the paint handler reads Value to build the text.
            Me.ValueCvs.Refresh()
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' If Scale returns its argument, a 200x27 client gives a 198x25 panel at (1,1), a button 16
    ''' wide and 23 high at left 181, and a canvas at left 5 that is 171 wide.
    ''' </summary>
    Friend Sub PerformLayouting()
        With Me.BackgroundPnl
            .Left = Me.DpiContext.Scale(1)
            .Top = Me.DpiContext.Scale(1)
            .Width = Me.ClientRectangle.Width - 2 * .Left
            .Height = Me.ClientRectangle.Height - 2 * .Top
        End With

        With Me.EditLbl
            .Image = Me.DpiContext.Scale(My.Resources.Image_Browse_CCC)
            .Width = Me.DpiContext.Scale(16)
            .Height = Me.BackgroundPnl.Height - 2
            .Left = Me.BackgroundPnl.Width - .Width - 1
            .Top = 1
        End With

        With Me.ValueCvs
            .Top = 0
            .Left = Me.DpiContext.Scale(5)
            ' Subtracting twice the left inset leaves the same gap before the button as before the
            ' text.
            .Width = Me.EditLbl.Left - 2 * .Left
            .Height = Me.BackgroundPnl.Height
        End With
    End Sub

#End Region

#Region "Non-Public Methods"

    Private Sub EditLbl_MouseEnter(sender As Object, e As EventArgs) Handles EditLbl.MouseEnter
        Me.EditLbl.BackColor = New ProfessionalColorTable().ButtonCheckedHighlight
    End Sub

    Private Sub EditLbl_MouseLeave(sender As Object, e As EventArgs) Handles EditLbl.MouseLeave
        Me.EditLbl.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    Private Sub EditLbl_Click(sender As Object, e As EventArgs) Handles EditLbl.Click
        Dim variable As New BrowseDatasourceVariableForm

        If variable.ShowDialog = DialogResult.OK Then
            Me.Value = variable.Value
        End If
    End Sub

    Private Sub ValueCvs_Paint(sender As Object, e As PaintEventArgs) Handles ValueCvs.Paint
        Dim vDatasource As DatasourceStructure = Nothing

        If Me.Value IsNot Nothing Then
            ' The lock covers only the lookup; rendering runs after it is released.
            Using DataContext.CreateLock()
                vDatasource = DataContext.GetDatasource(Me.Value.DatasourceId)
            End Using

            ' An unknown datasource id leaves the bold part empty, so only ": variable" is shown;
            ' the string is markup that GdiPlusText parses for the bold tags.
            GdiPlusRenderer.RenderText(e.Graphics, New Rectangle(0, 0, Me.ValueCvs.ClientRectangle.Width, Me.ValueCvs.ClientRectangle.Height), GdiPlusText.Parse("<b>" & If(vDatasource Is Nothing, String.Empty, vDatasource.Name) & ":</b> " & Me.Value.VariableName), FontManager.GetNormalUiFont(9.75F, FontStyle.Regular), Color.Black, HorizontalContentAlignment.Left, VerticalContentAlignment.Middle, False)
        End If
    End Sub

#End Region

#Region "Non-Public Constructors"

    ''' <remarks>
    ''' Perform configuration after component initialization, that could not be achieved using Visual Studio designer.
    ''' </remarks>
    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()
    End Sub

#End Region
End Class
End Namespace
