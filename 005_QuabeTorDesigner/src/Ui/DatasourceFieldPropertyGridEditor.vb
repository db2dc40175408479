' A property-grid editor that holds a datasource field reference, shows it as "datasource name:
' field name" in a text box, and lets the user pick another field through a browse dialog opened
' by a label button. Assigning Value rewrites the text, and that text change is what raises the
' commit.
Imports QuabeTor.Interop

Namespace Ui
Friend Class DatasourceFieldPropertyGridEditor

    ''' <summary>
    ''' The reference lives only in EditLbl.Tag; the text box just shows text derived from it.
    ''' </summary>
    Public Property Value As DatasourceFieldReferenceStructure
        Get
            Return CType(EditLbl.Tag, DatasourceFieldReferenceStructure)
        End Get
        Set(value As DatasourceFieldReferenceStructure)
            ' Tag is written before the text so that a commit handler reading Value already gets
            ' the new reference.
            EditLbl.Tag = value
            Using Data.DataContext.CreateLock()
                ' The lock is held while the datasource name is looked up; Nothing, or a missing
                ' datasource, shows an empty box.
                TextFld.Text = If(value Is Nothing OrElse Data.DataContext.GetDatasource(value.DatasourceId) Is Nothing, String.Empty, Data.DataContext.GetDatasource(value.DatasourceId).Name & ": " & value.FieldName)
            End Using
        End Set
    End Property

    Friend Overrides Sub ApplyLayout()

        MyBase.ApplyLayout()

        With EditLbl
            .Font = Me.DpiContext.Scale(FontManager.GetNormalUiFont(6, FontStyle.Regular))
            .Width = Me.DpiContext.Scale(16.4F)
            .Height = Me.DpiContext.Scale(21.0F)
            ' Centres the label on the container, e.g. container height 30 and label height 21 put
            ' it 4.5 below the container top.
            .Top = FieldContainerPnl.Top + FieldContainerPnl.Height / 2 - .Height / 2
            .Left = FieldContainerPnl.Right - .Width - 1 - FieldContainerPnl.Top
            .Image = Me.DpiContext.Scale(My.Resources.Image_Browse_CCC)
        End With

        With TextFld
            .Font = Me.DpiContext.Scale(FontManager.GetNormalUiFont(9, FontStyle.Regular))
            .Top = FieldContainerPnl.Height / 2 - TextFld.Height / 2
            .Left = FieldContainerPnl.Left + .Top
            ' The vertical gap doubles as left and right margin, e.g. width 200, label 16 and gap
            ' 5 leave 174.
            .Width = FieldContainerPnl.Width - EditLbl.Width - 2 * .Top
        End With

    End Sub

    Private Sub EditLbl_MouseEnter(sender As Object, e As EventArgs) Handles EditLbl.MouseEnter
        EditLbl.BackColor = New ProfessionalColorTable().ButtonCheckedHighlight
    End Sub

    Private Sub EditLbl_MouseLeave(sender As Object, e As EventArgs) Handles EditLbl.MouseLeave
        EditLbl.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    Private Sub EditLbl_Click(sender As Object, e As EventArgs) Handles EditLbl.Click
        Using BrowseForm As New BrowseDatasourceFieldForm()

            ' Only OK replaces the value; cancelling keeps the current reference.
            If (BrowseForm.ShowDialog() = DialogResult.OK) Then
                Value = BrowseForm.Value
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Every text change commits, including those caused by the Value setter.
    ''' </summary>
    Private Sub TextFld_TextChanged(sender As Object, e As EventArgs) Handles TextFld.TextChanged
        RaiseValueCommitted()
    End Sub

End Class
End Namespace
