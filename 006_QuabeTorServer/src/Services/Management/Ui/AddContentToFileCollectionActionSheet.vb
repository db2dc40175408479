' Builds and runs the edit form for an action that adds content to a file collection. It puts four
' inputs into one group on a single general page, then adds the appearance page. The collection
' dropdown is filled from the current action hierarchy's collection names. Values move between the
' fields and the entity through the load and write overrides. The content editor's
' structure-changed event triggers UpdateUserInterface, which shows or hides the file name field.
Namespace Services.Management.Ui
''' <summary>
''' Edit sheet for an action that adds content to a named file collection. It can optionally replace
''' files that already have the same name.
''' </summary>
Friend Class AddContentToFileCollectionActionSheet
    Inherits ActionSheet(Of Persistency.Entities.AddContentToFileCollectionAction)

#Region "General Page"
    ''' <summary>
    ''' Its items are rebuilt in LoadSupportingData, and each item's tag is the collection name
    ''' itself, so the entity's stored name can be matched and read back by tag.
    ''' </summary>
    Private WithEvents GeneralPage_FileCollectionNameField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.AddContentToFileCollectionActionSheet.GeneralPage.FileCollectionNameField.Title@]")

    ''' <summary>
    ''' The editor gets the current action hierarchy and parent action from ManagementServiceContext
    ''' when the sheet's fields are initialized, not when the entity is loaded.
    ''' </summary>
    Private WithEvents GeneralPage_ContentReferenceEditor As New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy, ManagementServiceContext.GetCurrentParentAction)
    Private WithEvents GeneralPage_FileNameField As New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.AddContentToFileCollectionActionSheet.GeneralPage.FileNameField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)
    Private WithEvents GeneralPage_ReplaceExistingFilesWithTheSameNameField As New QuabeTor.Server.Ui.CheckboxField("[@ManagementService.Ui.AddContentToFileCollectionActionSheet.GeneralPage.ReplaceExistingFilesWithTheSameNameField.Title@]")
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The base sheet receives the folder symbol and the action, and Initialize runs only after
    ''' that base construction has finished.
    ''' </summary>
    Friend Sub New(pAddContentToFileCollectionAction As Persistency.Entities.AddContentToFileCollectionAction)
        MyBase.New(QuabeTor.Server.Ui.Symbol.Folder, pAddContentToFileCollectionAction)
        Initialize()
    End Sub

    ''' <summary>
    ''' Delegates to the main constructor with Nothing in place of an action.
    ''' </summary>
    Friend Sub New()
        Me.New(Nothing)
    End Sub
#End Region

#Region "Methods"

#Region "Initialize UI"
    Protected Overrides Sub InitializeUi()
        MyBase.InitializeUi()

        ' The With block targets the components of a group nested in a newly added page, so every
        ' field added below lands in that single group in the order of the calls.
        With Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.AddContentToFileCollectionActionSheet.GeneralPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group).Components

            .Add(GeneralPage_FileCollectionNameField)

            'Input
            GeneralPage_ContentReferenceEditor.Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
            ' The editor is set to the full width of the group before it is added.
            .Add(GeneralPage_ContentReferenceEditor)
            ' The file name field's visibility depends on the editor's content structure, so the
            ' UI is refreshed whenever that structure changes.
            AddHandler GeneralPage_ContentReferenceEditor.ContentStructureChanged, Sub() UpdateUserInterface()
            ' This field is added visible. Its visibility later follows the editor's content
            ' structure.
            .Add(GeneralPage_FileNameField)

            'Options
            .Add(GeneralPage_ReplaceExistingFilesWithTheSameNameField)
        End With

        InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
        Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
        ' The fixed window height is 385 absolute units.
        Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(265 + 120)
    End Function
#End Region

#Region "Load Supporting Data"
    Protected Overrides Sub LoadSupportingData()
        MyBase.LoadSupportingData()

        With GeneralPage_FileCollectionNameField.Items
            ' Clearing first means that repeated loads replace the list instead of appending
            ' duplicate names.
            .Clear()
            For Each lFileCollectionName As String In ManagementServiceContext.GetCurrentActionHierarchy.GetFileCollectionNames
                ' The same name is passed for all three item arguments.
                .Add(New QuabeTor.Server.Ui.DropDownInput.DropDownItem(lFileCollectionName, lFileCollectionName, lFileCollectionName))
            Next
        End With

        ' With an empty name list nothing is selected, so the write step falls back to Nothing.
        GeneralPage_FileCollectionNameField.SelectFirstOrNone()
    End Sub
#End Region

#Region "User Interface <-> Entity"
    Protected Overrides Sub LoadEntityIntoUserInterface()
        MyBase.LoadEntityIntoUserInterface()

        ' The stored collection name is matched against the item tags filled in
        ' LoadSupportingData.
        GeneralPage_FileCollectionNameField.SelectItemByTag(Entity.FileCollectionName)

        GeneralPage_ContentReferenceEditor.Entity = Entity.ContentReference
        GeneralPage_FileNameField.Expression = Entity.FileName

        GeneralPage_ReplaceExistingFilesWithTheSameNameField.Checked = Entity.ReplaceExistingFilesWithTheSameName
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
        MyBase.WriteEntityFromUserInterface()

        ' Nothing is the fallback when no item is selected.
        Entity.FileCollectionName = GeneralPage_FileCollectionNameField.GetSelectedTag(Of String)(Nothing)

        'Input
        Entity.ContentReference = GeneralPage_ContentReferenceEditor.GetEntity
        ' The file name is kept for an unnamed single file and for any unlisted structure. It
        ' becomes Nothing for multiple named files, since those files supply their own names, so
        ' any text left in the field is dropped.
        Select Case Entity.ContentReference.GetContentStructure
            Case Persistency.Entities.ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
                Entity.FileName = GeneralPage_FileNameField.Expression
            Case Persistency.Entities.ContentReference.ContentReferenceContentStructure.MultipleFilesWithName
                Entity.FileName = Nothing
            Case Else
                Entity.FileName = GeneralPage_FileNameField.Expression
        End Select

        'Options
        Entity.ReplaceExistingFilesWithTheSameName = GeneralPage_ReplaceExistingFilesWithTheSameNameField.Checked
    End Sub
#End Region

#Region "Update User Interface"
    ''' <summary>
    ''' The file name field is shown for a single file that has no name of its own. It is hidden
    ''' when the content already consists of named files. Any other structure leaves visibility as
    ''' it was.
    ''' </summary>
    Protected Overrides Sub UpdateUserInterface()
        MyBase.UpdateUserInterface()

        ' Input
        Select Case GeneralPage_ContentReferenceEditor.GetEntity.GetContentStructure
            ' The structure comes from the editor's current entity rather than from Entity, so
            ' visibility follows edits that have not been written back yet.
            Case Persistency.Entities.ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
                GeneralPage_FileNameField.Visible = True
            Case Persistency.Entities.ContentReference.ContentReferenceContentStructure.MultipleFilesWithName
                GeneralPage_FileNameField.Visible = False
        End Select
    End Sub
#End Region

#End Region

End Class
End Namespace
