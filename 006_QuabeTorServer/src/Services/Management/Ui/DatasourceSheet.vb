' Edits a datasource entity's Name through one text field. The constructor puts the field in a
' group among the child components. InitializeUi also places it in a group on a new General page.
' The Load/Write overrides copy Name between the entity and the field.
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend MustInherit Class DatasourceSheet(Of T As Persistency.Entities.Datasource) : Inherits EntitySheet(Of T)

#Region "Controls"
#Region "'General' page"
    Protected ReadOnly Property GeneralPage_NameField As New TextField("[@ManagementService.Ui.DatasourceSheet.GeneralPage.NameField.Title@]")
#End Region
#End Region

#Region "Construction"
    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Friend Sub New(ByVal pDatasource As T)
      MyBase.New(Symbol.Datasource, pDatasource)

      ChildComponents.Add(New Group)
      ChildComponents.Last.CastAs(Of Group).Components.Add(GeneralPage_NameField)
    End Sub
#End Region

#Region "Methods"
    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' After the base initialization runs, one chained statement nests the General page, its
      ' group and the name field.
      Pages.AddItem(New SheetPage("[@ManagementService.Ui.DatasourceSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components.Add(GeneralPage_NameField)
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      GeneralPage_NameField.Text = Entity.Name
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      Entity.Name = GeneralPage_NameField.Text
    End Sub
#End Region
  End Class
End Namespace
