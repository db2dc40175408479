' Edits a ClickDatasourceButtonAction through a one-page sheet that holds a single
' datasource-object picker. LoadEntityIntoUserInterface copies the action's Button reference into
' the picker. WriteEntityFromUserInterface casts the picker's value back onto the action. Each of
' the two runs only after the base class has handled its own part.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class ClickDatasourceButtonActionSheet
    Inherits ActionSheet(Of ClickDatasourceButtonAction)

    Friend Sub New(pClickDatasourceButtonAction As ClickDatasourceButtonAction)
      MyBase.New(Symbol.Datasource, pClickDatasourceButtonAction)

      ' VB runs the property initializers once MyBase.New returns, so the button field below
      ' already exists when Initialize is called here.
      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' The selector is built with the SupportsClicking feature type, which is the only feature type
    ''' this sheet hands to the field.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ButtonField As New DatasourceObjectField("[@ManagementService.Ui.ClickDatasourceButtonActionSheet.GeneralPage.ButtonField.Title@]", New DatasourceObjectSelector(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' AddItem returns the page it added, and then the group as a general component; CastAs turns
      ' that into a Group so the field can go into its Components.
      Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ClickDatasourceButtonActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components.Add(GeneralPage_ButtonField)

      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      GeneralPage_ButtonField.Value = Entity.Button
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' CType throws if the value is some other type, while a Nothing value passes through as
      ' Nothing.
      Entity.Button = CType(GeneralPage_ButtonField.Value, DatasourceObjectReference)
    End Sub
  End Class
End Namespace
