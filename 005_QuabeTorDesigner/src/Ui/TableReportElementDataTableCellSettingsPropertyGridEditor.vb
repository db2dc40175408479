' Shows an ordered collection of cell settings entries as a list, with a column of buttons to
' create, edit, delete and reorder them. Assigning Value stores the collection and calls
' ReloadData, which rebuilds the list from the collection and restores the previous selection by
' Id. Each action changes the shared collection in place, rebuilds the list and reports the change
' through RaiseValueCommitted. The last entry stays last: new entries go in before it, and the
' move buttons never move anything past it. The fallback entry can only be edited.
Imports QuabeTor.Interop

Namespace Ui
Friend Class TableReportElementDataTableCellSettingsPropertyGridEditor
    Inherits PropertyGridEditor
    ''' <summary>
    ''' ByRef lets a handler set the flag. Both dialog paths start it at False, so styling stays off
    ''' when no handler answers.
    ''' </summary>
    Friend Event QueryAllowStyling(ByRef pAllowStyling As Boolean)

    ''' <summary>
    ''' If Value is Nothing, the list is not cleared and keeps whatever items it last showed.
    ''' </summary>
    Friend Sub ReloadData()
        Dim vItem As ListItem = Nothing
        Dim vLastSelectionId = Guid.Empty
        Dim vSetting As TableReportElementDataTableCellSettingsStructure
        Dim vListItem As ListItem

        If (Value Is Nothing = False) Then
            ' The selected Id is read before the items are cleared, because that clears the
            ' selection with them.
            If (Me.SettingsLst.SelectedItem Is Nothing = False) Then
                vLastSelectionId = DirectCast(Me.SettingsLst.SelectedItem.Tag, TableReportElementDataTableCellSettingsStructure).Id
            End If

            Using vContext = Me.SettingsLst.CreateUpdateContext()
                With Me.SettingsLst
                    Dim vList = .Items
                    vList.Clear()

                    ' Each item's Tag holds the entry itself, not a copy. The other handlers cast
                    ' Tag back and look the entry up in Value by reference.
                    For Each vSetting In Me.Value
                        vItem = New ListItem()

                        With vItem
                            .Image = My.Resources.Image_TableCell_016

                            ' The fallback entry shows a localized phrase wrapped in i tags
                            ' instead of its Name.
                            Select Case vSetting.Selector
                                Case TableReportElementDataTableCellSettingsStructure.TableReportElementDataTableCellSettingsCellSelector.Fallback
                                    .Text = "<i>" + Runtime.RuntimeContext.Localize("[@Designer.Phrase.General.DefaultSettings@]") + "</i>"
                                Case Else
                                    .Text = vSetting.Name
                            End Select

                            .Tag = vSetting
                        End With
                        vList.Add(vItem)
                    Next
                End With
            End Using

            ' The first item whose entry has the remembered Id is selected. If none matches, as
            ' after a delete, no item is selected.
            If (vLastSelectionId = Guid.Empty = False) Then
                For Each vListItem In SettingsLst.Items 'aktuellen Eintrag auswählen!
                    If (DirectCast(vListItem.Tag, TableReportElementDataTableCellSettingsStructure).Id = vLastSelectionId) Then
                        SettingsLst.SelectedItem = vListItem
                        Return
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removing and then inserting at index - 1 works because the entries before the item keep
    ''' their positions. For example, with [A,B,C,F], moving C (index 2) gives [A,C,B,F].
    ''' </summary>
    Private Sub MoveSettingsUp(ByVal pSettings As TableReportElementDataTableCellSettingsStructure)
        Dim vCurrentIndex As Integer = Integer.MinValue

        vCurrentIndex = Me.Value.IndexOf(pSettings)
        If (vCurrentIndex <> 0) Then
            Me.Value.Remove(pSettings) 'Remove positions
            Me.Value.Insert(vCurrentIndex - 1, pSettings) 'Insert positions

            Me.RaiseValueCommitted()
        End If
    End Sub

    Private Sub MoveSettingsCompletelyUp(ByVal pSettings As TableReportElementDataTableCellSettingsStructure)
        If (Me.Value.IndexOf(pSettings) <> 0) Then
            Me.Value.Remove(pSettings)
            Me.Value.Insert(0, pSettings)
            Me.RaiseValueCommitted()
        End If
    End Sub

    ''' <summary>
    ''' After Remove the list is one shorter, so inserting at index + 1 puts the item after its
    ''' former next neighbour. For example, with [A,B,C,F], moving B (index 1) gives [A,C,B,F].
    ''' </summary>
    Private Sub MoveSettingsDown(ByVal pSettings As TableReportElementDataTableCellSettingsStructure)
        Dim vCurrentIndex As Integer = Integer.MinValue

        vCurrentIndex = Me.Value.IndexOf(pSettings)
        If (vCurrentIndex <> Me.Value.Count - 1) Then
            Me.Value.Remove(pSettings) 'Remove positions
            Me.Value.Insert(vCurrentIndex + 1, pSettings) 'Insert positions

            Me.RaiseValueCommitted()
        End If
    End Sub

    Private Sub MoveSettingsCompletelyDown(ByVal pSettings As TableReportElementDataTableCellSettingsStructure)
        If (Me.Value.IndexOf(pSettings) <> Value.Count - 1) Then
            Me.Value.Remove(pSettings)
            ' Count here is already reduced by the Remove, so the item lands just above the last
            ' entry rather than at the end. For example, with [A,B,C,F], moving A gives [B,C,A,F].
            Me.Value.Insert(Value.Count - 1, pSettings)
            Me.RaiseValueCommitted()
        End If
    End Sub

    Private Sub SettingsLst_SelectedItemChanged() Handles SettingsLst.SelectedItemChanged
        Dim vWidthStruct As TableReportElementDataTableCellSettingsStructure = Nothing

        If (Me.SettingsLst.SelectedItem Is Nothing = True) Then
            Me.EditSettingsBtn.Enabled = False
            Me.DeleteSettingsBtn.Enabled = False
            Me.MoveSettingsCompletelyUpBtn.Enabled = False
            Me.MoveSettingsUpBtn.Enabled = False
            Me.MoveSettingsDownBtn.Enabled = False
            Me.MoveSettingsCompletelyDownBtn.Enabled = False
        Else
            vWidthStruct = DirectCast(Me.SettingsLst.SelectedItem.Tag, TableReportElementDataTableCellSettingsStructure)

            ' The fallback entry may be edited but not deleted or moved.
            Select Case vWidthStruct.Selector
                Case TableReportElementDataTableCellSettingsStructure.TableReportElementDataTableCellSettingsCellSelector.Fallback
                    Me.EditSettingsBtn.Enabled = True
                    Me.DeleteSettingsBtn.Enabled = False
                    Me.MoveSettingsCompletelyUpBtn.Enabled = False
                    Me.MoveSettingsUpBtn.Enabled = False
                    Me.MoveSettingsDownBtn.Enabled = False
                    Me.MoveSettingsCompletelyDownBtn.Enabled = False
                Case Else
                    Me.EditSettingsBtn.Enabled = True
                    Me.DeleteSettingsBtn.Enabled = True

                    ' The comparison uses Is, so it tests whether this is the same entry object.
                    If (vWidthStruct Is Me.Value.First() = False) Then
                        Me.MoveSettingsCompletelyUpBtn.Enabled = True
                        Me.MoveSettingsUpBtn.Enabled = True
                    Else
                        Me.MoveSettingsCompletelyUpBtn.Enabled = False
                        Me.MoveSettingsUpBtn.Enabled = False
                    End If

                    ' Down is disabled for the entry at Count - 2, just above the last one. For
                    ' example, with [A,B,F], selecting B disables both down buttons, so nothing
                    ' can be moved below F.
                    If (vWidthStruct Is Me.Value(Me.Value.Count - 2) = False) Then
                        Me.MoveSettingsDownBtn.Enabled = True
                        Me.MoveSettingsCompletelyDownBtn.Enabled = True
                    Else
                        Me.MoveSettingsDownBtn.Enabled = False
                        Me.MoveSettingsCompletelyDownBtn.Enabled = False
                    End If
            End Select
        End If
    End Sub

    Private Sub SettingsLst_ItemDoubleClicked() Handles SettingsLst.ItemDoubleClicked
        ' EditSettingsBtn_Click ignores sender and e, so passing Nothing is enough.
        Me.EditSettingsBtn_Click(Nothing, Nothing)
    End Sub

    Private Sub CreateSettingsBtn_Click(sender As Object, e As EventArgs) Handles CreateSettingsBtn.Click
        Dim vSettingsFrm As TableReportElementDataTableCellSettingsForm = Nothing
        Dim vStylingAllowed = False

        RaiseEvent QueryAllowStyling(vStylingAllowed)

        vSettingsFrm = New TableReportElementDataTableCellSettingsForm(vStylingAllowed)

        If (vSettingsFrm.ShowDialog() = DialogResult.OK) Then
            ' Inserting at Count - 1 puts the new entry before the current last entry. ReloadData
            ' then restores the old selection, so the new item is not selected.
            Me.Value.Insert(Me.Value.Count - 1, vSettingsFrm.Settings)
            Me.ReloadData()
            Me.RaiseValueCommitted()
        End If
        ' The dialog is disposed whether or not it was confirmed.
        vSettingsFrm.Dispose()
    End Sub

    Private Sub EditSettingsBtn_Click(sender As Object, e As EventArgs) Handles EditSettingsBtn.Click
        Dim vWidthStruct As TableReportElementDataTableCellSettingsStructure = Nothing
        Dim vSettingsFrm As TableReportElementDataTableCellSettingsForm = Nothing
        Dim vStylingAllowed = False

        If (Me.SettingsLst.SelectedItem Is Nothing = False) Then
            RaiseEvent QueryAllowStyling(vStylingAllowed)

            vWidthStruct = DirectCast(Me.SettingsLst.SelectedItem.Tag, TableReportElementDataTableCellSettingsStructure)
            vSettingsFrm = New TableReportElementDataTableCellSettingsForm(vWidthStruct, vStylingAllowed)

            ' The collection is not changed here. ReloadData rebuilds each item's text from its
            ' entry, so the list shows what the dialog left in that entry.
            If (vSettingsFrm.ShowDialog(vWidthStruct) = DialogResult.OK) Then
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If
            vSettingsFrm.Dispose()
        End If
    End Sub

    Private Sub DeleteSettingsBtn_Click(sender As Object, e As EventArgs) Handles DeleteSettingsBtn.Click
        If (Me.SettingsLst.SelectedItem Is Nothing = False) Then
            If (MessageBox.Show(Runtime.RuntimeContext.Localize("[@Designer.Phrase.Message.ReallyDeleteItem.Text@]"), Runtime.RuntimeContext.Localize("[@Designer.Phrase.Message.ReallyDeleteItem.Title@]"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes) Then
                Me.Value.Remove(DirectCast(Me.SettingsLst.SelectedItem.Tag, TableReportElementDataTableCellSettingsStructure))
                Me.ReloadData()
                ' The deleted entry's Id is not found again, so this call is made directly to set
                ' the button states for the list as it now stands.
                Me.SettingsLst_SelectedItemChanged()
                Me.RaiseValueCommitted()
            End If
        End If
    End Sub

    Private Sub MoveSettingsCompletelyUpBtn_Click(sender As Object, e As EventArgs) Handles MoveSettingsCompletelyUpBtn.Click
        If (Me.SettingsLst.SelectedItem Is Nothing = False) Then
            Me.MoveSettingsCompletelyUp(DirectCast(Me.SettingsLst.SelectedItem.Tag, TableReportElementDataTableCellSettingsStructure))
            ' The move method commits only if the item actually moved. ReloadData then reselects
            ' the same entry by Id at its new position.
            Me.ReloadData()
        End If
    End Sub

    Private Sub MoveSettingsUpBtn_Click(sender As Object, e As EventArgs) Handles MoveSettingsUpBtn.Click
        If (Me.SettingsLst.SelectedItem Is Nothing = False) Then
            Me.MoveSettingsUp(DirectCast(Me.SettingsLst.SelectedItem.Tag, TableReportElementDataTableCellSettingsStructure))
            Me.ReloadData()
        End If
    End Sub

    Private Sub MoveSettingsDownBtn_Click(sender As Object, e As EventArgs) Handles MoveSettingsDownBtn.Click
        If (Me.SettingsLst.SelectedItem Is Nothing = False) Then
            Me.MoveSettingsDown(DirectCast(Me.SettingsLst.SelectedItem.Tag, TableReportElementDataTableCellSettingsStructure))
            Me.ReloadData()
        End If
    End Sub

    Private Sub MoveSettingsCompletelyDownBtn_Click(sender As Object, e As EventArgs) Handles MoveSettingsCompletelyDownBtn.Click
        If (Me.SettingsLst.SelectedItem Is Nothing = False) Then
            Me.MoveSettingsCompletelyDown(DirectCast(Me.SettingsLst.SelectedItem.Tag, TableReportElementDataTableCellSettingsStructure))
            Me.ReloadData()
        End If
    End Sub

    Friend Property Value() As InteropStructureCollection(Of TableReportElementDataTableCellSettingsStructure)
        Get
            Return m_Value
        End Get
        Set(ByVal value As InteropStructureCollection(Of TableReportElementDataTableCellSettingsStructure))
            ' Assigning Nothing leaves the list showing its old items, because ReloadData skips a
            ' Nothing collection.
            m_Value = value   'nur m_Value setzen, nicht Me.Value, sonst Endlosrekursion
            Me.ReloadData()
        End Set
    End Property
    Private m_Value As InteropStructureCollection(Of TableReportElementDataTableCellSettingsStructure) = Nothing

    Friend Overrides Function CalculateLayout(pCurrentY As Integer, pWidth As Integer) As Integer
        '//make sure to have default values
        Me.CalculatedVisibility = Me.Visible
        Me.CalculatedWidth = pWidth
        ' The fixed height fits the seven stacked 24-unit buttons plus the 1-unit bottom border (7
        ' × 24 + 1 = 169).
        Me.CalculatedHeight = Me.DpiContext.Scale(169.0F)
        Me.CalculatedX = 0
        Me.CalculatedY = pCurrentY

        ' When not effectively visible the editor takes no space, and the next editor starts at
        ' the same pCurrentY.
        If (Me.CalculatedEffectiveVisibility = False) Then
            Return pCurrentY
        End If

        ' If Scale leaves values unchanged and pCurrentY is 40, the next editor starts at 209.
        Return pCurrentY + Me.CalculatedHeight
    End Function

    Friend Overrides Sub ApplyLayout()
        MyBase.ApplyLayout()

        With Me.LeftBorderPnl
            .Left = Me.DpiContext.Scale(7.0F)
            .Top = 0
            .Width = 1
            ' The left border is a one-pixel vertical line at the scaled x of 7, and the list
            ' starts on it.
            .Height = Me.ClientRectangle.Height - 1
        End With

        With Me.BottomBorderPnl
            .Left = 0
            .Top = Me.ClientRectangle.Height - Me.DpiContext.Scale(1.0F)
            .Height = Me.DpiContext.Scale(1.0F)
            .Width = Me.ClientRectangle.Width
        End With

        With Me.SettingsLst
            .Left = Me.LeftBorderPnl.Left
            .Top = 0
            ' The list leaves a 24-unit strip on the right for the buttons. For example, with
            ' unscaled values and a client width of 300, the list runs from 7 to 276 with width
            ' 269, and the buttons start at 276.
            .Width = Me.ClientRectangle.Width - Me.DpiContext.Scale(24.0F) - .Left
            .Height = Me.ClientRectangle.Height - Me.BottomBorderPnl.Height
        End With

        ' Every other button copies its size and Left from this one, so it must be laid out first.
        With Me.CreateSettingsBtn
            .Width = Me.DpiContext.Scale(24.0F)
            .Height = Me.DpiContext.Scale(24.0F)
            .Top = 0
            .Left = Me.ClientRectangle.Width - .Width
            .Image = Me.DpiContext.Scale(My.Resources.Image_New_016)
        End With

        With Me.EditSettingsBtn
            .Width = Me.CreateSettingsBtn.Width
            .Height = Me.CreateSettingsBtn.Height
            ' The remaining buttons stack downward, each starting at the Bottom of the one before,
            ' in the order create, edit, delete, top, up, down, bottom.
            .Top = Me.CreateSettingsBtn.Bottom
            .Left = Me.CreateSettingsBtn.Left
            .Image = Me.DpiContext.Scale(My.Resources.Image_Edit_016)
        End With

        With Me.DeleteSettingsBtn
            .Width = Me.CreateSettingsBtn.Width
            .Height = Me.CreateSettingsBtn.Height
            .Left = Me.CreateSettingsBtn.Left
            .Top = Me.EditSettingsBtn.Bottom
            .Image = Me.DpiContext.Scale(My.Resources.Image_Delete_016)
        End With

        With Me.MoveSettingsCompletelyUpBtn
            .Width = Me.CreateSettingsBtn.Width
            .Height = Me.CreateSettingsBtn.Height
            .Left = Me.CreateSettingsBtn.Left
            .Top = Me.DeleteSettingsBtn.Bottom
            .Image = Me.DpiContext.Scale(My.Resources.Image_CompletelyUp_016)
        End With

        With Me.MoveSettingsUpBtn
            .Width = Me.CreateSettingsBtn.Width
            .Height = Me.CreateSettingsBtn.Height
            .Left = Me.CreateSettingsBtn.Left
            .Top = Me.MoveSettingsCompletelyUpBtn.Bottom
            .Image = Me.DpiContext.Scale(My.Resources.Image_Up_016)
        End With

        With Me.MoveSettingsDownBtn
            .Width = Me.CreateSettingsBtn.Width
            .Height = Me.CreateSettingsBtn.Height
            .Left = Me.CreateSettingsBtn.Left
            .Top = Me.MoveSettingsUpBtn.Bottom
            .Image = Me.DpiContext.Scale(My.Resources.Image_Down_016)
        End With

        With Me.MoveSettingsCompletelyDownBtn
            .Width = Me.CreateSettingsBtn.Width
            .Height = Me.CreateSettingsBtn.Height
            .Left = Me.CreateSettingsBtn.Left
            .Top = Me.MoveSettingsDownBtn.Bottom
            .Image = Me.DpiContext.Scale(My.Resources.Image_CompletelyDown_016)
        End With
    End Sub
End Class
End Namespace
