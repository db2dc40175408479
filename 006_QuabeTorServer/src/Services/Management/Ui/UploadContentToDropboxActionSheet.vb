' Edits an UploadContentToDropboxAction in a sheet with a general page and an appearance page. The
' general page holds a Dropbox connection editor whose AccountId and RefreshToken map onto the
' action. It also holds a content reference and a remote path expression.
' LoadEntityIntoUserInterface and WriteEntityFromUserInterface copy these four values each way
' after the base class handles its own.
Option Strict On
Option Explicit On
Option Infer Off

Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  Friend Class UploadContentToDropboxActionSheet
    Inherits ActionSheet(Of UploadContentToDropboxAction)

    Private ReadOnly _GeneralPage_ConnectionGroup_Editor As DropboxConnectionEditor = New DropboxConnectionEditor

    Private ReadOnly Property GeneralPage_ConnectionGroup_Editor As DropboxConnectionEditor
      Get
        Return _GeneralPage_ConnectionGroup_Editor
      End Get
    End Property

    ''' <summary>
    ''' Built while the field initializes, from ManagementServiceContext, so the sheet must be
    ''' created while that context has a current action hierarchy and parent. DirectCast throws
    ''' InvalidCastException if the current parent action is not a ContainerAction.
    ''' </summary>
    Private ReadOnly _GeneralPage_ContentGroup_ContentReferenceEditor As ContentReferenceEditor = New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy(), DirectCast(ManagementServiceContext.GetCurrentParentAction(), ContainerAction))

    Private ReadOnly Property GeneralPage_ContentGroup_ContentReferenceEditor As ContentReferenceEditor
      Get
        Return _GeneralPage_ContentGroup_ContentReferenceEditor
      End Get
    End Property

    ''' <summary>
    ''' The remote path is kept as an expression rather than a literal string.
    ''' </summary>
    Private ReadOnly _GeneralPage_ContentGroup_RemotePathField As ExpressionField = New ExpressionField("[@ManagementService.Ui.UploadContentToDropboxActionSheet.GeneralPage.ContentGroup.RemotePathField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

    Private ReadOnly Property GeneralPage_ContentGroup_RemotePathField As ExpressionField
      Get
        Return _GeneralPage_ContentGroup_RemotePathField
      End Get
    End Property

    Friend Sub New(pUploadContentToDropboxAction As UploadContentToDropboxAction)

      MyBase.New(Symbol.Dropbox, pUploadContentToDropboxAction)

      Initialize()

    End Sub

    Friend Sub New()

      Me.New(Nothing)

    End Sub

    Protected Overrides Sub InitializeUi()

      MyBase.InitializeUi()

      ' General page
      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.UploadContentToDropboxActionSheet.GeneralPage.Title@]")).Components

        ' -- Connection
        With .AddItem(New Group("[@ManagementService.Ui.UploadContentToDropboxActionSheet.GeneralPage.ConnectionGroup.Title@]")).CastAs(Of Group)

          ' Fixed height of 135 for the connection group; the content group is given no explicit
          ' height.
          .Height = ComponentLength.FromAbsolute(135)

          .Components.Add(GeneralPage_ConnectionGroup_Editor)

        End With

        ' -- Content
        With .AddItem(New Group("[@ManagementService.Ui.UploadContentToDropboxActionSheet.GeneralPage.ContentGroup.Title@]")).CastAs(Of Group).Components

          ' Full width so the content reference editor spans the group.
          GeneralPage_ContentGroup_ContentReferenceEditor.Width = ComponentLength.FromPercentage(100)
          .Add(GeneralPage_ContentGroup_ContentReferenceEditor)

          .Add(GeneralPage_ContentGroup_RemotePathField)

        End With

      End With

      ' The appearance page is added after the general page, and UpdateUserInterface runs only
      ' once the whole layout exists.
      InitializeAppearancePage()

      UpdateUserInterface()

    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()

      MyBase.LoadEntityIntoUserInterface()

      ' Only the account id and refresh token pass between the connection editor and the action.
      GeneralPage_ConnectionGroup_Editor.AccountId = Entity.AccountId
      GeneralPage_ConnectionGroup_Editor.RefreshToken = Entity.RefreshToken

      GeneralPage_ContentGroup_ContentReferenceEditor.Entity = Entity.ContentReference
      GeneralPage_ContentGroup_RemotePathField.Expression = Entity.RemotePath

    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()

      MyBase.WriteEntityFromUserInterface()

      Entity.AccountId = GeneralPage_ConnectionGroup_Editor.AccountId
      Entity.RefreshToken = GeneralPage_ConnectionGroup_Editor.RefreshToken

      Entity.ContentReference = GeneralPage_ContentGroup_ContentReferenceEditor.GetEntity()
      Entity.RemotePath = GeneralPage_ContentGroup_RemotePathField.Expression

    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength

      ' Fixed window size of 600 by 555.
      Return ComponentLength.FromAbsolute(600)

    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength

      Return ComponentLength.FromAbsolute(555)

    End Function

  End Class

End Namespace
