' Provides the edit sheet for a save-content-to-file-system action by binding a content reference
' editor and an output path expression field to the entity. InitializeUi puts both controls in one
' group on a General page, then adds the appearance page. LoadEntityIntoUserInterface copies the
' entity's ContentReference and OutputPath into the controls, and WriteEntityFromUserInterface
' copies them back, each after the base class does its own part. The content reference editor is
' created during field initialization from ManagementServiceContext's current action hierarchy and
' parent action, so that context is read when the sheet is constructed.
Namespace Services.Management.Ui
Friend Class SaveContentToFileSystemActionSheet
  Inherits ActionSheet(Of Persistency.Entities.SaveContentToFileSystemAction)

#Region "Controls"


#Region "Page ""General"""

  Private ReadOnly _GeneralPage_ContentReferenceEditor As New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy, ManagementServiceContext.GetCurrentParentAction)

  Private ReadOnly Property GeneralPage_ContentReferenceEditor As ContentReferenceEditor
    Get
      Return _GeneralPage_ContentReferenceEditor
    End Get
  End Property

  ''' <summary>
  ''' DefaultDynamic makes the output path an expression, which is stored as-is in
  ''' Entity.OutputPath.
  ''' </summary>
  Private ReadOnly _GeneralPage_OutputPathField As New Server.Ui.ExpressionField("[@ManagementService.Ui.SaveContentToFileSystemActionSheet.GeneralPage.OutputPathField.Title@]", Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)

  Private ReadOnly Property GeneralPage_OutputPathField As Server.Ui.ExpressionField
    Get
      Return _GeneralPage_OutputPathField
    End Get
  End Property

#End Region


#End Region

#Region "Construction"

  Friend Sub New(pSaveContentToFileSystemAction As Persistency.Entities.SaveContentToFileSystemAction)
    MyBase.New(Server.Ui.Symbol.Save, pSaveContentToFileSystemAction)

    Initialize()
  End Sub

  Friend Sub New()
    ' Passes Nothing as the action to the main constructor.
    Me.New(Nothing)
  End Sub

#End Region

#Region "Event Handler"

#Region "User Interface"

  Protected Overrides Sub InitializeUi()
    MyBase.InitializeUi()

    With Pages.AddItem(New Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.SaveContentToFileSystemActionSheet.GeneralPage.Title@]")).Components.AddItem(New Server.Ui.Group).CastAs(Of Server.Ui.Group).Components
      With GeneralPage_ContentReferenceEditor
        ' The editor fills the whole group in both directions.
        .Width = Server.Ui.ComponentLength.FromPercentage(100)
        .Height = Server.Ui.ComponentLength.FromPercentage(100)
      End With
      .Add(_GeneralPage_ContentReferenceEditor)
      .Add(_GeneralPage_OutputPathField)
    End With

    InitializeAppearancePage()
  End Sub

#End Region

#End Region

#Region "Methods"

#Region "User Interface"

  ''' <summary>
  ''' The window has a fixed size of 700 by 325.
  ''' </summary>
  Friend Overrides Function GetWindowWidth() As Server.Ui.ComponentLength
    Return Server.Ui.ComponentLength.FromAbsolute(700)
  End Function

  Friend Overrides Function GetWindowHeight() As Server.Ui.ComponentLength
    Return Server.Ui.ComponentLength.FromAbsolute(325)
  End Function

  Protected Overrides Sub LoadEntityIntoUserInterface()
    MyBase.LoadEntityIntoUserInterface()

    GeneralPage_ContentReferenceEditor.Entity = Entity.ContentReference
    GeneralPage_OutputPathField.Expression = Entity.OutputPath
  End Sub

  Protected Overrides Sub WriteEntityFromUserInterface()
    MyBase.WriteEntityFromUserInterface()

    ' The reference is read back through GetEntity rather than a property.
    Entity.ContentReference = GeneralPage_ContentReferenceEditor.GetEntity
    Entity.OutputPath = GeneralPage_OutputPathField.Expression
  End Sub

#End Region

#End Region
End Class
End Namespace
