' Edits a collection of datasource field references shown as a list with add and remove buttons
' beside it. Assigning Value rebuilds the list from the collection, and the add and remove
' handlers change that same collection in place before rebuilding the list again. PerformLayouting
' stacks the buttons at the right edge and sizes the bordered list to fill the width left over,
' scaling sizes for the current DPI.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Partial Friend Class DatasourceFieldsField
    Inherits BaseControl

    Private m_Value As InteropStructureCollection(Of DatasourceFieldReferenceStructure) = Nothing

    Friend Property Value As InteropStructureCollection(Of DatasourceFieldReferenceStructure)
        Get
            Return m_Value
        End Get
        Set(value As InteropStructureCollection(Of DatasourceFieldReferenceStructure))
            m_Value = value

            ' Every assignment rebuilds the list, and assigning Nothing leaves it empty.
            Call ReloadFields()
        End Set
    End Property

    Private _ExpressionType As ExpressionType = ExpressionType.DefaultDynamic

    <System.ComponentModel.Browsable(True)>
    Public Property ExpressionType As ExpressionType
        Get
            Return _ExpressionType
        End Get
        Set(value As ExpressionType)
            _ExpressionType = value
        End Set
    End Property


    Friend Sub PerformLayouting()
        With Me.AddFieldBtn
            .Width = Me.DpiContext.Scale(28)
            .Height = Me.DpiContext.Scale(26)
            .Top = -1
            ' Top of -1 and this Left push the button one pixel past the top and right edges; with
            ' a client width of 300 and a width of 28, Left is 273.
            .Left = Me.ClientRectangle.Width - .Width + 1
            .Image = Me.DpiContext.Scale(My.Resources.Image_Add_016)
        End With

        With Me.RemoveFieldBtn
            .Width = Me.AddFieldBtn.Width
            .Height = Me.AddFieldBtn.Height
            ' The remove button sits directly below the add button with a scaled 2-pixel gap.
            .Top = Me.AddFieldBtn.Bottom + Me.DpiContext.Scale(2)
            .Left = Me.AddFieldBtn.Left
            .Image = Me.DpiContext.Scale(My.Resources.Image_Remove_016)
        End With

        With Me.BorderPnl
            .Top = 0
            .Left = 0
            ' The panel stops 5 scaled pixels short of the buttons; with Left 273 at 100% scale
            ' its width is 268.
            .Width = Me.AddFieldBtn.Left - Me.DpiContext.Scale(5)
            .Height = Me.ClientRectangle.Height
            .Padding = New Padding(1)
        End With

        With Me.FieldsLst
            .Font = Me.DpiContext.Scale(FontManager.GetNormalUiFont(10, FontStyle.Regular))
        End With
    End Sub

    Private Sub ReloadFields()
        Dim listItem As ListItem = Nothing

        ' The lock is held for the whole rebuild while datasource names are read from DataContext.
        Using lock = DataContext.CreateLock

            With Me.FieldsLst.Items
                Call .Clear()

                If Me.Value Is Nothing Then
                    Return
                End If

                For Each reference In Me.Value
                    listItem = New ListItem()
                    ' Keeping the reference in Tag lets the remove handler pass the same structure
                    ' back to the collection.
                    listItem.Tag = reference
                    listItem.Image = My.Resources.Image_DatasourceField_016
                    ' The datasource name is wrapped in bold markup, followed by the field name. A
                    ' datasource that is not loaded leaves the bold name empty.
                    listItem.Text = "<b>" & DataContext.GetDatasource(reference.DatasourceId)?.Name & "</b>: " & reference.FieldName
                    Call .Add(listItem)
                Next
            End With
        End Using
    End Sub

    Private Sub AddFieldBtn_Click(sender As Object, e As EventArgs) Handles AddFieldBtn.Click
        Using form As New BrowseDatasourceFieldForm()

        If (form.ShowDialog() <> DialogResult.OK) Then
            Return
        End If

        ' A pick whose datasource id and field name both match an existing entry is dropped
        ' without any message, so the add button never adds duplicates.
        For Each reference In Me.Value
            If (reference.DatasourceId = form.Value.DatasourceId _
                AndAlso reference.FieldName = form.Value.FieldName) Then
                Return
            End If
        Next

        ' form.Value is read here, inside the Using block, while the form is still alive.
        Call Me.Value.Add(form.Value)
        Call Me.ReloadFields()
        End Using
    End Sub

    Private Sub RemoveFieldBtn_Click(sender As Object, e As EventArgs) Handles RemoveFieldBtn.Click
        If (Me.FieldsLst.SelectedItem Is Nothing) Then
            Return
        End If

        ' Removal goes ahead only when the user answers Yes.
        If Not (MessageBox.Show(
                RuntimeContext.Localize("[@Designer.Phrase.Message.ReallyDeleteItem.Text@]"),
                RuntimeContext.Localize("[@Designer.Phrase.Message.ReallyDeleteItem.Title@]"),
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question) = DialogResult.Yes) Then

            Return
        End If

        Call Me.Value.Remove(CType(Me.FieldsLst.SelectedItem.Tag, DatasourceFieldReferenceStructure))
        Call Me.ReloadFields()
    End Sub
End Class
End Namespace
