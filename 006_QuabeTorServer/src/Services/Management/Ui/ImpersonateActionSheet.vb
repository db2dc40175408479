' Provides the edit sheet for an impersonate action. The user picks a datasource that supports
' impersonation, then an identity type that datasource supports, then expressions for the user
' directory and user id. Changing the datasource rebuilds the identity-type choices. The chosen
' identity type turns the directory field on or off. On save, the directory expression is kept
' only for subject or account identifiers. An appearance page follows the general page.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
Friend Class ImpersonateActionSheet
  Inherits ActionSheet(Of ImpersonateAction)

#Region "GeneralPage"

  Private _GeneralPage_DatasourceField As DropDownField
  Private _GeneralPage_IdentityTypeField As DropDownField
  Private _GeneralPage_UserDirectoryField As ExpressionField
  Private _GeneralPage_UserIdField As ExpressionField

#End Region

#Region "GeneralPage"

  Private ReadOnly Property GeneralPage_DatasourceField As DropDownField
    Get
      Return Me._GeneralPage_DatasourceField
    End Get
  End Property

  Private ReadOnly Property GeneralPage_IdentityTypeField As DropDownField
    Get
      Return Me._GeneralPage_IdentityTypeField
    End Get
  End Property

  Private ReadOnly Property GeneralPage_UserDirectoryField As ExpressionField
    Get
      Return Me._GeneralPage_UserDirectoryField
    End Get
  End Property

  Private ReadOnly Property GeneralPage_UserIdField As ExpressionField
    Get
      Return Me._GeneralPage_UserIdField
    End Get
  End Property

