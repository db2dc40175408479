' A designer input control that holds a reference to a datasource field, opens a browse dialog to
' pick one and draws the choice as the datasource name in bold followed by the field name. The
' value is kept in the control's Tag, and each assignment repaints the canvas and raises
' ValueChanged. PerformLayouting places the background panel, browse label and canvas from the
' client size and DPI scale.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data

Namespace Ui
Friend Class DatasourceFieldField
    Inherits BaseControl

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    Friend Delegate Sub ValueChangedEventHandler(pValue As DatasourceFieldReferenceStructure)

    Friend Event ValueChanged As ValueChangedEventHandler

    Friend Property Value() As DatasourceFieldReferenceStructure
        Get
            ' Nothing means no field is chosen, and the paint handler then draws nothing.
            Return Me.Tag
        End Get
        Set(ByVal value As DatasourceFieldReferenceStructure)
            Me.Tag = value
            Me.ValueCvs.Refresh()
            ' Raised on every assignment, even when the new value equals the old one or is
            ' Nothing.
            RaiseEvent ValueChanged(value)
        End Set
    End Property

    ''' <summary>
    ''' Handed to the browse dialog on each click, and defaults to an empty array.
    ''' </summary>
    Friend Property RequiredFeatures As DatasourceFeature() = {}

    Friend Sub PerformLayouting()
        With Me.BackgroundPnl
            .Left = Me.DpiContext.Scale(1.0F)
            .Top = Me.DpiContext.Scale(1.0F)
            ' The panel is inset by one scaled unit on each side; at 100% scale, a 200-pixel
            ' client width gives a 198-pixel panel.
            .Width = Me.ClientRectangle.Width - 2 * .Left
            .Height = Me.ClientRectangle.Height - 2 * .Top
        End With

        With Me.EditLbl
            .Image = DpiContext.Scale(My.Resources.Image_Browse_CCC)
            .Width = DpiContext.Scale(16)
            .Height = BackgroundPnl.Height - 2
            ' Keeps the label flush right with a 1-pixel margin; for a 198-pixel panel and a
            ' 16-pixel label, Left is 181.
            .Left = BackgroundPnl.Width - .Width - 1
            .Top = 1
        End With

        With ValueCvs
            .Top = 0
            .Left = DpiContext.Scale(5)
            ' Leaves the same padding before the label as on the left; at Left 5 and a label at
            ' 181, the width is 171.
            .Width = EditLbl.Left - 2 * .Left
            .Height = BackgroundPnl.Height
        End With
    End Sub

    Private Sub EditLbl_MouseEnter(sender As Object, e As EventArgs) Handles EditLbl.MouseEnter
        EditLbl.BackColor = (New System.Windows.Forms.ProfessionalColorTable).ButtonCheckedHighlight
    End Sub

    Private Sub EditLbl_MouseLeave(sender As Object, e As EventArgs) Handles EditLbl.MouseLeave
        EditLbl.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    Private Sub EditLbl_Click(sender As Object, e As EventArgs) Handles EditLbl.Click
        Using pForm = New BrowseDatasourceFieldForm
            pForm.RequiredFeatures = Me.RequiredFeatures
            If pForm.ShowDialog() = DialogResult.OK Then
                ' Goes through the property so the repaint and ValueChanged both happen; a
                ' cancelled dialog leaves the value as it was.
                Me.Value = pForm.Value
            End If
        End Using
    End Sub

    Private Sub ValueCvs_Paint(sender As Object, e As PaintEventArgs) Handles ValueCvs.Paint
        Dim pDatasource As DatasourceStructure = Nothing
        If Me.Value IsNot Nothing Then
            ' The lock is held only for the lookup and released before drawing; an unknown
            ' datasource id renders as an empty bold name.
            Using DataContext.CreateLock
                pDatasource = DataContext.GetDatasource(Me.Value.DatasourceId)
            End Using

            Designer.Rendering.GdiPlus.GdiPlusRenderer.RenderText(e.Graphics, New Rectangle(0, 0,
                                                               ValueCvs.ClientRectangle.Width, ValueCvs.ClientRectangle.Height),
                                                               Designer.Rendering.GdiPlus.GdiPlusText.Parse("<b>" & If(pDatasource Is Nothing, String.Empty, pDatasource.Name) & ":</b> " & Value.FieldName),
                                                               FontManager.GetNormalUiFont(9.75R, Nothing), Color.Black, Nothing, 1, False)
        End If
    End Sub

End Class
End Namespace
