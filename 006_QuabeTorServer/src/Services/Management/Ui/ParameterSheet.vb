' Edits a parameter entity on two pages: General, with the name and the default value expressions,
' and the HUB input field page, with one specification editor. InitializeUi adds the pages in that
' order. Load and write copy the three values symmetrically between entity and controls. The
' window is fixed at 650 by 500.
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class ParameterSheet : Inherits EntitySheet(Of Persistency.Entities.Parameter)

#Region "Controls"
#Region "'General' page"
    Private ReadOnly Property GeneralPage_NameField As New TextField("[@ManagementService.Ui.ParameterSheet.GeneralPage.NameField.Title@]")
    ''' <summary>
    ''' The ParameterDefaultValue expression type sets which kind of expressions these default value
    ''' editors are created for.
    ''' </summary>
    Private ReadOnly Property GeneralPage_DefaultValuesField As New ExpressionsField("[@ManagementService.Ui.ParameterSheet.GeneralPage.DefaultValuesField.Title@]", ExpressionField.ExpressionType.ParameterDefaultValue)
#End Region
#Region "'HUB Input Field' Page"
    Private ReadOnly Property HubInputFieldPage_SpecificationField As New ParameterInputFieldSpecificationField
#End Region
#End Region

#Region "Construction"
    Friend Sub New(ByVal pParameter As Persistency.Entities.Parameter)
      MyBase.New(Symbol.Parameter, pParameter)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub
#End Region

#Region "Methods"
    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Pages.AddItem(New SheetPage("[@ManagementService.Ui.ParameterSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(GeneralPage_NameField)
        .Add(GeneralPage_DefaultValuesField)
      End With
      ' The second page holds only the specification editor, in its own group.
      Pages.AddItem(New SheetPage("[@ManagementService.Ui.ParameterSheet.HubInputFieldPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components.Add(HubInputFieldPage_SpecificationField)
    End Sub

    Friend Overrides Function GetWindowWidth() As Server.Ui.ComponentLength
      Return ComponentLength.FromAbsolute(650)
    End Function

    Friend Overrides Function GetWindowHeight() As Server.Ui.ComponentLength
      Return ComponentLength.FromAbsolute(500)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      GeneralPage_NameField.Text = Entity.Name
      ' ToArray hands the editor a separate array instead of the entity's collection.
      GeneralPage_DefaultValuesField.Expressions = Entity.DefaultValues.ToArray
      HubInputFieldPage_SpecificationField.Specification = Entity.InputFieldSpecification
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      Entity.Name = GeneralPage_NameField.Text
      ' ReplaceAll replaces all of the entity's default values with the edited list, so removals
      ' in the editor carry over.
      Entity.DefaultValues.ReplaceAll(GeneralPage_DefaultValuesField.Expressions)
      ' The specification is assigned back as a whole object instead of being merged field by
      ' field.
      Entity.InputFieldSpecification = HubInputFieldPage_SpecificationField.Specification
    End Sub
#End Region
  End Class
End Namespace
