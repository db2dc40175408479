' A user control that lists a collection of expression structures and lets the user add, edit or
' delete them through an expression editor dialog, or add a literal value picked from a datasource
' field. The Value setter and each confirmed change lead to ReloadExpressions, which rebuilds the
' list and keeps each expression object in its item's Tag. Edit and delete work on that Tag
' object, and the collection is changed in place, so whoever holds it sees the edits. List items
' use the image key that PerformLayouting registers.
Imports System.ComponentModel
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Friend Class ExpressionsField
#Region " Fields "

    Private m_Value As InteropStructureCollection(Of ExpressionStructure) = Nothing
    Private m_DatasourceField As DatasourceFieldReferenceStructure = Nothing
    Private m_ExpressionsFont As Font = Nothing

#End Region

#Region " Constructors "


    Sub New()

        ' Dieser Aufruf ist fr den Designer erforderlich.
        InitializeComponent()

        ' Fgen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu..

    End Sub

#End Region

#Region " Properties "

    Friend Property Value As InteropStructureCollection(Of ExpressionStructure)
        Set(value As InteropStructureCollection(Of ExpressionStructure))

            ' The collection is kept by reference and the list is rebuilt at once, so the control
            ' shows the new collection without a separate call.
            m_Value = value
            ReloadExpressions()

        End Set
        Get

            Return m_Value

        End Get
    End Property
    <Browsable(True)>
    Public Property ExpressionType As ExpressionType = Data.ExpressionType.DefaultDynamic

    Friend Property DatasourceField As DatasourceFieldReferenceStructure
        Set(value As DatasourceFieldReferenceStructure)

            m_DatasourceField = value

            ' The value browser is offered only for a set field whose datasource is not an
            ' SqlDatasourceStructure. Clearing the field hides it.
            If value Is Nothing _
                OrElse TypeOf (DataContext.GetDatasource(value.DatasourceId)) Is SqlDatasourceStructure Then

                BrowseDatasourceFieldValueBtn.Visible = False

            Else

                BrowseDatasourceFieldValueBtn.Visible = True

            End If

        End Set
        Get
            Return m_DatasourceField
        End Get
    End Property


#End Region

