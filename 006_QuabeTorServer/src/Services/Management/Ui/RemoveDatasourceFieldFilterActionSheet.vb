' Edits a remove-datasource-field-filter action through a single field that picks a datasource
' field. The field is limited to datasources with the Filterable feature. Loading and writing
' first let the ActionSheet base handle the settings common to all actions. Only then is the field
' reference copied between the entity and the control.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Namespace Services.Management.Ui
  Friend Class RemoveDatasourceFieldFilterActionSheet : Inherits ActionSheet(Of RemoveDatasourceFieldFilterAction)
#Region "Control Definitions"
    ''' <summary>
    ''' Passing DatasourceFeature.Filterable restricts the choices to datasources whose fields can
    ''' carry filters.
    ''' </summary>
    Private ReadOnly Property GeneralPage_DatasourceFieldField As New DatasourceFieldField("[@ManagementService.Ui.RemoveDatasourceFieldFilterActionSheet.GeneralPage.DatasourceFieldField.Title@]", New DatasourceFeature() {DatasourceFeature.Filterable})
#End Region

#Region "Constructors"
    Friend Sub New(pRemoveDatasourceFieldFilterAction As RemoveDatasourceFieldFilterAction)
      MyBase.New(Symbol.Filter, pRemoveDatasourceFieldFilterAction)

      Initialize() 'NOTE: Needs to be calles inside the constructor of the real class (otherwise, the constructor of a possible derived class would be called only after the initialization has been finished)
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub
#End Region

#Region "User Interface Construction"
    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim lGeneralPage As ComponentCollection(Of Component) = MyBase.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.RemoveDatasourceFieldFilterActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components
      lGeneralPage.Add(Me.GeneralPage_DatasourceFieldField)

      ' Adds the appearance page after the general page.
      MyBase.InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(775.0R)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280.0R)
    End Function
#End Region

#Region "Data Loading/Writing"
    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      Me.GeneralPage_DatasourceFieldField.Value = MyBase.Entity.DatasourceField
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' The field's Value is cast to DatasourceFieldReference before it is stored on the entity.
      MyBase.Entity.DatasourceField = CType(Me.GeneralPage_DatasourceFieldField.Value, DatasourceFieldReference)
    End Sub
#End Region

  End Class
End Namespace
