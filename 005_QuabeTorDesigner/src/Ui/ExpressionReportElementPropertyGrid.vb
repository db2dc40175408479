' Binds an expression report element to the fields of a property grid. LoadEntity copies the
' element's values into the category fields, and SaveEntity copies them from the fields back into
' the element. Both methods reach the element through ExpressionElement. Both also pick the
' exclusion-settings field by the exact runtime type of the report in Data.DataContext, so their
' two Select Case blocks must list the same report types paired with the same fields. GetTitle
' builds a localized heading from the element's name, and GetNameEditor hands out the name field.
Imports QuabeTor.Designer.Runtime

Namespace Ui
Partial Class ExpressionReportElementPropertyGrid
    #Region " Properties "

    ''' <summary>
    ''' No cast result is kept in a field; every use calls Entity.CastAs again, so each read and
    ''' write goes to whatever Entity holds at that moment.
    ''' </summary>
    Private ReadOnly Property ExpressionElement As QuabeTor.Interop.ExpressionReportElementStructure
        Get
            Return Entity.CastAs(Of QuabeTor.Interop.ExpressionReportElementStructure)()
        End Get
    End Property

    #End Region
    #Region " Overridden methods "

    ''' <summary>
    ''' The element's stored Name is passed with the resource key, so the title shows the saved
    ''' name, not unsaved text still sitting in the name field.
    ''' </summary>
    Protected Overrides Function GetTitle () As String
        ' Get Title for PropertyGrid
        Return RuntimeContext.Localize("[@Designer.Ui.ExpressionReportElementPropertyGrid.Title@]", ExpressionElement.Name)
    End Function

    ''' <summary>
    ''' Fills the fields from the element; the grid shows these copies until SaveEntity writes them
    ''' back.
    ''' </summary>
    Protected Overrides Sub LoadEntity ()
    ' Load ExpressionReportElement

        ' General category
        GeneralCtg_NameFld.Value = ExpressionElement.Name
        GeneralCtg_CodeFld.Value = ExpressionElement.Code
        GeneralCtg_ConditionFld.Value = ExpressionElement.Condition

        ' Preparation Actions category
        PreparationActionsCtg_PreparationActionsEdt.Value = ExpressionElement.PreparationActions
        PreparationActionsCtg_FailOnFilterExceptionFld.Value = ExpressionElement.FailOnFilterException

        ' Content category
        ContentCtg_ValueFld.Value = ExpressionElement.Content

        ' Exclusion Settings category
        Select Case Data.DataContext.Report.GetType()
            ' Select Case on a Type compares with Type equality, so only an exact match of the
            ' report's runtime type picks a branch; a derived report class or any unlisted type
            ' falls through and no exclusion-settings field is filled.
            Case GetType(QuabeTor.Interop.HtmlReportStructure)
                ' DirectCast requires ExclusionSettings to already be the settings type for this
                ' report format; any other type raises InvalidCastException here.
                ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Value = DirectCast(ExpressionElement.ExclusionSettings, QuabeTor.Interop.HtmlReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(QuabeTor.Interop.MicrosoftExcelReportStructure)
                ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Value = DirectCast(ExpressionElement.ExclusionSettings, QuabeTor.Interop.MicrosoftExcelReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(QuabeTor.Interop.MicrosoftPowerPointReportStructure)
                ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Value = DirectCast(ExpressionElement.ExclusionSettings, QuabeTor.Interop.MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(QuabeTor.Interop.MicrosoftWordReportStructure)
                ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Value = DirectCast(ExpressionElement.ExclusionSettings, QuabeTor.Interop.MicrosoftWordReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(QuabeTor.Interop.XmlReportStructure)
                ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld.Value = DirectCast(ExpressionElement.ExclusionSettings, QuabeTor.Interop.XmlReportVisualizationReportElementExclusionSettingsStructure)
        End Select
    End Sub

    ''' <summary>
    ''' Declared Friend, so code elsewhere in the assembly can trigger the copy from fields back to
    ''' the element.
    ''' </summary>
    Friend Overrides Sub SaveEntity ()
        ' Save ExpressionReportElement

        ' General category
        ExpressionElement.Name = GeneralCtg_NameFld.Value
        ExpressionElement.Code = GeneralCtg_CodeFld.Value
        ExpressionElement.Condition = GeneralCtg_ConditionFld.Value

        ' Preparation Actions category
        ExpressionElement.FailOnFilterException = PreparationActionsCtg_FailOnFilterExceptionFld.Value

        ' Content category
        ExpressionElement.Content = ContentCtg_ValueFld.Value

        ' Exclusion Settings category
        Select Case Data.DataContext.Report.GetType()
            ' Only the field matching the current report type is read back, the same one
            ' LoadEntity filled; for an unlisted report type ExclusionSettings keeps its previous
            ' value.
            Case GetType(QuabeTor.Interop.HtmlReportStructure)
                ExpressionElement.ExclusionSettings = ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(QuabeTor.Interop.MicrosoftExcelReportStructure)
                ExpressionElement.ExclusionSettings = ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(QuabeTor.Interop.MicrosoftPowerPointReportStructure)
                ExpressionElement.ExclusionSettings = ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(QuabeTor.Interop.MicrosoftWordReportStructure)
                ExpressionElement.ExclusionSettings = ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(QuabeTor.Interop.XmlReportStructure)
                ExpressionElement.ExclusionSettings = ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld.Value
        End Select
    End Sub

    ''' <summary>
    ''' Returns the field that LoadEntity fills from Name and SaveEntity reads back into Name, so
    ''' text entered through this editor reaches the element when SaveEntity runs.
    ''' </summary>
    Protected Overrides Function GetNameEditor() As TextPropertyGridEditor
        Return GeneralCtg_NameFld
    End Function

    #End Region
End Class
End Namespace