#Region " Methods "

    Friend Sub PerformLayouting()

        With ImagesIlt

            ' Images are cleared and added again so that a repeated layout pass at a new DPI
            ' rebuilds the list at the new image size.
            .Images.Clear()
            .ImageSize = New Size(Me.DpiContext.Scale(16), Me.DpiContext.Scale(16))

            .Images.Add("Image.Expression.016", My.Resources.Image_Expression_016)

        End With

        With CreateExpressionBtn

            .Width = Me.DpiContext.Scale(28)
            .Height = Me.DpiContext.Scale(26)
            .Top = -1
            ' Top of -1 and the +1 here push the button one pixel past the top and right edges.
            ' For example, with a client width of 300 at scale 1 the width is 28, Left is 273 and
            ' the right edge lands at 301.
            .Left = Me.ClientRectangle.Width - .Width + 1
            .Image = Me.DpiContext.Scale(My.Resources.Image_New_016)

        End With

        With EditExpressionBtn

            .Width = CreateExpressionBtn.Width
            .Height = CreateExpressionBtn.Height

            ' Edit and delete stack under the create button with a 2-pixel scaled gap. The browse
            ' button is pinned to the bottom edge instead.
            .Top = CreateExpressionBtn.Bottom + Me.DpiContext.Scale(2)
            .Left = CreateExpressionBtn.Left

            .Image = Me.DpiContext.Scale(My.Resources.Image_Edit_016)

        End With

        With DeleteExpressionBtn

            .Width = CreateExpressionBtn.Width
            .Height = CreateExpressionBtn.Height

            .Top = EditExpressionBtn.Bottom + Me.DpiContext.Scale(2)
            .Left = CreateExpressionBtn.Left

            .Image = Me.DpiContext.Scale(My.Resources.Image_Delete_016)

        End With

        With BrowseDatasourceFieldValueBtn

            .Width = CreateExpressionBtn.Width
            .Height = CreateExpressionBtn.Height

            .Top = Me.ClientRectangle.Height - .Height
            .Left = CreateExpressionBtn.Left

            .Image = Me.DpiContext.Scale(My.Resources.Image_Value_016)

            AssignToolTip(BrowseDatasourceFieldValueBtn, "[@Designer.Ui.ExpressionsField.BrowseDatasourceFieldValueButton.Tooltip@]")

        End With

        With ExpressionsLvw

            Me.DpiContext.ApplyScaledFont(ExpressionsLvw, m_ExpressionsFont, New Font("Segoe UI", 10.0!, FontStyle.Regular))
            .Top = 0
            .Left = 0
            ' The list fills the space left of the button column, with a 5-pixel scaled gap.
            .Width = CreateExpressionBtn.Left - Me.DpiContext.Scale(5)
            .Height = Me.ClientRectangle.Height
            ExpressionsLvw_CodeClm.Width = .Width - Me.DpiContext.Scale(20)
            .SmallImageList = Me.ImagesIlt

        End With

    End Sub

    Private Sub ReloadExpressions()

        Dim Item As ListViewItem = Nothing

        With ExpressionsLvw.Items

            .Clear()

            ' With no collection the list stays empty.
            If Me.Value Is Nothing Then Return
            For Each Expression In Me.Value

                Item = New ListViewItem
                ' The Tag holds the actual collection element, which is what edit and delete hand
                ' on or remove.
                Item.Tag = Expression
                Item.ImageKey = "Image.Expression.016"

                Item.Text = Expression.Code

                .Add(Item)

            Next

        End With

    End Sub

    Private Sub CreateExpressionBtn_Click(sender As Object, e As EventArgs) Handles CreateExpressionBtn.Click

        Using EditorForm = New ExpressionEditorForm(ExpressionType)
        ' The new expression is appended and shown only when the dialog returns OK. Cancel leaves
        ' the collection unchanged.
        If EditorForm.ShowDialog() = DialogResult.OK Then

            Me.Value.Add(EditorForm.Expression)

            ReloadExpressions()

        End If
        End Using

    End Sub

    Private Sub EditExpressionBtn_Click(sender As Object, e As EventArgs) Handles EditExpressionBtn.Click

        If ExpressionsLvw.SelectedItems.Count = 0 Then Return

        Using EditorForm = New ExpressionEditorForm(ExpressionType)

        ' The editor gets the same instance that is in the collection. On OK only the list is
        ' rebuilt, so changes reach the collection only through that shared object.
        EditorForm.Expression = CType(ExpressionsLvw.SelectedItems(0).Tag, ExpressionStructure)

        If EditorForm.ShowDialog() = DialogResult.OK Then ReloadExpressions()
        End Using

    End Sub

    Private Sub DeleteExpressionBtn_Click(sender As Object, e As EventArgs) Handles DeleteExpressionBtn.Click

        If ExpressionsLvw.SelectedItems.Count = 0 Then Return

        If MessageBox.Show(
            RuntimeContext.Localize("[@Designer.Phrase.Message.ReallyDeleteItem.Text@]"),
            RuntimeContext.Localize("[@Designer.Phrase.Message.ReallyDeleteItem.Title@]"),
            MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

            ' Only the first selected item is removed, matched by its Tag object.
            Me.Value.Remove(CType(ExpressionsLvw.SelectedItems(0).Tag, ExpressionStructure))

            ReloadExpressions()

        End If

    End Sub

    Private Sub BrowseDatasourceFieldValueBtn_Click(sender As Object, e As EventArgs) Handles BrowseDatasourceFieldValueBtn.Click

        Dim Form As BrowseDatasourceFieldValueForm = Nothing
        Dim Values As InteropStructureCollection(Of InteropStructure) = Nothing

        ' Values are fetched under a data lock and a processing status. Both are disposed before
        ' the dialog is shown, so neither is held while the user browses.
        Using New UiProcessingStatusContext()

            Using DataContext.CreateLock()

                Values = DataContext.GetDatasourceFieldValues(Me.DatasourceField)

            End Using

            Form = New BrowseDatasourceFieldValueForm(Values)

        End Using

        Using Form
        If Form.ShowDialog() = DialogResult.OK Then

            ' String values become quoted literals with inner quotes doubled, so a"b is added as
            ' "a""b". Other values are added as their unquoted ToString text, such as 42.
            If TypeOf Form.Value Is String _
                Then

                Me.Value.Add(New ExpressionStructure("""" & Form.Value.ToString.Replace("""", """""") & """"))

            Else

                Me.Value.Add(New ExpressionStructure(Form.Value.ToString))

            End If

            ReloadExpressions()

        End If
        End Using

    End Sub


    Private Sub ExpressionsLvw_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ExpressionsLvw.MouseDoubleClick

        If ExpressionsLvw.SelectedItems.Count = 0 Then Return

        ' Double-click reuses the edit handler, which ignores its sender and event arguments.
        EditExpressionBtn_Click(Nothing, Nothing)

    End Sub

#End Region

End Class
End Namespace
