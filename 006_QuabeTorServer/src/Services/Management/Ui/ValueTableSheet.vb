Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Data
Imports System.Text
Imports Ui = QuabeTor.Server.Ui

Namespace Services.Management.Ui

	''' <summary>
	''' A sheet for the administrator user to update <see cref="ValueTable"/>s.
	''' </summary>
	Friend Class ValueTableSheet
		Inherits QuabeTor.Server.Ui.EntitySheet(Of ValueTable)

#Region " Ui - General Page "

		''' <summary>
		''' A field for setting the table name.
		''' </summary>
		Protected ReadOnly Property GeneralPage_NameField As QuabeTor.Server.Ui.TextField = New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.ValueTableSheet.GeneralPage.NameField.Title@]")

		''' <summary>
		''' A field for setting the table datasource.
		''' </summary>
		Protected ReadOnly Property GeneralPage_DatasourceField As QuabeTor.Server.Ui.DropDownField = New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.ValueTableSheet.GeneralPage.DatasourceField.Title@]")

		''' <summary>
		''' A field for setting the table's user matching mode.
		''' </summary>
		Protected ReadOnly Property GeneralPage_UserMatchingModeField As QuabeTor.Server.Ui.DropDownField = New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.ValueTableSheet.GeneralPage.UserMatchingModeField.Title@]")

		''' <summary>
		''' A field for setting the name of the field that will be sourced from the user and used to create the value
		''' token combination key.
		''' </summary>
		Protected ReadOnly Property GeneralPage_UserFieldNameField As QuabeTor.Server.Ui.DropDownField = New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.ValueTableSheet.GeneralPage.UserFieldNameField.Title@]")

		''' <summary>
		''' A field for setting the field name which holds the value.
		''' </summary>
		Protected ReadOnly Property GeneralPage_ValueFieldNameField As QuabeTor.Server.Ui.DropDownField = New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.ValueTableSheet.GeneralPage.ValueFieldNameField.Title@]")

#End Region
#Region " Ui - Content Page "

		''' <summary>
		''' A table rendering all the values in this table.
		''' </summary>
		Protected ReadOnly Property ContentPage_RowsTable As QuabeTor.Server.Ui.Table = New QuabeTor.Server.Ui.Table(
			New QuabeTor.Server.Ui.Table.TableColumn("User Match", QuabeTor.Server.Ui.ComponentLength.FromPercentage(50), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left),
			New QuabeTor.Server.Ui.Table.TableColumn("Value", QuabeTor.Server.Ui.ComponentLength.FromPercentage(50), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left)
		)

		''' <summary>
		''' A label informing the user that too many values were found to be rendered through the web UI.
		''' </summary>
		Protected ReadOnly Property ContentPage_TooManyValuesLabel As QuabeTor.Server.Ui.Label = New QuabeTor.Server.Ui.Label("[@ManagementService.Ui.ValueTableSheet.ContentPage.TooManyValuesLabel.Title@]")

		''' <summary>
		''' A button which allows the user to download the values.
		''' </summary>
		Protected ReadOnly Property ContentPage_DownloadValuesButton As QuabeTor.Server.Ui.Button = New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Download, "[@ManagementService.Ui.ValueTableSheet.ContentPage.DownloadValuesButton.Title@]", "[@ManagementService.Ui.ValueTableSheet.ContentPage.DownloadValuesButton.Tooltip@]")

