' Builds the settings sheet for an UploadContentToFilesComAction entity, with three controls in a
' single untitled group on the general page. InitializeUi lays them out and then adds the
' appearance page. LoadEntityIntoUserInterface and WriteEntityFromUserInterface move the content
' reference, API key and remote path between entity and controls, each after the base class runs.
' The API key is shown as plain text in a masked field and wrapped in EncryptedString again on
' write.
Namespace Services.Management.Ui
  Friend Class UploadContentToFilesComActionSheet : Inherits ActionSheet(Of QuabeTor.Server.Persistency.Entities.UploadContentToFilesComAction)

#Region "Controls"

    Private ReadOnly Property GeneralPage_ContentReferenceEditor As New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy, ManagementServiceContext.GetCurrentParentAction)
    Private ReadOnly Property GeneralPage_ApiKeyField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.UploadContentToFilesComActionSheet.GeneralPage.ApiKeyField.Title@]")
    Private ReadOnly Property GeneralPage_RemotePathField As New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.UploadContentToFilesComActionSheet.GeneralPage.RemotePathField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)

#End Region

#Region "Initialize"

    Friend Sub New(ByVal pUploadContentToFilesComAction As QuabeTor.Server.Persistency.Entities.UploadContentToFilesComAction)
      MyBase.New(QuabeTor.Server.Ui.Symbol.Upload, pUploadContentToFilesComAction)

      Me.Initialize()
    End Sub
    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Me.Pages

        ' The page gets one group created without a title, and the chain returns that group's
        ' Components for the With block.
        With .AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.UploadContentToFilesComActionSheet.GeneralPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group).Components
          Me.GeneralPage_ContentReferenceEditor.Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
          .Add(Me.GeneralPage_ContentReferenceEditor)
          ' API key input is masked before the field is added.
          Me.GeneralPage_ApiKeyField.ObscureText = True
          .Add(Me.GeneralPage_ApiKeyField)
          .Add(Me.GeneralPage_RemotePathField)
        End With

      End With

      Me.InitializeAppearancePage()
    End Sub
    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(600)
    End Function
    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      ' The height of 360, against 700 for the Box and Google Drive sheets, suits a page that
      ' holds only three controls.
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(360)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      Me.GeneralPage_ContentReferenceEditor.Entity = Me.Entity.ContentReference
      ' The key is read through PlainText, so the field holds the unencrypted value while the
      ' sheet is open.
      Me.GeneralPage_ApiKeyField.Text = Me.Entity.ApiKey.PlainText
      Me.GeneralPage_RemotePathField.Expression = Me.Entity.RemotePath
    End Sub
    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Me.Entity.ContentReference = Me.GeneralPage_ContentReferenceEditor.GetEntity()
      ' A new EncryptedString is built from the field text on every write, even when the key was
      ' not edited.
      Me.Entity.ApiKey = QuabeTor.Server.Data.EncryptedString.FromPlainText(Me.GeneralPage_ApiKeyField.Text)
      Me.Entity.RemotePath = Me.GeneralPage_RemotePathField.Expression
    End Sub

#End Region

  End Class
End Namespace
