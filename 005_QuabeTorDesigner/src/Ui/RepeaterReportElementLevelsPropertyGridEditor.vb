' A property-grid row for viewing and editing a collection of repeater report element levels.
' Setting Value rebuilds the list from the collection. The create, edit and delete buttons open a
' level dialog or a confirmation box, change the collection in place, reload the list and raise
' ValueCommitted. Layout places the list on the left and three stacked square buttons in a
' right-hand column.
Imports QuabeTor.Interop

Namespace Ui
Friend Class RepeaterReportElementLevelsPropertyGridEditor
    Inherits PropertyGridEditor

    ''' <summary>
    ''' The collection that is shown and edited in place. While it is Nothing, ReloadData leaves the
    ''' list untouched.
    ''' </summary>
    Private m_Value As InteropStructureCollection(Of RepeaterReportElementLevelStructure) = Nothing

    Friend Property Value As InteropStructureCollection(Of RepeaterReportElementLevelStructure)
        Get
            Return m_Value
        End Get
        Set(value As InteropStructureCollection(Of RepeaterReportElementLevelStructure))
            m_Value = value
            ' Reloading here makes the list show the new collection at once, without a separate
            ' call.
            Me.ReloadData()
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Layout"
    ''' <summary>
    ''' Height is fixed at 84 scaled pixels. The returned Y moves forward only when the row is
    ''' effectively visible, so a hidden editor takes no space. For example, at 100% scale a visible
    ''' row called with pCurrentY 100 returns 184.
    ''' </summary>
    Friend Overrides Function CalculateLayout(pCurrentY As Integer, pWidth As Integer) As Integer

        Me.CalculatedVisibility = Me.Visible
        Me.CalculatedWidth = pWidth
        Me.CalculatedHeight = DpiContext.Scale(84)
        Me.CalculatedX = 0
        Me.CalculatedY = pCurrentY

        If Me.CalculatedEffectiveVisibility Then
            pCurrentY += Me.CalculatedHeight
        End If

        Return pCurrentY
    End Function

    Friend Overrides Sub ApplyLayout()

        MyBase.ApplyLayout()

        With Me.LeftBorderPnl
            .Left = DpiContext.Scale(7)
            .Top = 0
            .Width = 1
            .Height = Me.ClientRectangle.Height - 1
        End With

        With Me.BottomBorderPnl
            .Left = 0
            .Top = Me.ClientRectangle.Height - DpiContext.Scale(1)
            .Height = DpiContext.Scale(1)
            .Width = Me.ClientRectangle.Width
        End With

        With Me.LevelsLst
            .Left = Me.LeftBorderPnl.Left
            .Top = 0
            ' The list starts at the left border line and leaves a 24-pixel scaled column for the
            ' buttons. For example, a 300-pixel client at 100% gives 300 - 24 - 7 = 269.
            .Width = Me.ClientRectangle.Width - DpiContext.Scale(24) - .Left
            ' The list stops above the bottom border line so that the line stays visible.
            .Height = Me.ClientRectangle.Height - Me.BottomBorderPnl.Height
        End With

        ' This button is sized and placed first because the edit and delete buttons copy its size
        ' and left edge and stack below it.
        With CreateLevelBtn
            .Width = DpiContext.Scale(24)
            .Height = DpiContext.Scale(24)
            .Top = 0
            .Left = Me.ClientRectangle.Width - .Width
            .Image = DpiContext.Scale(My.Resources.Image_New_016)
        End With

        With EditLevelBtn
            .Width = Me.CreateLevelBtn.Width
            .Height = Me.CreateLevelBtn.Height
            .Top = Me.CreateLevelBtn.Bottom
            .Left = Me.CreateLevelBtn.Left
            .Image = DpiContext.Scale(My.Resources.Image_Edit_016)
        End With

        With DeleteLevelBtn
            .Width = Me.CreateLevelBtn.Width
            .Height = Me.CreateLevelBtn.Height
            .Left = Me.CreateLevelBtn.Left
            .Top = Me.EditLevelBtn.Bottom
            .Image = DpiContext.Scale(My.Resources.Image_Delete_016)
        End With

    End Sub
#End Region

#Region "Logic"
    ''' <summary>
    ''' Items are rebuilt from scratch, so the selection is saved by level Id and restored by
    ''' matching Ids afterwards. Guid.Empty stands for no selection, so a level whose Id is empty is
    ''' never reselected.
    ''' </summary>
    Friend Sub ReloadData()
        Dim item As ListItem = Nothing
        Dim dataId As Guid = Guid.Empty

        If Me.Value IsNot Nothing Then

            If Me.LevelsLst.SelectedItem IsNot Nothing Then
                dataId = DirectCast(Me.LevelsLst.SelectedItem.Tag, RepeaterReportElementLevelStructure).Id
            End If

            Using Me.LevelsLst.CreateUpdateContext
                Dim items As ListItemCollection = Me.LevelsLst.Items
                items.Clear()

                For Each element As RepeaterReportElementLevelStructure In Me.Value
                    item = New ListItem()

                    With item
                        .Image = My.Resources.Image_ReportElement_Repeater_016

                        ' The item text uses bold markup for the label. It shows the code for
                        ' expressions, the datasource name with the field for fields, and the
                        ' datasource name with the object id for table rows. Any other Source
                        ' value leaves the text empty.
                        Select Case element.Source

                            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.Expression
                                .Text = "<b>" & Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelsPropertyGridEditor.Item.Expression@]") & "</b>: " & element.Values.Code

                            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.DatasourceField
                                .Text = "<b>" & Data.DataContext.GetDatasource(element.DatasourceField.DatasourceId).Name & "</b>: " & element.DatasourceField.FieldName

                            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.TableRows
                                .Text = "<b>" & Data.DataContext.GetDatasource(element.DatasourceObject.DatasourceId).Name & "</b>: " & element.DatasourceObject.ObjectId

                        End Select

                        ' The Tag keeps the structure itself, so selection, edit and delete can
                        ' map an item back to its collection entry.
                        .Tag = element
                    End With

                    items.Add(item)
                Next
            End Using

            If dataId <> Guid.Empty Then
                For Each levelItem As ListItem In Me.LevelsLst.Items

                    If DirectCast(levelItem.Tag, RepeaterReportElementLevelStructure).Id = dataId Then
                        Me.LevelsLst.SelectedItem = levelItem

                        Exit For
                    End If
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Edit and delete are enabled only while an item is selected.
    ''' </summary>
    Private Sub LevelsLst_SelectedItemChanged() Handles LevelsLst.SelectedItemChanged
        If Me.LevelsLst.SelectedItem Is Nothing Then
            Me.EditLevelBtn.Enabled = False
            Me.DeleteLevelBtn.Enabled = False
        Else
            Me.EditLevelBtn.Enabled = True
            Me.DeleteLevelBtn.Enabled = True
        End If
    End Sub

    Private Sub LevelsLst_ItemDoubleClicked() Handles LevelsLst.ItemDoubleClicked

        ' Double-clicking reuses the edit handler, which does not read its sender or event
        ' arguments.
        Me.EditLevelBtn_Click(Nothing, Nothing)

    End Sub

    Private Sub CreateLevelBtn_Click(sender As Object, e As EventArgs) Handles CreateLevelBtn.Click

        'Create new element
        Dim form As New RepeaterReportElementLevelForm
        Dim result As DialogResult
        result = form.ShowDialog()

        If result = DialogResult.OK Then
            ' Value must already be set here, because the new entity is added straight into it.
            Me.Value.Add(CType(form.Entity, RepeaterReportElementLevelStructure))

            Me.ReloadData()

            'Raise valuecommitted-event
            Me.RaiseValueCommitted()

        End If
        ' The dialog is disposed whatever result it returns.
        form.Dispose()
    End Sub

    Private Sub EditLevelBtn_Click(sender As Object, e As EventArgs) Handles EditLevelBtn.Click

        Dim levelStruct As RepeaterReportElementLevelStructure = Nothing

        If Me.LevelsLst.SelectedItem IsNot Nothing Then
            levelStruct = DirectCast(Me.LevelsLst.SelectedItem.Tag, RepeaterReportElementLevelStructure)

            Dim form As New RepeaterReportElementLevelForm
            Dim result As DialogResult
            ' The dialog gets the selected structure itself. Nothing is added or replaced
            ' afterwards, so the reload shows whatever state that structure has when the dialog
            ' closes.
            result = form.ShowDialog(levelStruct)

            If result = DialogResult.OK Then
                Me.ReloadData()

                'Raise valuecommitted-event
                Me.RaiseValueCommitted()
            End If
            form.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' The selected level is removed only after the user confirms with Yes.
    ''' </summary>
    Private Sub DeleteExpressionBtn_Click(sender As Object, e As EventArgs) Handles DeleteLevelBtn.Click

        If Me.LevelsLst.SelectedItem IsNot Nothing Then
            Dim result As DialogResult = MessageBox.Show(Runtime.RuntimeContext.Localize("[@Designer.Phrase.Message.ReallyDeleteItem.Text@]"), Runtime.RuntimeContext.Localize("[@Designer.Phrase.Message.ReallyDeleteItem.Title@]"), MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            If result = DialogResult.Yes Then
                'Remove from data store
                Me.Value.Remove(CType(Me.LevelsLst.SelectedItem.Tag, RepeaterReportElementLevelStructure))

                Me.LevelsLst_SelectedItemChanged()

                ' After the removal, the saved Id no longer matches any item, so the reload leaves
                ' nothing selected.
                Me.ReloadData()

                'Raise valuecommitted-event
                Me.RaiseValueCommitted()
            End If
        End If
    End Sub
#End Region

End Class
End Namespace
