' Edits an action that uploads content to Amazon S3. Its settings are the content reference,
' region endpoint, access key ID, secret access key, bucket name and remote path. The overrides
' build the General page, fill the region drop-down from the SDK's region list, copy entity values
' into the fields and copy them back. Each override also calls its base implementation. The secret
' key is shown obscured and stored as an EncryptedString.
Imports Amazon
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class UploadContentToAmazonAwsS3ActionSheet
    Inherits ActionSheet(Of UploadContentToAmazonAwsS3Action)

#Region "General page"

    ''' <summary>
    ''' This initializer reads the current action hierarchy and parent action from
    ''' ManagementServiceContext when the sheet is instantiated, so that context must be set before
    ''' the sheet is created.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ContentReferenceEditor As ContentReferenceEditor = New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy, ManagementServiceContext.GetCurrentParentAction)

    Private ReadOnly Property GeneralPage_RegionEndpointField As DropDownField = New DropDownField("[@ManagementService.Ui.UploadContentToAmazonAwsS3ActionSheet.GeneralPage.RegionEndpointField.Title@]")

    Private ReadOnly Property GeneralPage_AccessKeyIdField As TextField = New TextField("[@ManagementService.Ui.UploadContentToAmazonAwsS3ActionSheet.GeneralPage.AccessKeyIdField.Title@]")

    Private ReadOnly Property GeneralPage_SecretAccessKeyField As TextField = New TextField("[@ManagementService.Ui.UploadContentToAmazonAwsS3ActionSheet.GeneralPage.SecretAccessKeyField.Title@]")

    ''' <summary>
    ''' The bucket name and remote path are DefaultDynamic expressions rather than plain text.
    ''' </summary>
    Private ReadOnly Property GeneralPage_BucketNameField As ExpressionField = New ExpressionField("[@ManagementService.Ui.UploadContentToAmazonAwsS3ActionSheet.GeneralPage.BucketNameField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

    Private ReadOnly Property GeneralPage_RemotePathField As ExpressionField = New ExpressionField("[@ManagementService.Ui.UploadContentToAmazonAwsS3ActionSheet.GeneralPage.RemotePathField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

#End Region

#Region "Construction"

    Friend Sub New(pUploadContentToAmazonAwsS3Action As UploadContentToAmazonAwsS3Action)
      MyBase.New(Symbol.AmazonAws, pUploadContentToAmazonAwsS3Action)

      ' Runs after the base constructor and the property initializers, so every field already
      ' exists when the UI is built.
      Me.Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "User interface initialization"

    Protected Overrides Sub InitializeUi()
      Dim lFormComponents As ComponentCollection(Of Component)

      MyBase.InitializeUi()

      lFormComponents = Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.UploadContentToAmazonAwsS3ActionSheet.GeneralPage.Title@]")).
        Components.AddItem(New Group).CastAs(Of Group).Components

      Me.GeneralPage_ContentReferenceEditor.Width = ComponentLength.FromPercentage(100)
      lFormComponents.Add(Me.GeneralPage_ContentReferenceEditor)
      lFormComponents.Add(Me.GeneralPage_RegionEndpointField)
      lFormComponents.Add(Me.GeneralPage_AccessKeyIdField)
      ' Obscures the secret key on screen; the field still holds the plain text.
      Me.GeneralPage_SecretAccessKeyField.ObscureText = True
      lFormComponents.Add(Me.GeneralPage_SecretAccessKeyField)
      lFormComponents.Add(Me.GeneralPage_BucketNameField)
      lFormComponents.Add(Me.GeneralPage_RemotePathField)

      ' Adds the appearance page after the General page.
      Me.InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(465)
    End Function

#End Region

#Region "Load supporting data"

    Protected Overrides Sub LoadSupportingData()
      With Me.GeneralPage_RegionEndpointField
        .Items.Clear()
        ' Sorts regions by display name and uses SystemName as both value and tag; SystemName is
        ' what the entity stores.
        For Each lDbDriver In From qRegionEndpoint In RegionEndpoint.EnumerableAllRegions Order By qRegionEndpoint.DisplayName
          .Items.Add(New DropDownInput.DropDownItem(lDbDriver.SystemName, lDbDriver.DisplayName, lDbDriver.SystemName))
        Next
        ' Starts with the first region selected, or with nothing if the list is empty.
        .SelectFirstOrNone()
      End With

      MyBase.LoadSupportingData()
    End Sub

#End Region

#Region "Load entity into user interface"

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      Me.GeneralPage_ContentReferenceEditor.Entity = Me.Entity.ContentReference
      ' Matches the stored SystemName against the item tags set in LoadSupportingData.
      Me.GeneralPage_RegionEndpointField.SelectItemByTag(Me.Entity.RegionEndpoint)
      Me.GeneralPage_AccessKeyIdField.Text = Me.Entity.AccessKeyId
      ' The field receives the decrypted plain text of the stored secret.
      Me.GeneralPage_SecretAccessKeyField.Text = Me.Entity.SecretAccessKey.PlainText
      Me.GeneralPage_BucketNameField.Expression = Me.Entity.BucketName
      Me.GeneralPage_RemotePathField.Expression = Me.Entity.RemotePath
    End Sub

#End Region

#Region "Write entity from user interface"

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Me.Entity.ContentReference = Me.GeneralPage_ContentReferenceEditor.GetEntity
      ' Yields Nothing when no region is selected.
      Me.Entity.RegionEndpoint = Me.GeneralPage_RegionEndpointField.GetSelectedTag(Of String)(Nothing)
      Me.Entity.AccessKeyId = Me.GeneralPage_AccessKeyIdField.Text
      ' Each write encrypts the field's current text again into a new EncryptedString.
      Me.Entity.SecretAccessKey = Data.EncryptedString.FromPlainText(Me.GeneralPage_SecretAccessKeyField.Text)
      Me.Entity.BucketName = Me.GeneralPage_BucketNameField.Expression
      Me.Entity.RemotePath = Me.GeneralPage_RemotePathField.Expression
    End Sub

#End Region

  End Class
End Namespace
