' Edits an action that activates a theme on a datasource, using a dropdown of datasources and an
' expression field for the theme id. LoadSupportingData fills the dropdown.
' LoadEntityIntoUserInterface copies the entity's datasource and theme id into the two fields, and
' WriteEntityFromUserInterface copies them back. Each of these overrides calls its base version
' first.
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  Friend Class ActivateDatasourceThemeActionSheet : Inherits ActionSheet(Of Server.Persistency.Entities.ActivateDatasourceThemeAction)

#Region "Components"
    ''' <summary>
    ''' Items are filled in LoadSupportingData, and each item's tag holds the Datasource entity,
    ''' which load matches and write reads back.
    ''' </summary>
    Private ReadOnly _GeneralPage_DatasourceField As New DropDownField("[@ManagementService.Ui.ActivateDatasourceThemeActionSheet.GeneralPage.DatasourceField.Title@]")
    Private ReadOnly Property GeneralPage_DatasourceField As DropDownField
      Get
        Return Me._GeneralPage_DatasourceField
      End Get
    End Property

    ''' <summary>
    ''' Holds the theme id as expression text of the DefaultDynamic kind, copied to and from
    ''' Entity.ThemeId as is.
    ''' </summary>
    Private ReadOnly _GeneralPage_ThemeIdField As New ExpressionField("[@ManagementService.Ui.ActivateDatasourceThemeActionSheet.GeneralPage.ThemeIdField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
    Private ReadOnly Property GeneralPage_ThemeIdField As ExpressionField
      Get
        Return Me._GeneralPage_ThemeIdField
      End Get
    End Property
#End Region

#Region "Construction"
    ''' <summary>
    ''' Initialize runs only after the base constructor has received the symbol and the entity; the
    ''' parameterless overload passes Nothing as the entity.
    ''' </summary>
    Friend Sub New(pActivateDatasourceThemeAction As Server.Persistency.Entities.ActivateDatasourceThemeAction)
      MyBase.New(Symbol.Style, pActivateDatasourceThemeAction)

      Me.Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub
#End Region

#Region "Ui"
    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' Adds one General page with a single group holding the datasource and theme-id fields, and
      ' the appearance page is added after it.
      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ActivateDatasourceThemeActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group).Components
        .Add(Me.GeneralPage_DatasourceField)
        .Add(Me.GeneralPage_ThemeIdField)
      End With

      Me.InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280)
    End Function
#End Region

#Region "Methods"
    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      With Me.GeneralPage_DatasourceField.Items
        .Clear()

        ' Offers only datasources that report the Themes feature, sorted by name; each item uses
        ' the Id as its string value, the Name as its label and the entity as its tag.
        For Each qDatasource As Server.Persistency.Entities.Datasource In From iDatasource In Data.WorkspaceContext.GetDatasources() Where iDatasource.HasFeatures(Server.Persistency.Entities.DatasourceFeature.Themes) Order By iDatasource.Name
          .Add(New DropDownInput.DropDownItem(qDatasource.Id.ToString, qDatasource.Name, qDatasource))
        Next
      End With
      ' After the list is refilled, the first item is selected, or nothing if no datasource
      ' qualifies.
      Me.GeneralPage_DatasourceField.SelectFirstOrNone()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' Matches on the entity object stored as a tag, so the selection depends on the items
      ' LoadSupportingData put in the list.
      Me.GeneralPage_DatasourceField.SelectItemByTag(Me.Entity.Datasource)
      Me.GeneralPage_ThemeIdField.Expression = Me.Entity.ThemeId
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' With nothing selected, the Nothing default is written, leaving the action without a
      ' datasource.
      Me.Entity.Datasource = Me.GeneralPage_DatasourceField.GetSelectedTag(Of Server.Persistency.Entities.Datasource)(Nothing)
      Me.Entity.ThemeId = Me.GeneralPage_ThemeIdField.Expression
    End Sub
#End Region

  End Class

End Namespace
