' Shows and edits the name of a ReportTemplateStructure entity in a property grid. LoadEntity
' copies the name into GeneralCtg_NameFld, and SaveEntity writes the field back. The grid title is
' localised with the current name.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Partial Class ReportTemplatePropertyGrid
    Private ReadOnly Property ReportTemplate() As ReportTemplateStructure
        Get
            ' The grid's Entity is read as a ReportTemplateStructure on every access rather than
            ' stored.
            Return Me.Entity.CastAs(Of ReportTemplateStructure)()
        End Get
    End Property

    Protected Overrides Function GetTitle() As String
        Return RuntimeContext.Localize(
            "[@Designer.Ui.ReportTemplatePropertyGrid.Title@]",
            Me.ReportTemplate.Name
        )
    End Function

    Protected Overrides Sub LoadEntity()
        Me.GeneralCtg_NameFld.Value = Me.ReportTemplate.Name
    End Sub

    Friend Overrides Sub SaveEntity()
        Me.ReportTemplate.Name = Me.GeneralCtg_NameFld.Value
    End Sub

    Protected Overrides Function GetNameEditor() As TextPropertyGridEditor
        Return Me.GeneralCtg_NameFld
    End Function
End Class
End Namespace
