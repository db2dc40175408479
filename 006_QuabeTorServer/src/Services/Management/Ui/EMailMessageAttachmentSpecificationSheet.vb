' Builds the edit dialog for an e-mail attachment specification: a condition expression, a content
' reference and an attachment name, all on one general page. LoadEntityIntoUserInterface copies
' the entity's three values into the controls, and WriteEntityFromUserInterface copies them back.
' The content reference editor decides whether the name matters. Whenever its content structure
' changes, UpdateUserInterface runs again, so the name field is enabled only for a single unnamed
' file. On save, the stored name is kept or cleared to match that structure.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Namespace Services.Management.Ui
  Friend Class EMailMessageAttachmentSpecificationSheet : Inherits EntitySheet(Of EMailMessageAttachmentSpecification)
#Region "Control Definitions"
    Private ReadOnly Property GeneralPage_ConditionField As New ExpressionField("[@ManagementService.Ui.EMailMessageAttachmentSpecificationSheet.GeneralPage.ConditionField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
    ''' <summary>
    ''' Field initializers run when the sheet is constructed, so the action hierarchy and parent
    ''' action are taken from ManagementServiceContext at that moment, not when the page is shown.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ContentReferenceEditor As New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy(), ManagementServiceContext.GetCurrentParentAction())
    Private ReadOnly Property GeneralPage_NameField As New ExpressionField("[@ManagementService.Ui.EMailMessageAttachmentSpecificationSheet.GeneralPage.NameField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
#End Region

#Region "Constructors"
    Friend Sub New(pEMailMessageAttachmentSpecification As EMailMessageAttachmentSpecification)
      MyBase.New(Symbol.Attachment, pEMailMessageAttachmentSpecification)

      Initialize()
    End Sub

    Friend Sub New()
      ' Parameterless form, used when no existing specification is handed in; it delegates with
      ' Nothing in place of the entity.
      Me.New(Nothing)
    End Sub
#End Region

#Region "User Interface Construction"
    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim lGeneralPage As ComponentCollection(Of Component) = MyBase.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.EMailMessageAttachmentSpecificationSheet.GeneralPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components
      lGeneralPage.Add(Me.GeneralPage_ConditionField)
      Me.GeneralPage_ContentReferenceEditor.Width = ComponentLength.FromPercentage(100.0R)
      lGeneralPage.Add(Me.GeneralPage_ContentReferenceEditor)
      ' Re-runs UpdateUserInterface on every structure change so the name field's Enabled state
      ' follows the current choice while the user edits.
      AddHandler Me.GeneralPage_ContentReferenceEditor.ContentStructureChanged, Sub() Me.UpdateUserInterface()
      lGeneralPage.Add(Me.GeneralPage_NameField)
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(650.0R)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(360.0R)
    End Function
#End Region

#Region "Data Loading/Writing"
    Protected Overrides Sub LoadEntityIntoUserInterface()
      Me.GeneralPage_ConditionField.Expression = MyBase.Entity.Condition
      Me.GeneralPage_ContentReferenceEditor.Entity = MyBase.Entity.ContentReference
      Me.GeneralPage_NameField.Expression = MyBase.Entity.Name
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.Entity.Condition = Me.GeneralPage_ConditionField.Expression
      MyBase.Entity.ContentReference = Me.GeneralPage_ContentReferenceEditor.GetEntity()
      ' The name is written only for the two handled structures. Any other structure value leaves
      ' Entity.Name as it was.
      Select Case MyBase.Entity.ContentReference.GetContentStructure()
        Case ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
          MyBase.Entity.Name = Me.GeneralPage_NameField.Expression
        Case ContentReference.ContentReferenceContentStructure.MultipleFilesWithName
          ' Multiple files carry their own names, so the specification's name is cleared to
          ' Nothing instead of keeping a stale value from the field.
          MyBase.Entity.Name = Nothing
      End Select
    End Sub
#End Region

#Region "User Interface Updating"
    Protected Overrides Sub UpdateUserInterface()
      MyBase.UpdateUserInterface()
      ' Enabled only when the editor reports SingleFileWithoutName. For example, switching to
      ' MultipleFilesWithName disables the field, and the save then stores Nothing as the name.
      Me.GeneralPage_NameField.Enabled = (Me.GeneralPage_ContentReferenceEditor.ContentStructure = ContentReference.ContentReferenceContentStructure.SingleFileWithoutName)
    End Sub
#End Region

  End Class
End Namespace
