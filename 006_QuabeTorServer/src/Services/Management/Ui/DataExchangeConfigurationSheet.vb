' Edits the single data exchange configuration on a sheet with one general page. The page holds a
' target type drop-down, one settings editor per target type and a language drop-down. The
' constructor reads the configuration and hands it to the base sheet. `LoadSupportingData` fills
' both drop-downs from the repository and the instance edition, and `LoadEntityIntoUserInterface`
' copies the entity into the fields. `WriteEntityFromUserInterface` copies the fields back,
' keeping only the chosen type's settings. The `SelectionChanged` handler keeps exactly the editor
' for the chosen type visible.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.DropDownInput

Namespace Services.Management.Ui

  ''' <summary>
  ''' The inherited `Entity` is the `DataExchangeConfiguration` that the load and write overrides
  ''' below copy between the stored record and the fields.
  ''' </summary>
  Friend Class DataExchangeConfigurationSheet
    Inherits QuabeTor.Server.Ui.EntitySheet(Of Persistency.Entities.DataExchangeConfiguration)

    ''' <summary>
    ''' Each item's tag is a `DataExchangeDatabaseType` value, and that tag decides both which
    ''' editor is visible and which settings `WriteEntityFromUserInterface` keeps.
    ''' </summary>
    Private ReadOnly Property GeneralPage_DatabaseTypeField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.DataExchangeConfigurationSheet.GeneralPage.DatabaseTypeField.Title@]")
    ''' <summary>
    ''' At most one of these four type-specific inputs is visible at a time, chosen by the type
    ''' drop-down.
    ''' </summary>
    Private ReadOnly Property GeneralPage_MicrosoftSqlServerDatabaseConnectionConfigurationEditor As New MicrosoftSqlServerDatabaseConnectionConfigurationEditor()
    Private ReadOnly Property GeneralPage_MySqlDatabaseConnectionConfigurationEditor As New MySqlDatabaseConnectionConfigurationEditor()
    ''' <summary>
    ''' Used only for the `FileSystem` type, which the drop-down offers only in the `OnPremise`
    ''' edition.
    ''' </summary>
    Private ReadOnly Property GeneralPage_FileSystemDirectoryPathField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.DataExchangeConfigurationSheet.GeneralPage.FileSystemDirectoryPathField.Title@]")
    Private ReadOnly Property GeneralPage_OdbcConnectionConfigurationEditor As New OdbcDataExchangeConnectionConfigurationEditor()
    ''' <summary>
    ''' Item tags are `Language` entities, so selection and reading work on entity objects rather
    ''' than ids.
    ''' </summary>
    Private ReadOnly Property GeneralPage_LanguageField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.DataExchangeConfigurationSheet.GeneralPage.LanguageField.Title@]")

    Friend Sub New()
      ' In Visual Basic, the field-backed properties above are initialized only after `MyBase.New`
      ' returns, so `Initialize` has to follow it rather than rely on the base constructor.
      MyBase.New(QuabeTor.Server.Ui.Symbol.DataExchange, DataExchangeConfiguration.Read())
      Initialize()
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()
      ' Adds the page, puts a group on it and opens the group's component list. `CastAs` turns the
      ' added item back into a `Group` so its `Components` can be reached.
      With Me.Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.DataExchangeConfigurationSheet.GeneralPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group)().Components
        .Add(GeneralPage_DatabaseTypeField)
        ' Maps every selection to exactly one visible input; any tag not listed below hides all
        ' four.
        AddHandler GeneralPage_DatabaseTypeField.SelectionChanged, Sub()
                                                                     ' An empty selection yields `None` and falls into
                                                                     ' `Case Else`. Picking `Odbc`, for example, shows
                                                                     ' only the ODBC editor.
                                                                     Select Case GeneralPage_DatabaseTypeField.GetSelectedTag(DataExchangeConfiguration.DataExchangeDatabaseType.None)
                                                                       Case DataExchangeConfiguration.DataExchangeDatabaseType.MicrosoftSqlServerDatabase
                                                                         Me.GeneralPage_MicrosoftSqlServerDatabaseConnectionConfigurationEditor.Visible = True
                                                                         Me.GeneralPage_MySqlDatabaseConnectionConfigurationEditor.Visible = False
                                                                         Me.GeneralPage_FileSystemDirectoryPathField.Visible = False
                                                                         Me.GeneralPage_OdbcConnectionConfigurationEditor.Visible = False
                                                                       Case DataExchangeConfiguration.DataExchangeDatabaseType.MySqlDatabase
                                                                         Me.GeneralPage_MicrosoftSqlServerDatabaseConnectionConfigurationEditor.Visible = False
                                                                         Me.GeneralPage_MySqlDatabaseConnectionConfigurationEditor.Visible = True
                                                                         Me.GeneralPage_FileSystemDirectoryPathField.Visible = False
                                                                         Me.GeneralPage_OdbcConnectionConfigurationEditor.Visible = False
                                                                       Case DataExchangeConfiguration.DataExchangeDatabaseType.FileSystem
                                                                         Me.GeneralPage_MicrosoftSqlServerDatabaseConnectionConfigurationEditor.Visible = False
                                                                         Me.GeneralPage_MySqlDatabaseConnectionConfigurationEditor.Visible = False
                                                                         Me.GeneralPage_FileSystemDirectoryPathField.Visible = True
                                                                         Me.GeneralPage_OdbcConnectionConfigurationEditor.Visible = False
                                                                       Case DataExchangeConfiguration.DataExchangeDatabaseType.Odbc
                                                                         Me.GeneralPage_MicrosoftSqlServerDatabaseConnectionConfigurationEditor.Visible = False
                                                                         Me.GeneralPage_MySqlDatabaseConnectionConfigurationEditor.Visible = False
                                                                         Me.GeneralPage_FileSystemDirectoryPathField.Visible = False
                                                                         Me.GeneralPage_OdbcConnectionConfigurationEditor.Visible = True
                                                                       ' Covers `None` as well as any value without its own
                                                                       ' editor.
                                                                       Case Else
                                                                         Me.GeneralPage_MicrosoftSqlServerDatabaseConnectionConfigurationEditor.Visible = False
                                                                         Me.GeneralPage_MySqlDatabaseConnectionConfigurationEditor.Visible = False
                                                                         Me.GeneralPage_FileSystemDirectoryPathField.Visible = False
                                                                         Me.GeneralPage_OdbcConnectionConfigurationEditor.Visible = False
                                                                     End Select
                                                                   End Sub
        ' All four inputs start hidden, so no type-specific input shows until the drop-down holds
        ' a type that has one.
        Me.GeneralPage_MicrosoftSqlServerDatabaseConnectionConfigurationEditor.Visible = False
        .Add(Me.GeneralPage_MicrosoftSqlServerDatabaseConnectionConfigurationEditor)
        Me.GeneralPage_MySqlDatabaseConnectionConfigurationEditor.Visible = False
        .Add(Me.GeneralPage_MySqlDatabaseConnectionConfigurationEditor)
        Me.GeneralPage_FileSystemDirectoryPathField.Visible = False
        .Add(Me.GeneralPage_FileSystemDirectoryPathField)
        Me.GeneralPage_OdbcConnectionConfigurationEditor.Visible = False
        .Add(Me.GeneralPage_OdbcConnectionConfigurationEditor)
        ' Added last and never hidden, so the language choice shows for every target type.
        .Add(GeneralPage_LanguageField)
      End With
      ' Opens the sheet on the first page, which is the general page added above.
      MyBase.SelectedPage = MyBase.Pages.First
    End Sub

    ''' <summary>
    ''' The window has a fixed absolute size of 750 by 530.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(750.0R)
    End Function

    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(530.0R)
    End Function

    ''' <summary>
    ''' Fills both drop-downs. Their items have to exist before `SelectItemByTag` in
    ''' `LoadEntityIntoUserInterface` can match the entity's values.
    ''' </summary>
    Protected Overrides Sub LoadSupportingData()

      With Me.GeneralPage_LanguageField
        ' The `Select` passes each language through unchanged; only the ordering by `Name` shapes
        ' the list.
        Dim qLanguages = RuntimeContext.Repository.QueryEntities(Of Language)().
                                             Select(Function(qLanguage) qLanguage).
                                             OrderBy(Function(qLanguage) qLanguage.Name)
        ' Clearing first keeps repeated loads from duplicating languages.
        .Items.Clear()
        For Each qLanguage In qLanguages
          ' The value is the id as text and the display text is the name. The tag is the
          ' `Language` itself, which `SelectItemByTag(Entity.Language)` and `GetSelectedTag(Of
          ' Language)` rely on.
          .Items.Add(New DropDownItem(qLanguage.Id.ToString(), qLanguage.Name, qLanguage))
        Next
        ' Preselects the first language by name, or leaves nothing selected when the repository
        ' has none.
        .SelectFirstOrNone()
      End With

      ' The target types on offer depend on the edition. OnPremise lists every enum value. Saas
      ' lists all of them except FileSystem.
      Select Case RuntimeContext.InstanceConfiguration.Edition
        ' Any edition other than these two matches neither case, so the type drop-down is not
        ' filled here.
        Case Data.Edition.OnPremise
          GeneralPage_DatabaseTypeField.PopulateEnumValues(Of DataExchangeConfiguration.DataExchangeDatabaseType)()
        Case Data.Edition.Saas
          ' In this edition a stored `FileSystem` value has no matching item to select.
          GeneralPage_DatabaseTypeField.PopulateSelectedEnumValues(Of DataExchangeConfiguration.DataExchangeDatabaseType)(DataExchangeConfiguration.DataExchangeDatabaseType.None,
                                                                                                                         DataExchangeConfiguration.DataExchangeDatabaseType.MicrosoftSqlServerDatabase,
                                                                                                                         DataExchangeConfiguration.DataExchangeDatabaseType.MySqlDatabase,
                                                                                                                         DataExchangeConfiguration.DataExchangeDatabaseType.Odbc)
      End Select

    End Sub

    ''' <summary>
    ''' Loads all four type-specific values, whatever the current type, so every editor holds the
    ''' entity's data for its own type.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()
      ' Selects the item whose tag equals the stored type.
      GeneralPage_DatabaseTypeField.SelectItemByTag(Entity.DatabaseType)
      GeneralPage_MicrosoftSqlServerDatabaseConnectionConfigurationEditor.SetEntity(Entity.MicrosoftSqlServerDatabaseConnectionConfiguration)
      GeneralPage_MySqlDatabaseConnectionConfigurationEditor.SetEntity(Entity.MySqlDatabaseConnectionConfiguration)
      GeneralPage_FileSystemDirectoryPathField.Text = Entity.FileSystemDirectoryPath
      GeneralPage_OdbcConnectionConfigurationEditor.SetEntity(Entity.OdbcConfiguration)
      GeneralPage_LanguageField.SelectItemByTag(Entity.Language)
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' An empty selection is stored as `None`.
      Entity.DatabaseType = GeneralPage_DatabaseTypeField.GetSelectedTag(DataExchangeConfiguration.DataExchangeDatabaseType.None)
      ' Keeps only the chosen type's settings and clears the rest, so earlier settings for other
      ' types are not written back. For example, choosing MySQL stores the MySQL editor's entity,
      ' sets the SQL Server and ODBC settings to `Nothing` and empties the path.
      Select Case Entity.DatabaseType
        Case DataExchangeConfiguration.DataExchangeDatabaseType.MicrosoftSqlServerDatabase
          Entity.MicrosoftSqlServerDatabaseConnectionConfiguration = GeneralPage_MicrosoftSqlServerDatabaseConnectionConfigurationEditor.GetEntity()
          Entity.MySqlDatabaseConnectionConfiguration = Nothing
          Entity.FileSystemDirectoryPath = String.Empty
          Entity.OdbcConfiguration = Nothing
        Case DataExchangeConfiguration.DataExchangeDatabaseType.MySqlDatabase
          Entity.MicrosoftSqlServerDatabaseConnectionConfiguration = Nothing
          Entity.MySqlDatabaseConnectionConfiguration = GeneralPage_MySqlDatabaseConnectionConfigurationEditor.GetEntity()
          Entity.FileSystemDirectoryPath = String.Empty
          Entity.OdbcConfiguration = Nothing
        Case DataExchangeConfiguration.DataExchangeDatabaseType.FileSystem
          Entity.MicrosoftSqlServerDatabaseConnectionConfiguration = Nothing
          Entity.MySqlDatabaseConnectionConfiguration = Nothing
          Entity.FileSystemDirectoryPath = GeneralPage_FileSystemDirectoryPathField.Text
          Entity.OdbcConfiguration = Nothing
        Case DataExchangeConfiguration.DataExchangeDatabaseType.Odbc
          Entity.MicrosoftSqlServerDatabaseConnectionConfiguration = Nothing
          Entity.MySqlDatabaseConnectionConfiguration = Nothing
          Entity.FileSystemDirectoryPath = String.Empty
          Entity.OdbcConfiguration = Me.GeneralPage_OdbcConnectionConfigurationEditor.GetEntity()
        ' For `None`, every type-specific setting is cleared.
        Case Else
          Entity.MicrosoftSqlServerDatabaseConnectionConfiguration = Nothing
          Entity.MySqlDatabaseConnectionConfiguration = Nothing
          Entity.FileSystemDirectoryPath = String.Empty
          Entity.OdbcConfiguration = Nothing
      End Select
      ' Stores `Nothing` when no language is selected.
      Entity.Language = GeneralPage_LanguageField.GetSelectedTag(Of Language)(Nothing)
    End Sub

  End Class

End Namespace
