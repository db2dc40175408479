' Edits a datasource object subscription across four pages: general settings, custom filters,
' execution plan and file type settings. The specification editor on the general page is handed
' the file type settings editor from the last page. Its DatasourceObjectChanged event sets the
' filters editor's datasource, so the filters follow the chosen object.
' LoadEntityIntoUserInterface and WriteEntityFromUserInterface move data between the entity and
' these editors, and MaySetUser decides whether the user field is shown and whose user is loaded
' into it.
Imports QuabeTor.Server.Persistency

Namespace Ui
  Friend Class DatasourceObjectSubscriptionSheet
    Inherits EntitySheet(Of Persistency.Entities.DatasourceObjectSubscription)

#Region "Controls"

    Private WithEvents GeneralPage_NameField As New TextField("[@Core.Ui.DatasourceObjectSubscriptionSheet.GeneralPage.NameField.Title@]")
    Private WithEvents GeneralPage_UserField As New UserContainerField("[@Core.Ui.DatasourceObjectSubscriptionSheet.GeneralPage.UserField.Title@]")
    Private WithEvents GeneralPage_SpecificationEditor As New CreateReportDocumentFromDatasourceObjectSpecificationEditor(False)
    Private WithEvents FiltersPage_FiltersEditor As New FiltersEditor
    Private WithEvents ExecutionPlanPage_ExecutionPlanEditor As New ExecutionPlanEditor
    ''' <summary>
    ''' Shared with GeneralPage_SpecificationEditor through its FileTypeSettingsEditor property,
    ''' even though it is placed on the additional settings page.
    ''' </summary>
    Private WithEvents AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor As New FileTypeSettingsEditor

#End Region

#Region "Construction"

    Friend Sub New(ByVal pDatasourceObjectSubscription As Persistency.Entities.DatasourceObjectSubscription)
      MyBase.New(Symbol.Subscription, pDatasourceObjectSubscription)
      Me.Initialize()

    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()
      With Me.Pages.AddItem(New Sheet.SheetPage("[@Core.Ui.DatasourceObjectSubscriptionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(Me.GeneralPage_NameField)
        With Me.GeneralPage_UserField
          .AllowUser = True
          .AllowUserGroup = False
          ' Hidden unless MaySetUser is True; the hidden field still carries a value, which
          ' WriteEntityFromUserInterface copies to the entity.
          .Visible = Me.MaySetUser
        End With
        .Add(Me.GeneralPage_UserField)
        With Me.GeneralPage_SpecificationEditor
          .FileTypeSettingsEditor = Me.AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor
          .VerticalScrollingType = QuabeTor.Server.Ui.ControlScrollingType.Never
          .Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
        End With
        .Add(Me.GeneralPage_SpecificationEditor)

        AddHandler Me.GeneralPage_SpecificationEditor.DatasourceObjectChanged, Sub()
                                                                                 ' A selection of Nothing leaves the filters editor's
                                                                                 ' datasource as it was.
                                                                                 If (Me.GeneralPage_SpecificationEditor.GetCurrentlySelectedDatasourceObjectReference IsNot Nothing) Then Me.FiltersPage_FiltersEditor.Datasource = Me.GeneralPage_SpecificationEditor.GetCurrentlySelectedDatasourceObjectReference.Datasource
                                                                               End Sub

      End With
      With Me.Pages.AddItem(New Sheet.SheetPage("[@Core.Ui.DatasourceObjectSubscriptionSheet.FiltersPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        With Me.FiltersPage_FiltersEditor
          .Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
          .Height = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
        End With
        .Add(Me.FiltersPage_FiltersEditor)
      End With
      With Me.Pages.AddItem(New Sheet.SheetPage("[@Core.Ui.DatasourceObjectSubscriptionSheet.ExecutionPlanPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        Me.ExecutionPlanPage_ExecutionPlanEditor.Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
        .Add(Me.ExecutionPlanPage_ExecutionPlanEditor)
      End With
      With Me.Pages.AddItem(New Sheet.SheetPage("[@Core.Ui.DatasourceObjectSubscriptionSheet.AdditionalSettingsPage.Title@]")).Components.AddItem(New Group("[@Core.Ui.DatasourceObjectSubscriptionSheet.AdditionalSettingsPage.FileTypeSettingsGroup.Title@]")).CastAs(Of Group).Components
        ' The editor starts with the Unknown file type.
        Me.AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor.FileType = Io.FileType.Unknown
        .Add(Me.AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor)
      End With

    End Sub

    ''' <summary>
    ''' Fixed window of 700 by 490.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(490)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      Me.GeneralPage_NameField.Text = MyBase.Entity.Name
      If (Me.MaySetUser) Then
        Me.GeneralPage_UserField.Value = MyBase.Entity.User
      Else
        ' Without the right to set the user, the field is loaded with the current request user.
        ' Because the write copies the field back, saving assigns the subscription to that user.
        Me.GeneralPage_UserField.Value = Services.ServiceRequestContext.User
      End If
      Me.GeneralPage_SpecificationEditor.Entity = MyBase.Entity.Specification
      ' An entity without custom filters shows an empty list.
      Me.FiltersPage_FiltersEditor.Filters = If(MyBase.Entity.CustomFilters Is Nothing, New Persistency.EntityList(Of Persistency.Entities.Filter), MyBase.Entity.CustomFilters.Filters)
      Me.ExecutionPlanPage_ExecutionPlanEditor.Entity = MyBase.Entity.ExecutionPlan

    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.Entity.Name = Me.GeneralPage_NameField.Text
      MyBase.Entity.User = Me.GeneralPage_UserField.Value
      MyBase.Entity.Specification = Me.GeneralPage_SpecificationEditor.GetEntity
      ' Runs after the specification is replaced, so the title is set on the new object; the title
      ' always mirrors the name field.
      MyBase.Entity.Specification.ReportDocumentTitle = Persistency.Entities.Expression.FromConstant(Me.GeneralPage_NameField.Text)
      ' No filters are stored as Nothing, the same state that loading treats as an empty list.
      ' Otherwise a fresh collection is built, bound to the selected object's datasource, or to
      ' Nothing when no object is selected.
      If (Me.FiltersPage_FiltersEditor.Filters.Count = 0) Then
        MyBase.Entity.CustomFilters = Nothing
      Else
        MyBase.Entity.CustomFilters = New Persistency.Entities.DatasourceFilterCollection
        MyBase.Entity.CustomFilters.Datasource = If(MyBase.Entity.Specification.DatasourceObject Is Nothing, Nothing, MyBase.Entity.Specification.DatasourceObject.Datasource)
        MyBase.Entity.CustomFilters.Filters.ReplaceAll(Me.FiltersPage_FiltersEditor.Filters)
      End If
      MyBase.Entity.ExecutionPlan = Me.ExecutionPlanPage_ExecutionPlanEditor.GetEntity

    End Sub

    Private Function MaySetUser() As Boolean
      ' True only when the request comes through the management service and the user is an
      ' administrator; both conditions must hold.
      If (TypeOf Services.ServiceRequestContext.Service Is Services.Management.ManagementService) AndAlso (Services.ServiceRequestContext.User.Type = Security.UserType.Administrator) Then
        Return True
      Else
        Return False
      End If

    End Function

#End Region

  End Class
End Namespace
