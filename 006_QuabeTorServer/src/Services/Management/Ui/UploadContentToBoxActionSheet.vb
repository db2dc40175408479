' Builds the settings sheet for an UploadContentToBoxAction entity and moves its values between
' the entity and the controls. The controls are created as read-only properties when the sheet is
' constructed. InitializeUi then lays them out on one general page with a connection group and a
' content group, and adds the appearance page last. LoadEntityIntoUserInterface copies entity
' values into the controls and WriteEntityFromUserInterface copies them back, each after the base
' class has done its part. Secret values sit in the text fields as plain text and are wrapped in
' EncryptedString again only when written back.
Namespace Services.Management.Ui
  Friend Class UploadContentToBoxActionSheet : Inherits ActionSheet(Of QuabeTor.Server.Persistency.Entities.UploadContentToBoxAction)

#Region "Controls"

    ''' <summary>
    ''' Each control is created once, when the sheet is constructed, and that same instance is laid
    ''' out, loaded and read back; the bracketed string is passed as the field's title.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ConnectionGroup_ClientIdField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToBoxActionSheet.GeneralPage.ConnectionGroup.ClientIdField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_ClientSecretField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToBoxActionSheet.GeneralPage.ConnectionGroup.ClientSecretField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_PublicKeyIdField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToBoxActionSheet.GeneralPage.ConnectionGroup.PublicKeyIdField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_PrivateKeyField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToBoxActionSheet.GeneralPage.ConnectionGroup.PrivateKeyField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_PassphraseIdField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToBoxActionSheet.GeneralPage.ConnectionGroup.PassphraseField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_EnterpriseIdField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToBoxActionSheet.GeneralPage.ConnectionGroup.EnterpriseIdField.Title@]")
    ''' <summary>
    ''' Built during construction, right after MyBase.New, so the action hierarchy and parent action
    ''' it receives are whatever ManagementServiceContext reports at the moment the sheet is
    ''' created.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ContentGroup_ContentReferenceEditor As New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy, ManagementServiceContext.GetCurrentParentAction)
    Private ReadOnly Property GeneralPage_ContentGroup_RemotePathField As New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.UploadContentToBoxActionSheet.GeneralPage.ContentGroup.RemotePathField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)

#End Region

#Region "Initialize"

    ''' <summary>
    ''' Visual Basic runs the property initializers right after MyBase.New, so all controls already
    ''' exist when Initialize is called below.
    ''' </summary>
    Friend Sub New(ByVal pUploadContentToBoxAction As QuabeTor.Server.Persistency.Entities.UploadContentToBoxAction)
      MyBase.New(QuabeTor.Server.Ui.Symbol.Upload, pUploadContentToBoxAction)

      Me.Initialize()
    End Sub
    ''' <summary>
    ''' Passes Nothing as the entity; how a missing entity is handled is left to ActionSheet.
    ''' </summary>
    Friend Sub New()
      Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' The base layout is built first, then the general page is appended to Pages, and
    ''' InitializeAppearancePage is called only after that.
    ''' </summary>
    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Me.Pages

        With .AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.UploadContentToSharePointActionSheet.GeneralPage.Title@]")).Components

          With .AddItem(New QuabeTor.Server.Ui.Group("[@ManagementService.Ui.UploadContentToBoxActionSheet.GeneralPage.ConnectionGroup.Title@]")).CastAs(Of QuabeTor.Server.Ui.Group).Components
            .Add(Me.GeneralPage_ConnectionGroup_ClientIdField)
            ' The ClientSecret and Passphrase fields mask their input; each setting is applied
            ' just before its field is added to the group.
            Me.GeneralPage_ConnectionGroup_ClientSecretField.ObscureText = True
            .Add(Me.GeneralPage_ConnectionGroup_ClientSecretField)
            .Add(Me.GeneralPage_ConnectionGroup_PublicKeyIdField)
            ' The private key is entered over several lines and gets FromPercentage(100) as its
            ' height; unlike the content group below, this group sets no fixed height of its own.
            Me.GeneralPage_ConnectionGroup_PrivateKeyField.Multiline = True
            Me.GeneralPage_ConnectionGroup_PrivateKeyField.Height = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
            .Add(Me.GeneralPage_ConnectionGroup_PrivateKeyField)
            Me.GeneralPage_ConnectionGroup_PassphraseIdField.ObscureText = True
            .Add(Me.GeneralPage_ConnectionGroup_PassphraseIdField)
            .Add(Me.GeneralPage_ConnectionGroup_EnterpriseIdField)
          End With

          With .AddItem(New QuabeTor.Server.Ui.Group("[@ManagementService.Ui.UploadContentToBoxActionSheet.GeneralPage.ContentGroup.Title@]")).CastAs(Of QuabeTor.Server.Ui.Group)
            ' The content group has a fixed height of 235, and the reference editor inside it
            ' spans the full width.
            .Height = QuabeTor.Server.Ui.ComponentLength.FromAbsolute(235)
            With .Components
              Me.GeneralPage_ContentGroup_ContentReferenceEditor.Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
              .Add(Me.GeneralPage_ContentGroup_ContentReferenceEditor)
              .Add(Me.GeneralPage_ContentGroup_RemotePathField)
            End With
          End With

        End With

      End With

      Me.InitializeAppearancePage()
    End Sub
    ''' <summary>
    ''' This is the same width as the other upload sheets; the height of 700, against 360 for the
    ''' Files.com sheet, makes room for six connection fields on top of the content group.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(600)
    End Function
    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(700)
    End Function

    ''' <summary>
    ''' Every value loaded here is written back in WriteEntityFromUserInterface, so a new field
    ''' needs a line in both methods as well as in InitializeUi.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      Me.GeneralPage_ConnectionGroup_ClientIdField.Text = Me.Entity.ClientId
      ' The plain text goes into the control, so the masked field holds the unencrypted secret
      ' while the sheet is open.
      Me.GeneralPage_ConnectionGroup_ClientSecretField.Text = Me.Entity.ClientSecret.PlainText
      Me.GeneralPage_ConnectionGroup_PublicKeyIdField.Text = Me.Entity.PublicKeyId
      Me.GeneralPage_ConnectionGroup_PrivateKeyField.Text = Me.Entity.PrivateKey.PlainText
      Me.GeneralPage_ConnectionGroup_PassphraseIdField.Text = Me.Entity.Passphrase.PlainText
      Me.GeneralPage_ConnectionGroup_EnterpriseIdField.Text = Me.Entity.EnterpriseId
      Me.GeneralPage_ContentGroup_ContentReferenceEditor.Entity = Me.Entity.ContentReference
      Me.GeneralPage_ContentGroup_RemotePathField.Expression = Me.Entity.RemotePath
    End Sub
    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Me.Entity.ClientId = Me.GeneralPage_ConnectionGroup_ClientIdField.Text
      ' Each secret is rebuilt from the field text with EncryptedString.FromPlainText, so a new
      ' EncryptedString replaces the old one even when the text was not changed.
      Me.Entity.ClientSecret = QuabeTor.Server.Data.EncryptedString.FromPlainText(Me.GeneralPage_ConnectionGroup_ClientSecretField.Text)
      Me.Entity.PublicKeyId = Me.GeneralPage_ConnectionGroup_PublicKeyIdField.Text
      Me.Entity.PrivateKey = QuabeTor.Server.Data.EncryptedString.FromPlainText(Me.GeneralPage_ConnectionGroup_PrivateKeyField.Text)
      Me.Entity.Passphrase = QuabeTor.Server.Data.EncryptedString.FromPlainText(Me.GeneralPage_ConnectionGroup_PassphraseIdField.Text)
      Me.Entity.EnterpriseId = Me.GeneralPage_ConnectionGroup_EnterpriseIdField.Text
      ' The content reference is taken from GetEntity() rather than from the Entity property that
      ' was set during loading.
      Me.Entity.ContentReference = Me.GeneralPage_ContentGroup_ContentReferenceEditor.GetEntity()
      Me.Entity.RemotePath = Me.GeneralPage_ContentGroup_RemotePathField.Expression
    End Sub

#End Region

  End Class
End Namespace
