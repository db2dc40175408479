' Edits one level of a repeater report element, where the chosen source (datasource field,
' expression or table rows) decides which input is shown, what validation requires and which
' values are written back. Initialize sizes the form, localizes captions and limits the object
' picker to table report elements before running the base initialization. PerformLayouting stacks
' the fields in one column whose right edge follows the cancel button, with the three
' source-specific inputs sharing a single slot. LoadSupportingData fills the two drop-downs,
' LoadEntityStructure copies the entity into the controls, ValidateFormData checks them and
' SaveEntityStructure writes them back, while the selection handler keeps visibility in step with
' the source.
Imports QuabeTor.Interop

Namespace Ui
Friend Class RepeaterReportElementLevelForm
    Inherits EntityForm
    ''' <summary>
    ''' Tells the base form which structure type this form edits.
    ''' </summary>
    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(RepeaterReportElementLevelStructure)
        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view of the base entity; both accessors pass straight through to
    ''' MyBase.Entity, so the two properties refer to the same object.
    ''' </summary>
    Protected Shadows Property Entity As RepeaterReportElementLevelStructure
        Get
            Return MyBase.Entity
        End Get
        Set(value As RepeaterReportElementLevelStructure)
            MyBase.Entity = value
        End Set
    End Property


    Friend Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Initialize()
    End Sub

    ''' <summary>
    ''' The size is set before CenterToParent so centering uses the final, DPI-scaled dimensions.
    ''' Each label caption adds its colon outside the localization key.
    ''' </summary>
    Friend Overrides Sub Initialize()
        Width = Me.DpiContext.Scale(500)
        Height = Me.DpiContext.Scale(365)

        Call CenterToParent()

        Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.Title@]")

        SourceLbl.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.SourceField.Title@]:")

        DatasourceFieldLbl.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.DatasourceFieldField.Title@]:")
        DatasourceObjectLbl.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.DatasourceObjectField.Title@]:")

        ValuesLbl.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.ValuesField.Title@]:")
        SortOrderLbl.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.SortOrderField.Title@]:")
        ValueNameLbl.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.ValueNameField.Title@]:")

        FieldsToFilterLbl.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.FieldsToFilterField.Title@]:")
        ValuesToFilterLbl.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.ValuesToFilterField.Title@]:")

        ' Restricts the datasource object picker to table report elements, the kind used by the
        ' table rows source.
        DatasourceObjectFld.RequiredReportElementTypeName = "TableReportElement"

        ' The base initialization runs only after this form's sizes, captions and picker
        ' restriction are in place.
        MyBase.Initialize()
    End Sub

    Friend Overrides Sub PerformLayouting()
        ' The base layout runs first so that CancelBtn already has its final position when the
        ' fields are aligned against it.
        MyBase.PerformLayouting()

        ' The right edge of SourceFld lines up with the right edge of CancelBtn, and its top
        ' equals the gap below the cancel button. For example, a client height of 330 and a cancel
        ' bottom of 318 put the field at top 12.
        With SourceFld
            .Width = Me.DpiContext.Scale(340)
            .Height = Me.DpiContext.Scale(27)
            .Left = CancelBtn.Right - .Width
            .Top = ClientRectangle.Height - CancelBtn.Bottom
            .PerformLayouting()
        End With

        ' The label reuses that same gap as its left margin, and it sits 4 scaled pixels below the
        ' field top so its text lines up with the field.
        With SourceLbl
            .Left = ClientRectangle.Height - CancelBtn.Bottom
            .Top = SourceFld.Top + Me.DpiContext.Scale(4)
        End With

        ' Each following row takes the size of the row above and starts 6 scaled pixels below it.
        With DatasourceFieldFld
            .Width = SourceFld.Width
            .Height = SourceFld.Height
            .Left = CancelBtn.Right - .Width
            .Top = SourceFld.Bottom + Me.DpiContext.Scale(6)
            .PerformLayouting()
        End With

        With DatasourceFieldLbl
            .Left = ClientRectangle.Height - CancelBtn.Bottom
            .Top = DatasourceFieldFld.Top + Me.DpiContext.Scale(4)
        End With

        ' ValuesFld and DatasourceObjectFld take the exact bounds of DatasourceFieldFld, and their
        ' labels take the bounds of its label. SourceFld_SelectionChanged shows only one of the
        ' three, so they share one row.
        With ValuesFld
            .Width = DatasourceFieldFld.Width
            .Height = DatasourceFieldFld.Height
            .Left = DatasourceFieldFld.Left
            .Top = DatasourceFieldFld.Top
            .PerformLayouting()
        End With

        With ValuesLbl
            .Left = DatasourceFieldLbl.Left
            .Top = DatasourceFieldLbl.Top
        End With

        With DatasourceObjectFld
            .Width = DatasourceFieldFld.Width
            .Height = DatasourceFieldFld.Height
            .Left = DatasourceFieldFld.Left
            .Top = DatasourceFieldFld.Top
            .PerformLayouting()
        End With

        With DatasourceObjectLbl
            .Left = DatasourceFieldLbl.Left
            .Top = DatasourceFieldLbl.Top
        End With

        ' Sort order goes directly under the shared source slot, whichever input is visible there.
        With SortOrderFld
            .Width = DatasourceFieldFld.Width
            .Height = DatasourceFieldFld.Height
            .Left = CancelBtn.Right - .Width
            .Top = DatasourceFieldFld.Bottom + Me.DpiContext.Scale(6)
            .PerformLayouting()
        End With

        With SortOrderLbl
            .Left = ClientRectangle.Height - CancelBtn.Bottom
            .Top = SortOrderFld.Top + Me.DpiContext.Scale(4)
        End With

        With ValueNameFld
            .Width = DatasourceFieldFld.Width
            .Height = DatasourceFieldFld.Height
            .Left = CancelBtn.Right - .Width
            .Top = SortOrderFld.Bottom + Me.DpiContext.Scale(6)
            .PerformLayouting()
        End With

        With ValueNameLbl
            .Left = ClientRectangle.Height - CancelBtn.Bottom
            .Top = ValueNameFld.Top + Me.DpiContext.Scale(4)
        End With

        ' The filter field list keeps the common width but has a fixed height of 100 scaled
        ' pixels, and the rows after it are positioned from its bottom.
        With FieldsToFilterLst
            .Width = DatasourceFieldFld.Width
            .Height = Me.DpiContext.Scale(100)
            .Left = CancelBtn.Right - .Width
            .Top = ValueNameFld.Bottom + Me.DpiContext.Scale(6)
            .PerformLayouting()
        End With

        With FieldsToFilterLbl
            .Left = ClientRectangle.Height - CancelBtn.Bottom
            .Top = FieldsToFilterLst.Top + Me.DpiContext.Scale(4)
        End With

        With ValuesToFilterFld
            .Width = DatasourceFieldFld.Width
            .Height = DatasourceFieldFld.Height
            .Left = CancelBtn.Right - .Width
            .Top = FieldsToFilterLst.Bottom + Me.DpiContext.Scale(6)
            .PerformLayouting()
        End With

        With ValuesToFilterLbl
            .Left = ClientRectangle.Height - CancelBtn.Bottom
            .Top = ValuesToFilterFld.Top + Me.DpiContext.Scale(4)
        End With
    End Sub

    Protected Overrides Sub LoadSupportingData()
        ' Both drop-downs are rebuilt while the data context lock is held. ClearItems runs first
        ' so that loading again doesn't duplicate entries, and each item pairs a localized caption
        ' with the enum value it stands for.
        Using Data.DataContext.CreateLock()
            With SourceFld
                .ClearItems()
                .AddItem(New DropDownItem(Runtime.RuntimeContext.Localize("[@Designer.Enum.RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.DatasourceField@]"), RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.DatasourceField))
                .AddItem(New DropDownItem(Runtime.RuntimeContext.Localize("[@Designer.Enum.RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.Expression@]"), RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.Expression))
                .AddItem(New DropDownItem(Runtime.RuntimeContext.Localize("[@Designer.Enum.RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.TableRows@]"), RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.TableRows))
            End With

            With SortOrderFld
                .ClearItems()
                .AddItem(New DropDownItem(Runtime.RuntimeContext.Localize("[@Designer.Enum.SortOrder.None@]"), QuabeTor.Interop.SortOrder.None))
                .AddItem(New DropDownItem(Runtime.RuntimeContext.Localize("[@Designer.Enum.SortOrder.Ascending@]"), QuabeTor.Interop.SortOrder.Ascending))
                .AddItem(New DropDownItem(Runtime.RuntimeContext.Localize("[@Designer.Enum.SortOrder.Descending@]"), QuabeTor.Interop.SortOrder.Descending))
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Only the input that belongs to the selected source is checked; the hidden inputs may stay
    ''' empty. The first failing check shows a message and returns False, so the checks after it are
    ''' skipped.
    ''' </summary>
    Protected Overrides Function ValidateFormData() As Boolean
        Select Case SourceFld.GetValueAs(Of RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource)
            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.Expression
                If (ValuesFld.Value Is Nothing) Then
                    MessageBox.Show( _
                        Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.ValidationMessage.EnterValuesExpression@]"), _
                        Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), _
                        MessageBoxButtons.OK, _
                        MessageBoxIcon.Exclamation)

                    Return False
                End If
            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.DatasourceField
                If (DatasourceFieldFld.Value Is Nothing) Then
                    MessageBox.Show( _
                        Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.ValidationMessage.SelectDatasourceField@]"), _
                        Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), _
                        MessageBoxButtons.OK, _
                        MessageBoxIcon.Exclamation)

                    Return False
                End If
            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.TableRows
                If (DatasourceObjectFld.Value Is Nothing) Then
                    MessageBox.Show( _
                        Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.ValidationMessage.SelectDatasourceObject@]"), _
                        Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), _
                        MessageBoxButtons.OK, _
                        MessageBoxIcon.Exclamation)

                    Return False
                End If
        End Select

        ' The value name is required for every source. VB string equality treats Nothing as equal
        ' to String.Empty, so an unset value also fails here.
        If (ValueNameFld.Value = String.Empty) Then
            MessageBox.Show( _
                Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementLevelForm.ValidationMessage.EnterValueName@]"), _
                Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Exclamation)

            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Every entity property is copied into its control, including those for sources that aren't
    ''' selected, so switching the source in the dialog shows the values already stored.
    ''' </summary>
    Protected Overrides Sub LoadEntityStructure()
        SourceFld.Value = Me.Entity.Source
        DatasourceFieldFld.Value = Me.Entity.DatasourceField
        DatasourceObjectFld.Value = Me.Entity.DatasourceObject
        ValuesFld.Value = Me.Entity.Values
        SortOrderFld.Value = Me.Entity.SortOrder
        ValueNameFld.Value = Me.Entity.ValueName
        FieldsToFilterLst.Value = Me.Entity.FieldsToFilter
        ValuesToFilterFld.Value = Me.Entity.ValuesToFilter
    End Sub

    Protected Overrides Sub SaveEntityStructure()
        ' Source is written first because both Select blocks below branch on the saved value, not
        ' on the control.
        Me.Entity.Source = SourceFld.Value

        Select Case Me.Entity.Source
            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.Expression
                Me.Entity.Values = ValuesFld.Value
            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.DatasourceField
                Me.Entity.DatasourceField = DatasourceFieldFld.Value
            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.TableRows
                Me.Entity.DatasourceObject = DatasourceObjectFld.Value
                ' For table rows, the filter field list on the entity is emptied.
                Me.Entity.FieldsToFilter.Clear()
        End Select

        Me.Entity.DatasourceField = DatasourceFieldFld.Value
        Me.Entity.ValueName = ValueNameFld.Value

        ' Table rows are always saved with sort order None, which matches the sort drop-down being
        ' disabled for that source; every other source keeps the chosen order.
        Select Case Me.Entity.Source
            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.TableRows
                Me.Entity.SortOrder = QuabeTor.Interop.SortOrder.None
            Case Else
                Me.Entity.SortOrder = SortOrderFld.Value
        End Select

        ' ValuesToFilter is saved whatever the source.
        Me.Entity.ValuesToFilter = ValuesToFilterFld.Value
    End Sub

    ''' <summary>
    ''' Fills the value name from the chosen field's name only while the name is still empty, so a
    ''' name the user typed is never overwritten. Clearing the field selection (Nothing) changes
    ''' nothing.
    ''' </summary>
    Private Sub DatasourceFieldFld_ValueChanged(pValue As DatasourceFieldReferenceStructure) Handles DatasourceFieldFld.ValueChanged
        If (pValue IsNot Nothing) Then
            If (ValueNameFld.Value = String.Empty) Then
                ValueNameFld.Value = pValue.FieldName
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows only the input and label for the selected source in the shared slot. Table rows also
    ''' disables sort order and the filter list, in line with SaveEntityStructure forcing sort order
    ''' to None and clearing the filter fields. A value outside the three cases leaves every control
    ''' as it was.
    ''' </summary>
    Private Sub SourceFld_SelectionChanged() Handles SourceFld.SelectionChanged
        Select Case SourceFld.GetValueAs(Of RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource)
            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.Expression
                ValuesLbl.Visible = True
                ValuesFld.Visible = True
                DatasourceFieldLbl.Visible = False
                DatasourceFieldFld.Visible = False
                DatasourceObjectLbl.Visible = False
                DatasourceObjectFld.Visible = False
                SortOrderFld.Enabled = True
                FieldsToFilterLst.Enabled = True
            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.DatasourceField
                ValuesLbl.Visible = False
                ValuesFld.Visible = False
                DatasourceFieldLbl.Visible = True
                DatasourceFieldFld.Visible = True
                DatasourceObjectLbl.Visible = False
                DatasourceObjectFld.Visible = False
                SortOrderFld.Enabled = True
                FieldsToFilterLst.Enabled = True
            Case RepeaterReportElementLevelStructure.RepeaterReportElementLevelSource.TableRows
                ValuesLbl.Visible = False
                ValuesFld.Visible = False
                DatasourceFieldLbl.Visible = False
                DatasourceFieldFld.Visible = False
                DatasourceObjectLbl.Visible = True
                DatasourceObjectFld.Visible = True
                SortOrderFld.Enabled = False
                FieldsToFilterLst.Enabled = False
        End Select
    End Sub
End Class
End Namespace
