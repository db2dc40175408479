' Provides the edit sheet for an Amazon S3 bucket connection. It adds four text fields for region
' endpoint, access key id, secret access key and bucket name to the general group that
' ConnectionSheet builds, after its name field. Each sheet override calls its base first, so the
' name is handled before the S3 values. The secret is held on the entity as an EncryptedString,
' and only its plain text is ever shown in the field.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
Friend Class AwsS3BucketConnectionSheet
  Inherits ConnectionSheet(Of AwsS3BucketConnection)

#Region "GeneralPage"

  Private _GeneralPage_RegionEndpointField As TextField
  Private _GeneralPage_AccessKeyIdField As TextField
  Private _GeneralPage_SecretAccessKeyField As TextField
  Private _GeneralPage_BucketNameField As TextField

#End Region

#Region "GeneralPage"

  Private ReadOnly Property GeneralPage_RegionEndpointField As TextField
    Get
      Return Me._GeneralPage_RegionEndpointField
    End Get
  End Property

  Private ReadOnly Property GeneralPage_AccessKeyIdField As TextField
    Get
      Return Me._GeneralPage_AccessKeyIdField
    End Get
  End Property

  Private ReadOnly Property GeneralPage_SecretAccessKeyField As TextField
    Get
      Return Me._GeneralPage_SecretAccessKeyField
    End Get
  End Property

  Private ReadOnly Property GeneralPage_BucketNameField As TextField
    Get
      Return Me._GeneralPage_BucketNameField
    End Get
  End Property

#End Region

  Friend Sub New()
    Me.New(Nothing)
  End Sub

  Friend Sub New(pConnection As AwsS3BucketConnection)
    MyBase.New(pConnection)

    Me._GeneralPage_RegionEndpointField = New TextField("[@ManagementService.Ui.AwsS3BucketConnectionSheet.GeneralPage.RegionEndpointField.Title@]")
    Me._GeneralPage_AccessKeyIdField = New TextField("[@ManagementService.Ui.AwsS3BucketConnectionSheet.GeneralPage.AccessKeyIdField.Title@]")
    Me._GeneralPage_SecretAccessKeyField = New TextField("[@ManagementService.Ui.AwsS3BucketConnectionSheet.GeneralPage.SecretAccessKeyField.Title@]")
    Me._GeneralPage_BucketNameField = New TextField("[@ManagementService.Ui.AwsS3BucketConnectionSheet.GeneralPage.BucketNameField.Title@]")

    Me.Initialize()
  End Sub

  Protected Overrides Sub InitializeUi()
    MyBase.InitializeUi()

    ' This relies on ConnectionSheet.InitializeUi having already created the general page as the
    ' first page, with its group as the last component. The fields added here therefore appear
    ' after the name field, in this order.
    With MyBase.Pages.First.Components.Last.CastAs(Of Group).Components
      .Add(Me.GeneralPage_RegionEndpointField)
      .Add(Me.GeneralPage_AccessKeyIdField)

      ' The secret access key is masked on screen, but the field still holds the real plain text
      ' loaded from the entity.
      Me.GeneralPage_SecretAccessKeyField.ObscureText = True

      .Add(Me.GeneralPage_SecretAccessKeyField)

      .Add(Me.GeneralPage_BucketNameField)
    End With
  End Sub

  ''' <summary>
  ''' The fixed size fits the name field plus these four fields.
  ''' </summary>
  Friend Overrides Function GetWindowWidth() As ComponentLength
    Return ComponentLength.FromAbsolute(700)
  End Function

  Friend Overrides Function GetWindowHeight() As ComponentLength
    Return ComponentLength.FromAbsolute(328)
  End Function

  Protected Overrides Sub LoadEntityIntoUserInterface()
    MyBase.LoadEntityIntoUserInterface()

    Me.GeneralPage_RegionEndpointField.Text = MyBase.Entity.RegionEndpoint
    Me.GeneralPage_AccessKeyIdField.Text = MyBase.Entity.AccessKeyId
    ' The stored secret is decrypted into the field through PlainText, so editing starts from the
    ' current key.
    Me.GeneralPage_SecretAccessKeyField.Text = MyBase.Entity.SecretAccessKey.PlainText
    Me.GeneralPage_BucketNameField.Text = MyBase.Entity.BucketName
  End Sub

  Protected Overrides Sub WriteEntityFromUserInterface()
    MyBase.WriteEntityFromUserInterface()

    MyBase.Entity.RegionEndpoint = Me.GeneralPage_RegionEndpointField.Text
    MyBase.Entity.AccessKeyId = Me.GeneralPage_AccessKeyIdField.Text
    ' The secret is re-encrypted from the field text on every save, even when the user left it
    ' unchanged.
    MyBase.Entity.SecretAccessKey = EncryptedString.FromPlainText(Me.GeneralPage_SecretAccessKeyField.Text)
    MyBase.Entity.BucketName = Me.GeneralPage_BucketNameField.Text
  End Sub

End Class
End Namespace