#End Region

  Friend Sub New(pImpersonateAction As ImpersonateAction)
    MyBase.New(Symbol.User, pImpersonateAction)

    Me._GeneralPage_DatasourceField = New DropDownField("[@ManagementService.Ui.ImpersonateActionSheet.GeneralPage.DatasourceField.Title@]")
    Me._GeneralPage_IdentityTypeField = New DropDownField("[@ManagementService.Ui.ImpersonateActionSheet.GeneralPage.IdentityTypeField.Title@]")
    ' Both identity fields take dynamic expressions rather than plain text, and are stored on the
    ' entity as Expression values.
    Me._GeneralPage_UserDirectoryField = New ExpressionField("[@ManagementService.Ui.ImpersonateActionSheet.GeneralPage.UserDirectoryField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
    Me._GeneralPage_UserIdField = New ExpressionField("[@ManagementService.Ui.ImpersonateActionSheet.GeneralPage.UserIdField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

    Me.Initialize()
  End Sub

  Friend Sub New()
    Me.New(Nothing)
  End Sub

  Protected Overrides Sub InitializeUi()
    Dim vGeneralPage As Sheet.SheetPage = Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ImpersonateActionSheet.GeneralPage.Title@]"))
    Dim vGeneralPage_GeneralGroup As Group = vGeneralPage.Components.AddItem(New Group).CastAs(Of Group)

    With vGeneralPage_GeneralGroup.Components
      .Add(Me.GeneralPage_DatasourceField)

      ' The identity-type list is cleared on every datasource change. If no datasource is
      ' selected, it stays empty; otherwise it is refilled with that datasource's supported
      ' identity types.
      AddHandler Me.GeneralPage_DatasourceField.SelectionChanged, Sub()
                                                                    Dim vDatasource As Datasource = Me.GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)(Nothing)

                                                                    Me.GeneralPage_IdentityTypeField.Items.Clear()

                                                                    If (vDatasource IsNot Nothing) Then
                                                                      Me.GeneralPage_IdentityTypeField.PopulateSelectedEnumValues(vDatasource.GetSupportedIdentityTypes)
                                                                    End If
                                                                  End Sub

      .Add(Me.GeneralPage_IdentityTypeField)

      AddHandler Me.GeneralPage_IdentityTypeField.SelectionChanged, Sub()
                                                                      ' When nothing is selected the value falls back to
                                                                      ' SubjectOrAccountIdentifier, which leaves the
                                                                      ' directory field enabled.
                                                                      Dim vIdentityType As DatasourceIdentityType = Me.GeneralPage_IdentityTypeField.GetSelectedTag(Of DatasourceIdentityType)(DatasourceIdentityType.SubjectOrAccountIdentifier)

                                                                      ' Only these two identity types change the directory
                                                                      ' field. Any other value leaves its enabled state as
                                                                      ' it was.
                                                                      If (vIdentityType = DatasourceIdentityType.EMailAddress) Then
                                                                        Me.GeneralPage_UserDirectoryField.Enabled = False
                                                                      End If

                                                                      If (vIdentityType = DatasourceIdentityType.SubjectOrAccountIdentifier) Then
                                                                        Me.GeneralPage_UserDirectoryField.Enabled = True
                                                                      End If
                                                                    End Sub

      .Add(Me.GeneralPage_UserDirectoryField)
      .Add(Me.GeneralPage_UserIdField)
    End With

    ' The appearance page is added after the general page, which keeps the general page first.
    Me.InitializeAppearancePage()
  End Sub

  Friend Overrides Function GetWindowWidth() As ComponentLength
    Return ComponentLength.FromAbsolute(700)
  End Function

  Friend Overrides Function GetWindowHeight() As ComponentLength
    Return ComponentLength.FromAbsolute(290)
  End Function

  ''' <summary>
  ''' Only datasources that have the Impersonation feature are offered, sorted by name. The
  ''' datasource id string is the item key and the entity is the tag.
  ''' </summary>
  Protected Overrides Sub LoadSupportingData()
    Me.GeneralPage_DatasourceField.Items.Clear()

    For Each vDatasource In WorkspaceContext.GetDatasources.Select(Function(qDatasource) qDatasource).OrderBy(Function(qDatasource) qDatasource.Name)
      If (vDatasource.HasFeatures(DatasourceFeature.Impersonation)) Then
        Me.GeneralPage_DatasourceField.Items.Add(New DropDownInput.DropDownItem(vDatasource.Id.ToString, vDatasource.Name, vDatasource))
      End If
    Next

    ' The first datasource is preselected when there is at least one. With none, the field is left
    ' without a selection.
    Me.GeneralPage_DatasourceField.SelectFirstOrNone()
  End Sub

  Protected Overrides Sub LoadEntityIntoUserInterface()
    MyBase.LoadEntityIntoUserInterface()

    ' The datasource is selected before the identity type, because the identity-type choices come
    ' from the chosen datasource's supported types.
    Me.GeneralPage_DatasourceField.SelectItemByTag(MyBase.Entity.Datasource)
    Me.GeneralPage_IdentityTypeField.SelectItemByTag(MyBase.Entity.IdentityType)
    Me.GeneralPage_UserDirectoryField.Expression = MyBase.Entity.UserDirectory
    Me.GeneralPage_UserIdField.Expression = MyBase.Entity.UserId
  End Sub

  Protected Overrides Sub WriteEntityFromUserInterface()
    MyBase.WriteEntityFromUserInterface()

    MyBase.Entity.Datasource = Me.GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)(Nothing)
    ' An empty identity-type selection is saved as SubjectOrAccountIdentifier, matching the
    ' fallback the selection handler uses.
    MyBase.Entity.IdentityType = Me.GeneralPage_IdentityTypeField.GetSelectedTag(Of DatasourceIdentityType)(DatasourceIdentityType.SubjectOrAccountIdentifier)

    ' For example, with EMailAddress selected, the directory is saved as an empty constant and any
    ' expression left in the disabled field is discarded.
    If (MyBase.Entity.IdentityType = DatasourceIdentityType.SubjectOrAccountIdentifier) Then
      MyBase.Entity.UserDirectory = Me.GeneralPage_UserDirectoryField.Expression
    Else
      MyBase.Entity.UserDirectory = Expression.FromConstant(String.Empty)
    End If

    MyBase.Entity.UserId = Me.GeneralPage_UserIdField.Expression
  End Sub

End Class
End Namespace
