' Edits a RemoveDatasourceFieldFilterRestrictionsAction through a one-page sheet with a single
' datasource-field picker. On load the action's DatasourceField goes into the picker. On write the
' chosen value is cast back to a DatasourceFieldReference, each time after the base class has done
' its own part.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class RemoveDatasourceFieldFilterRestrictionsActionSheet
    Inherits ActionSheet(Of RemoveDatasourceFieldFilterRestrictionsAction)

    Friend Sub New(pRemoveDatasourceFieldFilterRestrictionsAction As RemoveDatasourceFieldFilterRestrictionsAction)
      MyBase.New(Symbol.Filter, pRemoveDatasourceFieldFilterRestrictionsAction)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' The feature array holds only FieldFilterRestrictions, and that is the only datasource
    ''' feature this picker is given.
    ''' </summary>
    Private ReadOnly Property GeneralPage_DatasourceFieldField As New DatasourceFieldField("[@ManagementService.Ui.RemoveDatasourceFieldFilterRestrictionsActionSheet.GeneralPage.DatasourceFieldField.Title@]", New DatasourceFeature() {DatasourceFeature.FieldFilterRestrictions})

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.RemoveDatasourceFieldFilterRestrictionsActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components.Add(GeneralPage_DatasourceFieldField)

      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      ' At 775 this window is wider than the 600 used by the other single-field sheets here.
      Return ComponentLength.FromAbsolute(775)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      GeneralPage_DatasourceFieldField.Value = Entity.DatasourceField
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' CType throws if the value is of another type, while Nothing stays Nothing.
      Entity.DatasourceField = CType(GeneralPage_DatasourceFieldField.Value, DatasourceFieldReference)
    End Sub
  End Class
End Namespace
