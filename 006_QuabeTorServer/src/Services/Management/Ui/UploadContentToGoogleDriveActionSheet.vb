' Builds the settings sheet for an UploadContentToGoogleDriveAction entity and moves its values
' between the entity and the controls. InitializeUi places the client e-mail and the multiline
' private key in a connection group of fixed height. It then places the content reference, drive
' name, file description and remote path in a content group, and adds the appearance page last.
' LoadEntityIntoUserInterface and WriteEntityFromUserInterface each call the base class first and
' then copy the same six values in opposite directions. Only the private key is stored as an
' EncryptedString; the drive name, file description and remote path are kept as expressions.
Namespace Services.Management.Ui
  Friend Class UploadContentToGoogleDriveActionSheet : Inherits ActionSheet(Of QuabeTor.Server.Persistency.Entities.UploadContentToGoogleDriveAction)

#Region "Controls"

    Private ReadOnly Property GeneralPage_ConnectionGroup_ClientEMailField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToGoogleDriveActionSheet.GeneralPage.ConnectionGroup.ClientEMailField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_PrivateKeyField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToGoogleDriveActionSheet.GeneralPage.ConnectionGroup.PrivateKeyField.Title@]")
    Private ReadOnly Property GeneralPage_ConnectionGroup_DriveNameField As New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.UploadContentToGoogleDriveActionSheet.GeneralPage.ConnectionGroup.DriveNameField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)
    Private ReadOnly Property GeneralPage_ConnectionGroup_FileDescriptionField As New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.UploadContentToGoogleDriveActionSheet.GeneralPage.ConnectionGroup.FileDescriptionField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)
    ''' <summary>
    ''' Created during construction, so it takes the action hierarchy and parent action that
    ''' ManagementServiceContext reports when the sheet is created.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ContentGroup_ContentReferenceEditor As New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy, ManagementServiceContext.GetCurrentParentAction)
    Private ReadOnly Property GeneralPage_ContentGroup_RemotePathField As New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.UploadContentToGoogleDriveActionSheet.GeneralPage.ContentGroup.RemotePathField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)

#End Region

#Region "Initialize"

    ''' <summary>
    ''' Property initializers run right after MyBase.New, so every control exists before Initialize
    ''' is called.
    ''' </summary>
    Friend Sub New(ByVal pUploadContentToGoogleDriveAction As QuabeTor.Server.Persistency.Entities.UploadContentToGoogleDriveAction)
      MyBase.New(QuabeTor.Server.Ui.Symbol.Upload, pUploadContentToGoogleDriveAction)

      Me.Initialize()
    End Sub
    ''' <summary>
    ''' Passes Nothing, leaving a missing entity to ActionSheet.
    ''' </summary>
    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Me.Pages

        With .AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.UploadContentToGoogleDriveActionSheet.GeneralPage.Title@]")).Components
          With .AddItem(New QuabeTor.Server.Ui.Group("[@ManagementService.Ui.UploadContentToGoogleDriveActionSheet.GeneralPage.ConnectionGroup.Title@]")).CastAs(Of QuabeTor.Server.Ui.Group)
            ' The connection group is fixed at a height of 200, and the private key field inside
            ' it is given FromPercentage(100), so the key's box follows this value.
            .Height = QuabeTor.Server.Ui.ComponentLength.FromAbsolute(200)
            With .Components
              .Add(Me.GeneralPage_ConnectionGroup_ClientEMailField)
              ' The private key field is multiline so the key can span several lines; unlike the
              ' Box sheet's secret fields, it is not masked.
              Me.GeneralPage_ConnectionGroup_PrivateKeyField.Multiline = True
              Me.GeneralPage_ConnectionGroup_PrivateKeyField.Height = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
              .Add(Me.GeneralPage_ConnectionGroup_PrivateKeyField)
            End With
          End With

          With .AddItem(New QuabeTor.Server.Ui.Group("[@ManagementService.Ui.UploadContentToGoogleDriveActionSheet.GeneralPage.ContentGroup.Title@]")).CastAs(Of QuabeTor.Server.Ui.Group).Components
            Me.GeneralPage_ContentGroup_ContentReferenceEditor.Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
            .Add(Me.GeneralPage_ContentGroup_ContentReferenceEditor)
            ' The drive name and file description fields carry ConnectionGroup in their names, but
            ' they are added to the content group, after the content reference editor.
            .Add(Me.GeneralPage_ConnectionGroup_DriveNameField)
            .Add(Me.GeneralPage_ConnectionGroup_FileDescriptionField)
            .Add(Me.GeneralPage_ContentGroup_RemotePathField)
          End With

        End With

      End With

      Me.InitializeAppearancePage()
    End Sub
    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(600)
    End Function
    ''' <summary>
    ''' This is the same 600 by 700 size as the Box sheet, which also carries a multiline private
    ''' key.
    ''' </summary>
    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(700)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      Me.GeneralPage_ConnectionGroup_ClientEMailField.Text = Me.Entity.ClientEMail
      ' The private key is read through PlainText, so the multiline field shows it unencrypted.
      Me.GeneralPage_ConnectionGroup_PrivateKeyField.Text = Me.Entity.PrivateKey.PlainText
      Me.GeneralPage_ContentGroup_ContentReferenceEditor.Entity = Me.Entity.ContentReference
      Me.GeneralPage_ConnectionGroup_DriveNameField.Expression = Me.Entity.DriveName
      Me.GeneralPage_ConnectionGroup_FileDescriptionField.Expression = Me.Entity.FileDescription
      Me.GeneralPage_ContentGroup_RemotePathField.Expression = Me.Entity.RemotePath
    End Sub
    ''' <summary>
    ''' Mirrors LoadEntityIntoUserInterface field for field; a value added to one method must also
    ''' be added to the other.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Me.Entity.ClientEMail = Me.GeneralPage_ConnectionGroup_ClientEMailField.Text
      ' A fresh EncryptedString is built from the field text on each write, even when the key was
      ' not edited.
      Me.Entity.PrivateKey = QuabeTor.Server.Data.EncryptedString.FromPlainText(Me.GeneralPage_ConnectionGroup_PrivateKeyField.Text)
      Me.Entity.ContentReference = Me.GeneralPage_ContentGroup_ContentReferenceEditor.GetEntity()
      ' Expressions are copied back as they stand and are not evaluated here.
      Me.Entity.DriveName = Me.GeneralPage_ConnectionGroup_DriveNameField.Expression
      Me.Entity.FileDescription = Me.GeneralPage_ConnectionGroup_FileDescriptionField.Expression
      Me.Entity.RemotePath = Me.GeneralPage_ContentGroup_RemotePathField.Expression
    End Sub

#End Region

  End Class
End Namespace
