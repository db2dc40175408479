' Edits an action that saves content to the download cache. One general page holds a content
' reference editor and expression fields for the file name and the download ID, followed by the
' shared appearance page. Loading copies the entity's three values into these controls, and
' writing copies them back after the base sheet's own fields.
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  Friend Class SaveContentToDownloadCacheActionSheet
    Inherits ActionSheet(Of Persistency.Entities.SaveContentToDownloadCacheAction)

    ''' <summary>
    ''' The download symbol is passed to the base sheet, and Initialize runs only once the action is
    ''' stored.
    ''' </summary>
    Friend Sub New(pSaveContentToDownloadCacheAction As Persistency.Entities.SaveContentToDownloadCacheAction)
      MyBase.New(Symbol.Download, pSaveContentToDownloadCacheAction)
      Me.Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()
      ' AddItem returns the added item, so the chain adds a general page and puts a new Group on
      ' it. The fields below go into that group's components.
      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SaveContentToDownloadCacheActionSheet.GeneralPage.Title@]")).Components.
        AddItem(New Group()).CastAs(Of Group).Components
        ' The editor is sized to fill the whole group before it is added.
        With Me.GeneralPage_ContentReferenceEditor
          .Width = ComponentLength.FromPercentage(100)
          .Height = ComponentLength.FromPercentage(100)
        End With
        .Add(Me.GeneralPage_ContentReferenceEditor)
        .Add(Me.GeneralPage_FileNameField)
        .Add(Me.GeneralPage_DownloadIdField)
      End With
      ' The appearance page is added after the general page, so it comes second.
      Me.InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(375)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()
      Me.GeneralPage_ContentReferenceEditor.Entity = Me.Entity.ContentReference
      Me.GeneralPage_FileNameField.Expression = Me.Entity.FileName
      Me.GeneralPage_DownloadIdField.Expression = Me.Entity.DownloadId
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()
      ' The content reference is taken from the editor's GetEntity rather than from its Entity
      ' property.
      Me.Entity.ContentReference = Me.GeneralPage_ContentReferenceEditor.GetEntity
      Me.Entity.FileName = Me.GeneralPage_FileNameField.Expression
      Me.Entity.DownloadId = Me.GeneralPage_DownloadIdField.Expression
    End Sub

#Region "GeneralPage"
    ''' <summary>
    ''' The current action hierarchy and parent action are read from the service context once, when
    ''' this sheet instance is created.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ContentReferenceEditor As New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy,
                                                                                              ManagementServiceContext.GetCurrentParentAction)
    Private ReadOnly Property GeneralPage_FileNameField As New ExpressionField("[@ManagementService.Ui.SaveContentToDownloadCacheActionSheet.GeneralPage.FileNameField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
    Private ReadOnly Property GeneralPage_DownloadIdField As New ExpressionField("[@ManagementService.Ui.SaveContentToDownloadCacheActionSheet.GeneralPage.DownloadIdField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
#End Region

  End Class

End Namespace
