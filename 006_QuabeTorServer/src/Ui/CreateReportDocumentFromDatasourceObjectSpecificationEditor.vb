' Edits a specification that turns a datasource object into a report document, covering title,
' file type, table-or-graphic export and page layout. Initialize builds the fields and wires their
' change handlers, LoadSupportingData fills the page-size and orientation lists, and the entity is
' copied into and out of the fields by the two overrides. Changing the datasource object reloads
' the compatible file types. Changing the object or the file type then calls UpdateUserInterface,
' which combines both compatibility results to lock or free the export-as-table checkbox and to
' show or hide the page-layout fields. An optional FileTypeSettingsEditor, assigned by the owner,
' is kept in step with the selected file type.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime

Namespace Ui
Friend Class CreateReportDocumentFromDatasourceObjectSpecificationEditor
  Inherits EntityEditor(Of CreateReportDocumentFromDatasourceObjectSpecification)

  ''' <summary>
  ''' Backing value for FileTypeSettingsEditor; Nothing means no settings editor is attached, and
  ''' every method here checks for that before using it.
  ''' </summary>
  Private FileTypeSettingsEditorValue As FileTypeSettingsEditor = Nothing

  ''' <summary>
  ''' The selector accepts objects that support simple table extraction or simple graphic
  ''' extraction, which are the two export modes this editor chooses between.
  ''' </summary>
  Private ReadOnly _DatasourceObjectField As New DatasourceObjectField($"[@Core.Ui.CreateReportDocumentFromDatasourceObjectSpecificationEditor.DatasourceObjectField.Title@]",
                                                                       New DatasourceObjectSelector(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction,
                                                                                                    DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
  Private ReadOnly _ReportDocumentTitleField As New ExpressionField($"[@Core.Ui.CreateReportDocumentFromDatasourceObjectSpecificationEditor.ReportDocumentTitleField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
  Private ReadOnly _FileTypeField As New DropDownField($"[@Core.Ui.CreateReportDocumentFromDatasourceObjectSpecificationEditor.FileTypeField.Title@]")
  Private ReadOnly _ExportAsTableField As New CheckboxField($"[@Core.Ui.CreateReportDocumentFromDatasourceObjectSpecificationEditor.ExportAsTableField.Title@]")
  Private ReadOnly _PageSizeField As New DropDownField($"[@Core.Ui.CreateReportDocumentFromDatasourceObjectSpecificationEditor.PageSizeField.Title@]")
  Private ReadOnly _PageOrientationField As New DropDownField($"[@Core.Ui.CreateReportDocumentFromDatasourceObjectSpecificationEditor.PageOrientationField.Title@]")

  Private ReadOnly Property DatasourceObjectField As DatasourceObjectField
    Get
      Return _DatasourceObjectField
    End Get
  End Property

  Private ReadOnly Property ReportDocumentTitleField As ExpressionField
    Get
      Return _ReportDocumentTitleField
    End Get
  End Property

  Private ReadOnly Property FileTypeField As DropDownField
    Get
      Return _FileTypeField
    End Get
  End Property

  Private ReadOnly Property ExportAsTableField As CheckboxField
    Get
      Return _ExportAsTableField
    End Get
  End Property

  Private ReadOnly Property PageSizeField As DropDownField
    Get
      Return _PageSizeField
    End Get
  End Property

  Private ReadOnly Property PageOrientationField As DropDownField
    Get
      Return _PageOrientationField
    End Get
  End Property

  ''' <summary>
  ''' Assigning an editor immediately pushes the currently selected file type into it through
  ''' ResetFileTypeSettingsEditorData, so a late assignment still matches the dropdown.
  ''' </summary>
  Friend Property FileTypeSettingsEditor As FileTypeSettingsEditor
    Get
      Return FileTypeSettingsEditorValue
    End Get
    Set
      FileTypeSettingsEditorValue = Value

      ResetFileTypeSettingsEditorData()
    End Set
  End Property

  ''' <summary>
  ''' Builds the fields through Initialize, then shows or hides the title expression field based on
  ''' the caller's flag.
  ''' </summary>
  Friend Sub New(pAllowCustomReportDocumentTitle As Boolean)
    Initialize()

    ReportDocumentTitleField.Visible = pAllowCustomReportDocumentTitle
  End Sub

  Protected Overrides Sub Initialize()
    MyBase.Initialize()

    ' Vertical scrolling is turned off and the editor takes the full width of its container.
    VerticalScrollingType = Ui.ControlScrollingType.Never

    Width = ComponentLength.FromPercentage(100)

    With ChildComponents
      .Add(DatasourceObjectField)
      ' Order matters: the file type list is reloaded first so that UpdateUserInterface evaluates
      ' the new object together with its new file type list, and only then are listeners told the
      ' object changed.
      AddHandler DatasourceObjectField.ValueChanged, Sub()
                                                       ReloadFileTypes()

                                                       UpdateUserInterface()

                                                       RaiseEvent DatasourceObjectChanged()
                                                     End Sub

      .Add(ReportDocumentTitleField)

      .Add(FileTypeField)
      ' A new file type can change which export mode is allowed and whether page layout applies,
      ' and the settings editor must follow the new type.
      AddHandler FileTypeField.SelectionChanged, Sub()
                                                   UpdateUserInterface()

                                                   ResetFileTypeSettingsEditorData()
                                                 End Sub

      .Add(ExportAsTableField)

      .Add(PageSizeField)

      .Add(PageOrientationField)
    End With

    MyBase.Initialize()
  End Sub

  Protected Overrides Sub LoadSupportingData()
    MyBase.LoadSupportingData()

    'Page size
    With PageSizeField.Items
      .Clear()

      ' Page sizes are listed by name; each item uses the entity id as its value and the
      ' GlobalPageSize entity as its tag, which is what SelectItemByTag and GetSelectedTag later
      ' match and return.
      For Each qGlobalPageSize As GlobalPageSize In RuntimeContext.Repository.QueryEntities(Of GlobalPageSize)().
                                                            OrderBy(Function(qReport) qReport.Name)

        .Add(New DropDownInput.DropDownItem(qGlobalPageSize.Id.ToString, qGlobalPageSize.Name, qGlobalPageSize))
      Next
    End With

    ' Preselects the first page size, or nothing when the repository holds none.
    PageSizeField.SelectFirstOrNone()

    PageOrientationField.PopulateEnumValues(Of PageOrientation)()
  End Sub

  Private Sub ReloadFileTypes()
    ' Fills the file type dropdown with only the file types the selected datasource object is
    ' compatible with.
    FileTypeField.PopulateSelectedEnumValues(Of FileType)(CreateReportDocumentFromDatasourceObjectSpecification.GetCompatibilityInformation(DirectCast(DatasourceObjectField.Value, DatasourceObjectReference)).CompatibleFileTypes)
  End Sub

  ''' <summary>
  ''' Raised after a datasource object change has been applied to the file type list and the field
  ''' states, for owners that react to the new object.
  ''' </summary>
  Friend Event DatasourceObjectChanged()

  ''' <summary>
  ''' Exposes the field's current value as a DatasourceObjectReference for code outside this editor.
  ''' </summary>
  Friend Function GetCurrentlySelectedDatasourceObjectReference() As DatasourceObjectReference
    Return DirectCast(DatasourceObjectField.Value, DatasourceObjectReference)
  End Function

  Protected Overrides Sub LoadEntityIntoUserInterface()
    DatasourceObjectField.Value = Entity.DatasourceObject
    ReportDocumentTitleField.Expression = Entity.ReportDocumentTitle
    FileTypeField.SelectItemByTag(Entity.FileType)

    ' File type settings are loaded only when a settings editor has been attached.
    If FileTypeSettingsEditor IsNot Nothing Then
      FileTypeSettingsEditor.Entity = Entity.FileTypeSettings
    End If

    ExportAsTableField.Checked = Entity.ExportAsTable

    PageSizeField.SelectItemByTag(Entity.PageSize)
    ' The orientation is matched by the item value, using CStr of the stored enum, instead of by
    ' tag like the other dropdowns.
    PageOrientationField.SelectItemByValue(CStr(Entity.PageOrientation))
  End Sub

  Protected Overrides Sub WriteEntityFromUserInterface()
    Entity.DatasourceObject = DirectCast(DatasourceObjectField.Value, DatasourceObjectReference)
    Entity.ReportDocumentTitle = ReportDocumentTitleField.Expression
    ' With no file type selected, the default AdobePdfDocument is written.
    Entity.FileType = FileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)

    ' Without a settings editor the stored file type settings are cleared to Nothing.
    Entity.FileTypeSettings = If(FileTypeSettingsEditor Is Nothing, Nothing, FileTypeSettingsEditor.GetEntity)

    Entity.ExportAsTable = ExportAsTableField.Checked

    ' When the page-layout fields are hidden, meaning the file type has no page layout, the page
    ' size is cleared and the orientation is fixed to Landscape instead of keeping the hidden
    ' selections.
    If PageSizeField.Visible Then
      Entity.PageSize = PageSizeField.GetSelectedTag(Of GlobalPageSize)(Nothing)
      Entity.PageOrientation = PageOrientationField.GetSelectedTag(Of PageOrientation)(PageOrientation.Portrait)
    Else
      Entity.PageSize = Nothing
      Entity.PageOrientation = PageOrientation.Landscape
    End If
  End Sub

  Private Sub ResetFileTypeSettingsEditorData()
    If FileTypeSettingsEditor Is Nothing Then Return

    ' Uses the same AdobePdfDocument default as WriteEntityFromUserInterface when no file type is
    ' selected.
    FileTypeSettingsEditor.FileType = FileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)
  End Sub

  ''' <summary>
  ''' Each capability is allowed only when both the datasource object and the file type support it,
  ''' and the resulting pair of flags decides the export checkbox and the layout fields.
  ''' </summary>
  Private Sub UpdateUserInterface()
    Dim rSelectedFileTypeCompatibilityInformation As CreateReportDocumentFromDatasourceObjectSpecification.FileTypeCompatibilityInformation = Nothing
    Dim rSelectedDatasourceObjectCompatibilityInformation As CreateReportDocumentFromDatasourceObjectSpecification.DatasourceObjectCompatibilityInformation = Nothing
    Dim rExportAsGraphicIsEnabled As Boolean = False

    rSelectedDatasourceObjectCompatibilityInformation = CreateReportDocumentFromDatasourceObjectSpecification.GetCompatibilityInformation(DirectCast(DatasourceObjectField.Value, DatasourceObjectReference))

    ' With no file type selected, the file type is treated as supporting everything, so only the
    ' datasource object limits the options.
    If FileTypeField.GetSelectedTag(Of Object)(Nothing) Is Nothing Then
      rSelectedFileTypeCompatibilityInformation = New CreateReportDocumentFromDatasourceObjectSpecification.FileTypeCompatibilityInformation(True,
                                                                                                                                             True,
                                                                                                                                             True)
    Else
      rSelectedFileTypeCompatibilityInformation = CreateReportDocumentFromDatasourceObjectSpecification.GetCompatibilityInformation(FileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument))
    End If

    Dim rExportAsTableIsEnabled As Boolean = rSelectedDatasourceObjectCompatibilityInformation.SupportsExportAsTable And
                                             rSelectedFileTypeCompatibilityInformation.SupportsExportAsTable
    rExportAsGraphicIsEnabled = rSelectedDatasourceObjectCompatibilityInformation.SupportsExportAsGraphic And
                                rSelectedFileTypeCompatibilityInformation.SupportsExportAsGraphic

    ' Both modes possible: the checkbox is enabled and keeps whatever the user set.
    If rExportAsTableIsEnabled Then
      If rExportAsGraphicIsEnabled Then
        ExportAsTableField.Enabled = True

        'If this line is reached, then the ExportAsTable field has to stay in it's user assigned state
      End If
    End If

    ' Table only: forced to checked and locked.
    If rExportAsTableIsEnabled AndAlso Not rExportAsGraphicIsEnabled Then
      'Export as table is the only possible option
      ExportAsTableField.Checked = True
      ExportAsTableField.Enabled = False
    End If

    ' Graphic only: forced to unchecked and locked. When neither mode is possible, none of these
    ' branches runs and the checkbox keeps its previous state.
    If Not rExportAsTableIsEnabled Then
      If rExportAsGraphicIsEnabled Then
        'Export as table is not possible
        ExportAsTableField.Checked = False
        ExportAsTableField.Enabled = False
      End If
    End If

    ' Page size and orientation are shown only for file types that support page layout; this
    ' visibility also decides what WriteEntityFromUserInterface stores.
    If rSelectedFileTypeCompatibilityInformation.SupportsPageLayout Then
      PageSizeField.Visible = True
      PageOrientationField.Visible = True
    Else
      PageSizeField.Visible = False
      PageOrientationField.Visible = False
    End If
  End Sub
End Class
End Namespace
