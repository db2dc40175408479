' Binds a repeater report element to its property grid fields. LoadEntity copies the element's
' values into the editors, and SaveEntity writes the general, filter-exception and repeat-count
' values back. Each access to the element casts the grid's entity again. UpdateUi refreshes the
' base grid, then shows the repeat-count field only when the current report is template-based with
' an Excel or PowerPoint structure.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Interop

Namespace Ui
Partial Friend Class RepeaterReportElementPropertyGrid
  Private ReadOnly Property RepeaterElement As RepeaterReportElementStructure
    Get
      Return Me.Entity.CastAs(Of RepeaterReportElementStructure)
    End Get
  End Property

  Protected Overrides Function GetTitle() As String
    Return Runtime.RuntimeContext.Localize("[@Designer.Ui.RepeaterReportElementPropertyGrid.Title@]", Me.RepeaterElement.Name)
  End Function

  Protected Overrides Sub LoadEntity()
    'General
    Me.GeneralCtg_NameFld.Value = Me.RepeaterElement.Name
    Me.GeneralCtg_CodeFld.Value = Me.RepeaterElement.Code
    Me.GeneralCtg_ConditionFld.Value = Me.RepeaterElement.Condition

    'Preparation actions
    Me.PreparationActionsCtg_PreparationActionsEdt.Value = Me.RepeaterElement.PreparationActions
    Me.PreparationActionsCtg_FailOnFilterExceptionFld.Value = Me.RepeaterElement.FailOnFilterException

    'Settings
    SettingsCtg_NumberOfRepeatedItemsFld.Value = Me.RepeaterElement.NumberOfRepeatedItems

    'Levels
    Me.LevelsCtg_LevelsEdt.Value = Me.RepeaterElement.Levels
  End Sub

  ''' <summary>
  ''' CByte throws an OverflowException when the repeat-count field holds a value outside 0 to 255,
  ''' so that property stays unset while the assignments above it have already been applied.
  ''' </summary>
  Friend Overrides Sub SaveEntity()
    'General
    Me.RepeaterElement.Name = Me.GeneralCtg_NameFld.Value
    Me.RepeaterElement.Code = Me.GeneralCtg_CodeFld.Value
    Me.RepeaterElement.Condition = Me.GeneralCtg_ConditionFld.Value

    'Preparation actions
    Me.RepeaterElement.FailOnFilterException = Me.PreparationActionsCtg_FailOnFilterExceptionFld.Value

    'Settings
    Me.RepeaterElement.NumberOfRepeatedItems = CByte(Me.SettingsCtg_NumberOfRepeatedItemsFld.Value)
  End Sub

  Protected Overrides Function GetNameEditor() As TextPropertyGridEditor
    Return Me.GeneralCtg_NameFld
  End Function

  Private Function CurrentlySupportsNumberOfRepeatedItems() As Boolean
    ' The lock keeps both report reads consistent with each other.
    Using DataContext.CreateLock()
      If TypeOf DataContext.Report IsNot TemplateBasedReportStructure Then Return False
      ' This matches the exact runtime type, so a subclass of either structure yields False.
      Select Case DataContext.TemplateBasedReport.GetType
        Case GetType(MicrosoftExcelReportStructure), GetType(MicrosoftPowerPointReportStructure)
          Return True
        Case Else
          Return False
      End Select
    End Using
  End Function

  Friend Overrides Sub UpdateUi()
    Using Me.CreateUpdateContext
      MyBase.UpdateUi()
      Me.SettingsCtg_NumberOfRepeatedItemsFld.Visible = CurrentlySupportsNumberOfRepeatedItems()
    End Using
  End Sub
End Class
End Namespace
