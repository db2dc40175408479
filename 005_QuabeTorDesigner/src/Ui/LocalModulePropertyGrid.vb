' Binds a local module structure to the property grid: the name field is filled from it on load,
' written back on save, serves as the name editor, and the module name goes into the localized
' title.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Friend Class LocalModulePropertyGrid
    Inherits PropertyGrid

#Region "Private properties"
    Private ReadOnly Property LocalModule As LocalModuleStructure
        Get
            ' Re-evaluated on each access, so every member below works on the grid's current
            ' entity.
            Return Entity.CastAs(Of LocalModuleStructure)()
        End Get
    End Property
#End Region

#Region "Non-public methods"
    Protected Overrides Function GetTitle() As String
        Return RuntimeContext.Localize("[@Designer.Ui.LocalModulePropertyGrid.Title@]", LocalModule.Name)
    End Function

    Protected Overrides Sub LoadEntity()
        GeneralCtg_NameFld.Value = LocalModule.Name
    End Sub

    Friend Overrides Sub SaveEntity()
        LocalModule.Name = GeneralCtg_NameFld.Value
    End Sub

    Protected Overrides Function GetNameEditor() As TextPropertyGridEditor
        Return GeneralCtg_NameFld
    End Function
#End Region
End Class
End Namespace