#End Region
#Region " Main "

		''' <summary>
		''' Creates a new instance of the <see cref="ValueTableSheet"/> class.
		''' </summary>
		''' <param name="pValueTable">The value table entity to be shown within this sheet.</param>
		Friend Sub New(pValueTable As ValueTable)
			MyBase.New(QuabeTor.Server.Ui.Symbol.Table, pValueTable)

			' Must follow MyBase.New: VB assigns the field property initialisers only after the
			' base constructor returns, so the fields exist only from this point on.
			Initialize()
		End Sub

		''' <summary>
		''' Creates a new instance of the <see cref="ValueTableSheet" /> class.
		''' </summary>
		''' <remarks>
		''' This constructor is necessary for usage within generic methods, for example, when
		''' populating editor links after loading a group converter sheet.
		''' </remarks>
		Friend Sub New()
			' Builds the sheet with a Nothing entity. The members that load and write the entity
			' read Entity directly, so they assume one has been supplied.
			Me.New(Nothing)
		End Sub

		''' <summary>
		''' Populates this instance's user interface with controls.
		''' </summary>
		Protected Overrides Sub InitializeUi()
			MyBase.InitializeUi()
			Dim lGeneralPageGroupComponents = Me.Pages _
			 .AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.ValueTableSheet.GeneralPage.Title@]")).Components _
			 .AddItem(New QuabeTor.Server.Ui.Group()).CastAs(Of QuabeTor.Server.Ui.Group)().Components
			lGeneralPageGroupComponents.Add(GeneralPage_NameField)
			lGeneralPageGroupComponents.Add(GeneralPage_DatasourceField)
			AddHandler GeneralPage_DatasourceField.SelectionChanged, Sub()
																			 ' The selected field names are captured before the
																			 ' lists are cleared, so they can be reselected by
																			 ' tag once the new datasource's fields are listed.
																			 Dim lUserSwapFieldName = GeneralPage_UserFieldNameField.GetSelectedTag(Of Object)()
																			 Dim lValueFieldName = GeneralPage_ValueFieldNameField.GetSelectedTag(Of Object)()
																			 GeneralPage_UserFieldNameField.Items.Clear()
																			 GeneralPage_ValueFieldNameField.Items.Clear()
																			 ' With no datasource selected, both field dropdowns
																			 ' stay empty.
																			 If GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)() IsNot Nothing Then

																				 ' Both dropdowns get the same sorted field names.
																				 ' Each item uses the name as id, text and tag, so
																				 ' GetSelectedTag(Of String) returns the field name
																				 ' itself.
																				 For Each lFieldName In (From qFieldName In GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)().GetOrCreateCache().FieldNames
																										 Select qFieldName
																										 Order By qFieldName)
																					 GeneralPage_UserFieldNameField.Items.Add(New QuabeTor.Server.Ui.DropDownInput.DropDownItem(lFieldName, lFieldName, lFieldName))
																					 GeneralPage_ValueFieldNameField.Items.Add(New QuabeTor.Server.Ui.DropDownInput.DropDownItem(lFieldName, lFieldName, lFieldName))
																				 Next
																				 GeneralPage_UserFieldNameField.SelectItemByTag(lUserSwapFieldName)
																				 GeneralPage_ValueFieldNameField.SelectItemByTag(lValueFieldName)
																			 End If
																		 End Sub
			lGeneralPageGroupComponents.Add(GeneralPage_UserMatchingModeField)
			AddHandler GeneralPage_UserMatchingModeField.SelectionChanged, Sub()
																			  ' The user field is needed only when matching is
																			  ' active. A missing selection counts as None and
																			  ' disables it.
																			  Select Case GeneralPage_UserMatchingModeField.GetSelectedTag(Of ValueTable.ValueTableUserMatchingMode)(ValueTable.ValueTableUserMatchingMode.None)
																				  Case ValueTable.ValueTableUserMatchingMode.None
																					  GeneralPage_UserFieldNameField.Enabled = False
																				  Case Else
																					  GeneralPage_UserFieldNameField.Enabled = True
																			  End Select
																		  End Sub
			' Starts disabled to match the None default. The matching mode handler enables it.
			GeneralPage_UserFieldNameField.Enabled = False
			lGeneralPageGroupComponents.Add(GeneralPage_UserFieldNameField)
			lGeneralPageGroupComponents.Add(GeneralPage_ValueFieldNameField)

			Dim lContentPageGroupComponents = Me.Pages _
			 .AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.ValueTableSheet.ContentPage.Title@]")).Components _
			 .AddItem(New QuabeTor.Server.Ui.Group()).CastAs(Of QuabeTor.Server.Ui.Group)().Components

			With ContentPage_RowsTable
				.Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
				.Height = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
			End With
			lContentPageGroupComponents.Add(ContentPage_RowsTable)

			ContentPage_TooManyValuesLabel.WrapText = True
			lContentPageGroupComponents.Add(ContentPage_TooManyValuesLabel)
			lContentPageGroupComponents.Add(ContentPage_DownloadValuesButton)
			AddHandler ContentPage_DownloadValuesButton.Clicked, Sub()
																	 Dim lStringBuilder = New StringBuilder
																	 For Each lEntry In Me.Entity.GetEntries()
																		 ' One line per entry: the key, a comma, then the
																		 ' value's ToCode text, each quoted as CSV where
																		 ' needed. The whole file is encoded as
																		 ' UTF-8 and offered as Values.csv.
																		 lStringBuilder.AppendLine(ToCsvField(lEntry.Key) & "," & ToCsvField(lEntry.Value.ToCode))
																	 Next
																	 UiServiceRequestContext.InstructFileDownload(HttpFileDownload.CreateFromFile(FileType.CsvFile, Encoding.UTF8.GetBytes(lStringBuilder.ToString()), "Values.csv"))
																 End Sub
		End Sub

		''' <summary>
		''' Gets the window default width this instance's user interface.
		''' </summary>
		''' <returns>A <see cref="Ui.ComponentLength"/> instance.</returns>
		Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
			Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(900)
		End Function

		''' <summary>
		''' Gets the window default height this instance's user interface.
		''' </summary>
		''' <returns>A <see cref="Ui.ComponentLength"/> instance.</returns>
		Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
			Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(750)
		End Function

		''' <summary>
		''' Loads any supporting/dependent data into the user interface.
		''' </summary>
		Protected Overrides Sub LoadSupportingData()
			MyBase.LoadSupportingData()

			With GeneralPage_DatasourceField
				.Items.Clear()

				For Each lDatasource In (From qDatasource In WorkspaceContext.GetDatasources()
										 Select qDatasource
										 Order By qDatasource.Name)
					' The tag is the datasource object itself, which is what the entity's
					' Datasource is selected by and written back from.
					.Items.Add(New QuabeTor.Server.Ui.DropDownInput.DropDownItem(lDatasource.Id.ToString(), lDatasource.Name, lDatasource))
				Next

				' Preselects the first datasource by name, or nothing when the workspace has none.
				.SelectFirstOrNone()
			End With

			GeneralPage_UserMatchingModeField.PopulateEnumValues(Of ValueTable.ValueTableUserMatchingMode)()
		End Sub

		''' <summary>
		''' Loads the attached entity into the user interface.
		''' </summary>
		Protected Overrides Sub LoadEntityIntoUserInterface()
			Dim lValues = New List(Of KeyValuePair(Of String, Expression))
			GeneralPage_NameField.Text = Entity.Name
			' Order matters: the field dropdowns are filled only in the datasource
			' SelectionChanged handler. The datasource and matching mode are therefore set before
			' the field names are selected.
			GeneralPage_DatasourceField.SelectItemByTag(Entity.Datasource)
			GeneralPage_UserMatchingModeField.SelectItemByTag(Entity.UserMatchingMode)
			GeneralPage_UserFieldNameField.SelectItemByTag(Entity.UserFieldName)
			GeneralPage_ValueFieldNameField.SelectItemByTag(Entity.ValueFieldName)
			lValues = DirectCast(Me.Entity.GetEntries, List(Of KeyValuePair(Of String, Expression)))
			' The table is rendered for at most 1000 entries. For example, 1000 entries are shown
			' as rows, while 1001 hide the table and show the label and the download button
			' instead.
			If lValues.Count > 1000 Then
				'too many values to show in the talbe on the UI
				ContentPage_RowsTable.Visible = False
				ContentPage_TooManyValuesLabel.Visible = True
				ContentPage_DownloadValuesButton.Visible = True
			Else
				For Each lRow In lValues
					' Row ids are fresh GUIDs, unrelated to the entry keys.
					Dim lRowObject = ContentPage_RowsTable.Rows.AddItem(New QuabeTor.Server.Ui.Table.TableRow(Guid.NewGuid.ToString(), False))
					lRowObject.Cells.Add(New QuabeTor.Server.Ui.Table.TableTextCell(lRow.Key))
					lRowObject.Cells.Add(New QuabeTor.Server.Ui.Table.TableTextCell(lRow.Value.ToCode))
				Next
				ContentPage_RowsTable.Visible = True
				ContentPage_TooManyValuesLabel.Visible = False
				ContentPage_DownloadValuesButton.Visible = False
			End If
		End Sub

		''' <summary>
		''' Writes the data from the user interface back to the entity.
		''' </summary>
		Protected Overrides Sub WriteEntityFromUserInterface()
			Entity.Name = GeneralPage_NameField.Text
			Entity.Datasource = GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)()
			Entity.UserMatchingMode = GeneralPage_UserMatchingModeField.GetSelectedTag(Of ValueTable.ValueTableUserMatchingMode)(ValueTable.ValueTableUserMatchingMode.None)
			Select Case Entity.UserMatchingMode
				Case ValueTable.ValueTableUserMatchingMode.None
					' With matching mode None the stored user field name is always empty, whatever
					' the disabled dropdown still shows.
					Entity.UserFieldName = String.Empty
				Case Else
					Entity.UserFieldName = GeneralPage_UserFieldNameField.GetSelectedTag(Of String)()
			End Select
			' The value field name is written regardless of matching mode.
			Entity.ValueFieldName = GeneralPage_ValueFieldNameField.GetSelectedTag(Of String)()
		End Sub

		''' <summary>
		''' Quotes a CSV field when it contains a comma, quote or line break.
		''' </summary>
		''' <param name="pText">The field text.</param>
		''' <returns>The field text, quoted when required.</returns>
		Private Shared Function ToCsvField(pText As String) As String
			If pText Is Nothing OrElse pText.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return pText
			Return """" & pText.Replace("""", """""") & """"
		End Function

#End Region

	End Class

End Namespace
