' A property grid for editing a parameter structure. LoadEntity copies the parameter's name,
' default values and input field specification into the grid's editors. SaveEntity writes the name
' and input field specification back. The parameter is the base class's entity, cast on each
' access, and the title is localized with its current name.
Namespace Ui
Partial Friend Class ParameterPropertyGrid
    Inherits PropertyGrid

    '+-----------------------------------------------------------------------+
    '| Accessors                                                             |
    '+-----------------------------------------------------------------------+
    Private ReadOnly Property Parameter As [QuabeTor].Interop.ParameterStructure
        Get
            ' Casts the base grid's entity on every access instead of caching it, so it always
            ' follows whatever entity the base class holds.
            Return Me.Entity.CastAs(Of [QuabeTor].Interop.ParameterStructure)
        End Get
    End Property

    '+-----------------------------------------------------------------------+
    '| Constructors                                                          |
    '+-----------------------------------------------------------------------+
    Public Sub New()
        Me.InitializeComponent()

    End Sub

    '+-----------------------------------------------------------------------+
    '| Methods                                                               |
    '+-----------------------------------------------------------------------+
    Protected Overrides Function GetTitle() As String
        Return Runtime.RuntimeContext.Localize("[@Designer.Ui.ParameterPropertyGrid.Title@]", Me.Parameter.Name)
    End Function

    Protected Overrides Sub LoadEntity()
        Me.GeneralCtg_NameFld.Value = Me.Parameter.Name
        Me.DefaultValuesCtg_DefaultValuesEdt.Value = Me.Parameter.DefaultValues
        Me.HubInputFieldCtg_InputFieldSpecificationFld.Value = Me.Parameter.InputFieldSpecification

    End Sub
    Friend Overrides Sub SaveEntity()
        Me.Parameter.Name = Me.GeneralCtg_NameFld.Value
        Me.Parameter.InputFieldSpecification = Me.HubInputFieldCtg_InputFieldSpecificationFld.Value

    End Sub

    ''' <summary>
    ''' Hands the name field to the base class through this override.
    ''' </summary>
    Protected Overrides Function GetNameEditor() As TextPropertyGridEditor
        Return Me.GeneralCtg_NameFld

    End Function

End Class
End Namespace
