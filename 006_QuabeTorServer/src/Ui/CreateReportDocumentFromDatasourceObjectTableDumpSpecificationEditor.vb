' Editor for a specification that creates a report document from a table dump of a datasource
' object: a selector limited to objects supporting table dumps, a title expression field and a
' file type drop-down. LoadEntityIntoUserInterface and WriteEntityFromUserInterface move values
' between the entity and these fields. An optional, externally assigned FileTypeSettingsEditor
' carries the file type settings and is kept in step with the selected file type. Changes of the
' datasource object are re-raised as DatasourceObjectChanged.
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Data

Namespace Ui
	Friend Class CreateReportDocumentFromDatasourceObjectTableDumpSpecificationEditor
		Inherits EntityEditor(Of CreateReportDocumentFromDatasourceObjectTableDumpSpecification)

		Friend Sub New(pAllowCustomReportDocumentTitle As Boolean)
			'FromResources
			DatasourceObjectField = New DatasourceObjectField("[@Core.Ui.CreateReportDocumentFromDatasourceObjectTableDumpSpecificationEditor.DatasourceObjectField.Title@]", New DatasourceObjectSelector(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump)) 'FromResources!
			ReportDocumentTitleField = New ExpressionField("[@Core.Ui.CreateReportDocumentFromDatasourceObjectTableDumpSpecificationEditor.ReportDocumentTitleField.Title@]", ExpressionField.ExpressionType.DefaultDynamic) 'FromResources!
			FileTypeField = New DropDownField("[@Core.Ui.CreateReportDocumentFromDatasourceObjectTableDumpSpecificationEditor.FileTypeField.Title@]") 'FromResources!
			' The fields must exist before Initialize adds them to ChildComponents and wires their
			' events; the title's visibility is set only afterwards.
			Initialize()
			ReportDocumentTitleField.Visible = pAllowCustomReportDocumentTitle
		End Sub

		Protected Overrides Sub Initialize()
			MyBase.Initialize()

			VerticalScrollingType = ControlScrollingType.Never
			Width = ComponentLength.FromPercentage(100)

			With ChildComponents
				.Add(DatasourceObjectField)
				' The lambda ignores the field's event arguments and re-raises a parameterless
				' event.
				AddHandler DatasourceObjectField.ValueChanged, Sub() RaiseEvent DatasourceObjectChanged()
				.Add(ReportDocumentTitleField)
				.Add(FileTypeField)

				AddHandler FileTypeField.SelectionChanged, Sub() ResetFileTypeSettingsEditorData()
			End With

			MyBase.Initialize()
		End Sub

		Protected Overrides Sub LoadSupportingData()
			MyBase.LoadSupportingData()

			FileTypeField.PopulateSelectedEnumValues(FileType.CsvFile, FileType.TextFile, FileType.MicrosoftExcelWorkbook)
		End Sub

		Friend Function GetCurrentlySelectedDatasourceObjectReference() As DatasourceObjectReference
			Return DirectCast(DatasourceObjectField.Value, DatasourceObjectReference)
		End Function

		Protected Overrides Sub LoadEntityIntoUserInterface()
			DatasourceObjectField.Value = Entity.DatasourceObject
			ReportDocumentTitleField.Expression = Entity.ReportDocumentTitle
			FileTypeField.SelectItemByTag(Entity.FileType)

			' Without a settings editor the entity's file type settings are not shown at all.
			If FileTypeSettingsEditor IsNot Nothing Then
				FileTypeSettingsEditor.Entity = Entity.FileTypeSettings
			End If
		End Sub

		Protected Overrides Sub WriteEntityFromUserInterface()
			Entity.DatasourceObject = DirectCast(DatasourceObjectField.Value, DatasourceObjectReference)
			Entity.ReportDocumentTitle = ReportDocumentTitleField.Expression
			Entity.FileType = FileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)
			' With no settings editor the entity's settings are written as Nothing, not kept.
			Entity.FileTypeSettings = If(FileTypeSettingsEditor Is Nothing, Nothing, FileTypeSettingsEditor.GetEntity)
		End Sub

		Private Sub ResetFileTypeSettingsEditorData()
			' Runs on every drop-down selection change and whenever a settings editor is assigned,
			' so the settings editor always knows the current file type.
			If FileTypeSettingsEditor IsNot Nothing Then FileTypeSettingsEditor.FileType = FileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)
		End Sub

		Friend Event DatasourceObjectChanged()

		''' <summary>
		''' Assigning pushes the selected file type into the new editor but does not load the
		''' entity's settings into it.
		''' </summary>
		Friend Property FileTypeSettingsEditor As FileTypeSettingsEditor
			Set(pValue As FileTypeSettingsEditor)
				m_FileTypeSettingsEditor = pValue
				ResetFileTypeSettingsEditorData()
			End Set
			Get
				Return m_FileTypeSettingsEditor
			End Get
		End Property
		Private m_FileTypeSettingsEditor As FileTypeSettingsEditor = Nothing


		Private ReadOnly Property DatasourceObjectField As DatasourceObjectField
		Private ReadOnly Property ReportDocumentTitleField As ExpressionField
		Private ReadOnly Property FileTypeField As DropDownField
	End Class
End Namespace
