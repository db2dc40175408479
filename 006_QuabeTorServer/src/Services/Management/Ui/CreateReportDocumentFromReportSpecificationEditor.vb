' An editor for a report-document specification that lets the user pick a report and an output
' file type, and keeps two optional sub-editors in step with those choices. Choosing a report
' reloads the file types that report supports and refreshes the parameters offered to the
' parameter-values editor. Choosing a file type passes it to the file-type-settings editor. Both
' sub-editors are assigned from outside, and each assignment pushes the current selection into it
' at once.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Io

Namespace Services.Management.Ui

  Friend Class CreateReportDocumentFromReportSpecificationEditor
    Inherits QuabeTor.Server.Ui.EntityEditor(Of Persistency.Entities.CreateReportDocumentFromReportSpecification)

    ''' <summary>
    ''' Initialize adds the child components and wires their handlers before the base initialization
    ''' runs.
    ''' </summary>
    Friend Sub New()

      Initialize()

    End Sub

    Protected ReadOnly Property ReportField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.CreateReportDocumentFromReportSpecificationEditor.ReportField.Title@]")
    Protected ReadOnly Property FileTypeField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.CreateReportDocumentFromReportSpecificationEditor.FileTypeField.Title@]")

    Friend Property FileTypeSettingsEditor As QuabeTor.Server.Ui.FileTypeSettingsEditor
      Set(ByVal value As QuabeTor.Server.Ui.FileTypeSettingsEditor)
        m_FileTypeSettingsEditor = value
        ' Syncs a newly attached editor with the file type already selected, so attaching it after
        ' a selection does not leave it on an old type.
        ResetFileTypeSettingsEditorData()
      End Set
      Get
        Return m_FileTypeSettingsEditor
      End Get
    End Property

    Private m_FileTypeSettingsEditor As QuabeTor.Server.Ui.FileTypeSettingsEditor = Nothing

    Friend Property ParameterValuesEditor As ParameterValuesEditor
      Set(ByVal value As ParameterValuesEditor)
        m_ParameterValuesEditor = value
        ' Gives the new editor the selected report's parameters, or an empty list when no report
        ' is selected.
        ResetParameterValuesEditorData()
      End Set
      Get
        Return m_ParameterValuesEditor
      End Get
    End Property

    Private m_ParameterValuesEditor As ParameterValuesEditor = Nothing

    Protected Overrides Sub Initialize()

      MyBase.VerticalScrollingType = QuabeTor.Server.Ui.ControlScrollingType.Never

      MyBase.Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100.0R)

      With MyBase.ChildComponents
        .Add(ReportField)
        ' A report change alters both the valid file types and the available parameters, so both
        ' dependents are refreshed each time.
        AddHandler ReportField.SelectionChanged, Sub()
                                                   ReloadFileTypes()
                                                   ResetParameterValuesEditorData()
                                                 End Sub
        .Add(FileTypeField)
        AddHandler FileTypeField.SelectionChanged, Sub() ResetFileTypeSettingsEditorData()
      End With

      MyBase.Initialize()

    End Sub

    Protected Overrides Sub LoadSupportingData()

      MyBase.LoadSupportingData()

      With ReportField
        .Items.Clear()
        ' Reports are listed by name, and each item carries the report object as its tag, which
        ' GetSelectedTag and SelectItemByTag rely on.
        For Each qCurrentReport In Data.WorkspaceContext.GetReports().OrderBy(Function(qReport) qReport.Name)
          .Items.Add(New QuabeTor.Server.Ui.DropDownInput.DropDownItem(qCurrentReport.Id.ToString(), qCurrentReport.Name, qCurrentReport))
        Next
      End With

    End Sub

    Private Sub ReloadFileTypes()

      Dim selectedReport As Report = Nothing

      selectedReport = ReportField.GetSelectedTag(Of Report)(Nothing)

      If selectedReport Is Nothing Then
        FileTypeField.Items.Clear()
      Else
        ' Only the file types the report says it supports are offered; with no report selected the
        ' list is emptied.
        FileTypeField.PopulateSelectedEnumValues(Of FileType)(selectedReport.GetSupportedFileTypes().ToArray())
      End If

    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()

      ReportField.SelectItemByTag(Entity.Report)
      FileTypeField.SelectItemByTag(Entity.FileType)
      If Me.FileTypeSettingsEditor IsNot Nothing Then Me.FileTypeSettingsEditor.Entity = Entity.FileTypeSettings
      If Me.ParameterValuesEditor IsNot Nothing Then Me.ParameterValuesEditor.ParameterValues = Entity.ParameterValues

    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()

      Entity.Report = ReportField.GetSelectedTag(Of Report)(Nothing)
      ' With no file type selected this falls back to the PDF type, the same default
      ' ResetFileTypeSettingsEditorData hands to the settings editor.
      Entity.FileType = FileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)
      ' Settings come from the settings editor only when one is attached; otherwise they are
      ' cleared to Nothing.
      Entity.FileTypeSettings = If(FileTypeSettingsEditor Is Nothing, Nothing, FileTypeSettingsEditor.GetEntity())

    End Sub

    Private Sub ResetFileTypeSettingsEditorData()

      If FileTypeSettingsEditor IsNot Nothing Then FileTypeSettingsEditor.FileType = FileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)

    End Sub

    Private Sub ResetParameterValuesEditorData()

      Dim selectedReport As Report = Nothing

      selectedReport = ReportField.GetSelectedTag(Of Report)(Nothing)

      If Me.ParameterValuesEditor IsNot Nothing Then
        If selectedReport Is Nothing Then
          ' An empty array rather than Nothing is passed when no report is selected.
          Me.ParameterValuesEditor.AvailableParameters = New Parameter() {}
        Else
          Me.ParameterValuesEditor.AvailableParameters = selectedReport.Parameters
        End If
      End If

    End Sub

  End Class

End Namespace
