' Edits one content reference through five fields: content type, content name, content path, a
' password checkbox and a password expression. The constructor stores the action hierarchy and
' parent action, and then Initialize adds the fields and hooks their change events to
' UpdateUserInterface. UpdateUserInterface shows either the name drop-down or the path field
' depending on the type, refills the name list from the action hierarchy and enables or disables
' the password controls. LoadEntityIntoUserInterface copies the entity into the fields, and
' WriteEntityFromUserInterface copies the fields back, keeping only the path or only the name.
' Setting AvailableContentTypes narrows the type list and runs the UI update again.
Namespace Services.Management.Ui
  Friend Class ContentReferenceEditor
    Inherits Server.Ui.EntityEditor(Of Server.Persistency.Entities.ContentReference)


    'Fields
    Private m_AvailableContentTypes As Persistency.Entities.ContentReference.ContentReferenceContentType() = Nothing


    'Subcontrols
    Protected ReadOnly Property ContentTypeField As Server.Ui.DropDownField = New Server.Ui.DropDownField("[@ManagementService.Ui.ContentReferenceEditor.ContentTypeField.Title@]")
    Protected ReadOnly Property ContentNameField As Server.Ui.DropDownField = New Server.Ui.DropDownField("[@ManagementService.Ui.ContentReferenceEditor.ContentNameField.Title@]")
    Protected ReadOnly Property ContentPathField As Server.Ui.ExpressionField = New Server.Ui.ExpressionField("[@ManagementService.Ui.ContentReferenceEditor.ContentPathField.Title@]", Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)
    Protected ReadOnly Property HasPasswordField As Server.Ui.CheckboxField = New Server.Ui.CheckboxField("[@ManagementService.Ui.ContentReferenceEditor.HasPasswordField.Title@]")
    Protected ReadOnly Property PasswordField As Server.Ui.ExpressionField = New Server.Ui.ExpressionField("[@ManagementService.Ui.ContentReferenceEditor.PasswordField.Title@]", Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)


    'Parents
    Protected ReadOnly Property ActionHierarchy As Server.Execution.ActionHierarchy = Nothing
    Protected ReadOnly Property ParentAction As Server.Persistency.Entities.ContainerAction = Nothing


    ''' <summary>
    ''' Raised from the type field's SelectionChanged handler after UpdateUserInterface has run, so
    ''' listeners see the refreshed fields.
    ''' </summary>
    Friend Event ContentTypeChanged()
    ''' <summary>
    ''' Always raised right after ContentTypeChanged, because the structure is derived from the
    ''' selected type.
    ''' </summary>
    Friend Event ContentStructureChanged()


    ''' <summary>
    ''' Setting Nothing refills the type field with every enum value, while any other array offers
    ''' only the given values; either way UpdateUserInterface runs so the password controls follow
    ''' the new list.
    ''' </summary>
    Friend Property AvailableContentTypes As Server.Persistency.Entities.ContentReference.ContentReferenceContentType()
      Get
        Return m_AvailableContentTypes
      End Get
      Set
        m_AvailableContentTypes = Value

        If Value Is Nothing Then
          ContentTypeField.PopulateEnumValues(Of Server.Persistency.Entities.ContentReference.ContentReferenceContentType)()
        Else
          ContentTypeField.PopulateSelectedEnumValues(Of Server.Persistency.Entities.ContentReference.ContentReferenceContentType)(Value)
        End If

        UpdateUserInterface()
      End Set
    End Property


    ''' <summary>
    ''' Derived from the selected type, falling back to ReportDocument when nothing is selected.
    ''' </summary>
    Friend ReadOnly Property ContentStructure As Server.Persistency.Entities.ContentReference.ContentReferenceContentStructure
      Get
        Return Persistency.Entities.ContentReference.GetContentStructure(ContentTypeField.GetSelectedTag(Of Server.Persistency.Entities.ContentReference.ContentReferenceContentType)(Server.Persistency.Entities.ContentReference.ContentReferenceContentType.ReportDocument))
      End Get
    End Property


    Friend Sub New(pActionHierarchy As Server.Execution.ActionHierarchy, pParentAction As Server.Persistency.Entities.ContainerAction)
      MyBase.New()
      ' Assigned before Initialize, because UpdateUserInterface, which Initialize wires to the
      ' field events, reads ActionHierarchy to fill the name list.
      _ActionHierarchy = pActionHierarchy
      _ParentAction = pParentAction

      Initialize()
      VerticalScrollingType = Server.Ui.ControlScrollingType.Never
    End Sub


    ''' <summary>
    ''' Fields are added in display order, and MyBase.Initialize runs last, once every child and
    ''' handler is in place.
    ''' </summary>
    Protected Overrides Sub Initialize()
      With ChildComponents
        'ContentTypeField
        .Add(ContentTypeField)
        AddHandler ContentTypeField.SelectionChanged, Sub()
                                                        UpdateUserInterface()

                                                        RaiseEvent ContentTypeChanged()
                                                        RaiseEvent ContentStructureChanged()
                                                      End Sub

        'ContentNameField
        .Add(ContentNameField)

        'ContentPathField
        .Add(ContentPathField)

        'HasPasswordField
        .Add(HasPasswordField)
        AddHandler HasPasswordField.CheckedChanged, Sub()
                                                      UpdateUserInterface()
                                                    End Sub

        'PasswordField
        PasswordField.Enabled = False
        .Add(PasswordField)
      End With

      MyBase.Initialize()
    End Sub


    ''' <summary>
    ''' Offers every content type except ExternalFile on the Saas edition. On that edition a user
    ''' cannot choose an external file path.
    ''' </summary>
    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      Dim contentTypes As List(Of Server.Persistency.Entities.ContentReference.ContentReferenceContentType) = Server.Data.EnumSupporter.GetAllValues(Of Persistency.Entities.ContentReference.ContentReferenceContentType)().ToList()

      If Server.Runtime.RuntimeContext.InstanceConfiguration.Edition = Server.Data.Edition.Saas Then contentTypes.Remove(Server.Persistency.Entities.ContentReference.ContentReferenceContentType.ExternalFile)
      ContentTypeField.PopulateSelectedEnumValues(Of Persistency.Entities.ContentReference.ContentReferenceContentType)(contentTypes.ToArray())
    End Sub


    ''' <summary>
    ''' Path and password expressions are loaded whatever the type, and UpdateUserInterface decides
    ''' which fields are visible.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()
      ContentTypeField.SelectItemByTag(Entity.ContentType)
      ContentNameField.SelectItemByTag(Entity.ContentName)
      ContentPathField.Expression = Entity.ContentPath
      HasPasswordField.Checked = Entity.HasPassword
      PasswordField.Expression = Entity.Password
    End Sub


    Protected Overrides Sub WriteEntityFromUserInterface()
      ' When nothing is selected, the type falls back to ReportDocument, as it does everywhere
      ' else in this class.
      Entity.ContentType = ContentTypeField.GetSelectedTag(Of Server.Persistency.Entities.ContentReference.ContentReferenceContentType)(Server.Persistency.Entities.ContentReference.ContentReferenceContentType.ReportDocument)

      ' Exactly one of path and name is kept. ExternalFile stores the path expression with an
      ' empty name. Any other type stores a Nothing path and the selected name tag, or Nothing
      ' when no name is selected.
      Select Case Entity.ContentType
        Case Server.Persistency.Entities.ContentReference.ContentReferenceContentType.ExternalFile
          Entity.ContentPath = ContentPathField.Expression
          Entity.ContentName = String.Empty

        Case Else
          Entity.ContentPath = Nothing
          Entity.ContentName = ContentNameField.GetSelectedTag(Of String)(Nothing)
      End Select

      Entity.HasPassword = HasPasswordField.Checked
      ' The password is written only while HasPassword is true, so unchecking the box discards any
      ' stored password on save.
      Entity.Password = If(Entity.HasPassword, PasswordField.Expression, Nothing)
    End Sub


    Protected Sub UpdateUserInterface()
      ' ExternalFile shows the path field and any other type shows the name drop-down, so exactly
      ' one of the two is visible.
      ContentPathField.Visible = (ContentTypeField.GetSelectedTag(Of Server.Persistency.Entities.ContentReference.ContentReferenceContentType)(Server.Persistency.Entities.ContentReference.ContentReferenceContentType.ReportDocument) = Server.Persistency.Entities.ContentReference.ContentReferenceContentType.ExternalFile)
      ContentNameField.Visible = (ContentTypeField.GetSelectedTag(Of Server.Persistency.Entities.ContentReference.ContentReferenceContentType)(Server.Persistency.Entities.ContentReference.ContentReferenceContentType.ReportDocument) <> Server.Persistency.Entities.ContentReference.ContentReferenceContentType.ExternalFile)
      ' Both password controls are visible when there is no restriction, or when the restriction
      ' includes ZippedFileCollection. For example, AvailableContentTypes = {ReportDocument} hides
      ' both.
      PasswordField.Visible = ((AvailableContentTypes Is Nothing) OrElse AvailableContentTypes.Contains(Server.Persistency.Entities.ContentReference.ContentReferenceContentType.ZippedFileCollection))
      HasPasswordField.Visible = ((AvailableContentTypes Is Nothing) OrElse AvailableContentTypes.Contains(Server.Persistency.Entities.ContentReference.ContentReferenceContentType.ZippedFileCollection))

      'fill content name field
      Dim currenContentName = ContentNameField.SelectedItem

      ' The previous selection is captured before the items are cleared, so it can be re-selected
      ' by tag after the list is rebuilt. Types not listed here, such as ExternalFile, leave the
      ' list unchanged.
      Select Case ContentTypeField.GetSelectedTag(Of Persistency.Entities.ContentReference.ContentReferenceContentType)(Persistency.Entities.ContentReference.ContentReferenceContentType.ReportDocument)
        Case Persistency.Entities.ContentReference.ContentReferenceContentType.ReportDocument

          With ContentNameField.Items
            .Clear()
            ' Each report document created in the action hierarchy adds one item, with its name
            ' used as text, value and tag.
            For Each lDocumentInfo In ActionHierarchy.GetCreatedReportDocumentInformations()
              .Add(New Server.Ui.DropDownInput.DropDownItem(lDocumentInfo.Name, lDocumentInfo.Name, lDocumentInfo.Name))
            Next
          End With

          ' The old tag is restored if there was a selection, otherwise the first item, or none
          ' when the list is empty.
          If currenContentName IsNot Nothing Then
            ContentNameField.SelectItemByTag(currenContentName.Tag)
          Else
            ContentNameField.SelectFirstOrNone()
          End If

        Case Persistency.Entities.ContentReference.ContentReferenceContentType.ZippedFileCollection,
             Persistency.Entities.ContentReference.ContentReferenceContentType.ZippedFileCollection

          With ContentNameField.Items
            .Clear()
            ' File collection names fill the list the same way, each name serving as text, value
            ' and tag.
            For Each lFileName In ActionHierarchy.GetFileCollectionNames()
              .Add(New Server.Ui.DropDownInput.DropDownItem(lFileName, lFileName, lFileName))
            Next
          End With

          If currenContentName IsNot Nothing Then
            ContentNameField.SelectItemByTag(currenContentName.Tag)
          Else
            ContentNameField.SelectFirstOrNone()
          End If

      End Select

      'Update HasPassword and Password
      If Persistency.Entities.ContentReference.SupportsPasswordProtection(ContentTypeField.GetSelectedTag(Of Persistency.Entities.ContentReference.ContentReferenceContentType)(Persistency.Entities.ContentReference.ContentReferenceContentType.ReportDocument)) = False Then
        ' A type without password protection forces the checkbox off and locks it, so
        ' WriteEntityFromUserInterface stores no password for that type.
        HasPasswordField.Checked = False
        HasPasswordField.Enabled = False
      Else
        HasPasswordField.Enabled = True
      End If

      ' This runs after the forcing above, so an unsupported type always leaves the password field
      ' disabled.
      PasswordField.Enabled = HasPasswordField.Checked
    End Sub
  End Class
End Namespace
