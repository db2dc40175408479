' Edits a report element group's name, condition and preparation actions in a property grid.
' LoadEntity copies all three values from the group into their editors, and SaveEntity writes the
' name and condition back. Every member reaches the group through ElementGroup.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Ui
Imports QuabeTor.Interop

Namespace Ui
Class ReportElementGroupPropertyGrid

    Private ReadOnly Property ElementGroup As ReportElementGroupStructure
        Get
            ' Casts Entity on every read, so each call works on whatever entity the grid currently
            ' holds.
            Return Entity.CastAs(Of ReportElementGroupStructure)()
        End Get
    End Property

    Protected Overrides Function GetTitle() As String
        ' The group's name is the single argument that fills the localized title template.
        Return RuntimeContext.Localize("[@Designer.Ui.ReportElementGroupPropertyGrid.Title@]", New String() {ElementGroup.Name})
    End Function

    Protected Overrides Sub LoadEntity()
        GeneralCtg_NameFld.Value = ElementGroup.Name
        GeneralCtg_ConditionFld.Value = ElementGroup.Condition
        PreparationActionsCtg_PreparationActionsEdt.Value = ElementGroup.PreparationActions
    End Sub

    Friend Overrides Sub SaveEntity()
        ElementGroup.Name = GeneralCtg_NameFld.Value
        ElementGroup.Condition = GeneralCtg_ConditionFld.Value
    End Sub

    Protected Overrides Function GetNameEditor() As TextPropertyGridEditor
        ' This is the same field that LoadEntity fills and SaveEntity reads for the group name.
        Return GeneralCtg_NameFld
    End Function

End Class
End Namespace
