' Builds a two-page window sheet where the current user requests a document from one report, and
' stores a CreateReportDocumentRequest when Okay is clicked. The constructor keeps the report, and
' InitializeUi lays out the general page and a settings page whose file-type settings editor
' follows the file-type drop-down. The general page holds the report name, the file type, one
' input container per report parameter, and the distribution checkboxes. The Okay handler reads
' the same controls back and finds the parameter containers by their position on the first page,
' so the layout order and that lookup must stay aligned. Cancel closes the window without storing
' anything.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency
Imports System.Drawing
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui.Sheet
Imports QuabeTor.Server.Web
Imports QuabeTor.Server.Web.SingleSignOn

Namespace Services.Hub.Ui
	''' <summary>
	''' Every control is created once as a read-only property, so InitializeUi and the Okay handler
	''' work on the same instances.
	''' </summary>
	Friend Class CreateReportDocumentRequestSheet
		Inherits WindowSheet

#Region "CONSTRUCTORS"
		Friend Sub New(pReport As Report)
			MyBase.New(Symbol.Report, "[@HubService.Ui.CreateReportDocumentRequestSheet.Title@]")

			' Must be set before InitializeUi, because the layout reads the report's name,
			' parameters and supported file types.
			_Report = pReport

			' CREATE UI
			InitializeUi()
		End Sub
#End Region

#Region "PROPERTIES"
		Private ReadOnly Property Report As Report
			Get
				Return _Report
			End Get
		End Property
#End Region

#Region "MEMBERS"
		Private _Report As Report = Nothing
#End Region

#Region "CONTROLS"
		''' <summary>
		''' These property initializers run right after the base constructor call, so every control
		''' already exists when InitializeUi configures it.
		''' </summary>
		Private ReadOnly Property GeneralPage_GeneralDataGroup_ReportField As New TextField("[@HubService.Ui.CreateReportDocumentRequestSheet.GeneralPage.GeneralDataGroup.ReportField.Title@]")
		Private ReadOnly Property GeneralPage_GeneralDataGroup_FileTypeField As New DropDownField("[@HubService.Ui.CreateReportDocumentRequestSheet.GeneralPage.GeneralDataGroup.FileTypeField.Title@]")
		Private ReadOnly Property GeneralPage_DistributionGroup_AddToLibraryField As New CheckboxField("[@HubService.Ui.CreateReportDocumentRequestSheet.GeneralPage.DistributionGroup.AddToLibraryField.Title@]")
		''' <summary>
		''' The caption starts empty; InitializeUi fills it with the user's e-mail address, or hides
		''' the box when there is none.
		''' </summary>
		Private ReadOnly Property GeneralPage_DistributionGroup_SendByEMailField As New CheckboxField(String.Empty)
		Private ReadOnly Property AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor As New FileTypeSettingsEditor()
#End Region

#Region "METHODS"
		Private Sub InitializeUi()
			' Counts only parameters that are not hidden; this decides whether the parameters
			' group is shown at all.
			Dim lVisibleParameterCount As Int32 = 0

			' PAGE GENERAL
			With Pages.AddItem(New Sheet.SheetPage("[@HubService.Ui.CreateReportDocumentRequestSheet.GeneralPage.Title@]")).Components
				' GROUP GENERAL DATA
				With .AddItem(New Group("[@HubService.Ui.CreateReportDocumentRequestSheet.GeneralPage.GeneralDataGroup.Title@]")).CastAs(Of Group)()
					.Height = ComponentLength.FromAbsolute(135)

					With .Components
						' REPORT FIELD
						With GeneralPage_GeneralDataGroup_ReportField
							.IsReadOnly = True
							' Shown for information only; the report itself comes from the stored
							' field, not from this text.
							.Text = Report.Name
						End With

						.Add(GeneralPage_GeneralDataGroup_ReportField)

						' FILE TYPE FIELD
						.Add(GeneralPage_GeneralDataGroup_FileTypeField)

						' Keeps the settings editor on the chosen file type, passing
						' AdobePdfDocument as the fallback value to GetSelectedTag.
						AddHandler GeneralPage_GeneralDataGroup_FileTypeField.SelectionChanged, Sub()
							AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor.FileType = GeneralPage_GeneralDataGroup_FileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)
						End Sub
					End With
				End With

				' GROUP PARAMETERS
				If (Report.Parameters.Count > 0) Then
					' Added only when the report has parameters, which makes it the second
					' component of the first page; the Okay handler depends on that position under
					' the same condition.
					Dim lParametersGroup = .AddItem(New Group("[@HubService.Ui.CreateReportDocumentRequestSheet.GeneralPage.ParametersGroup.Title@]")).CastAs(Of Group)
					lParametersGroup.Height = ComponentLength.FromAbsolute(300)

					' One container fills the group and stacks the parameter controls vertically
					' 10 apart, with a vertical scrollbar always shown.
					With lParametersGroup.Components.AddItem(New Container(ComponentLength.FromPercentage(100), ComponentLength.FromPercentage(100), ControlStackDirection.Vertical, 10, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top)).CastAs(Of Container)
						.CustomCssStyleProperties.Add(CssStylePaddingRightProperty.FromPixels(20))
						.VerticalScrollingType = ControlScrollingType.Always

						' CREATE CONTROLS FOR PARAMETERS
						With .Components
							' Sorts by DisplayIndex, then by Name; two parameters that both have
							' DisplayIndex 1 appear in alphabetical order.
							For Each lParameter In From qParameter In Report.Parameters Order By qParameter.InputFieldSpecification.DisplayIndex, qParameter.Name
								' Compares exact runtime types, so a subclass of one of these
								' specification types matches no case.
								Select Case lParameter.InputFieldSpecification.GetType
									Case GetType(TextParameterInputFieldSpecification)
										.Add(New TextParameterInputFieldContainer(lParameter))

									Case GetType(DateTimeParameterInputFieldSpecification)
										.Add(New DateTimeParameterInputFieldContainer(lParameter))

									Case GetType(DropDownParameterInputFieldSpecification)
										.Add(New DropDownParameterInputFieldContainer(lParameter))

									Case GetType(BrowserParameterInputFieldSpecification)
										.Add(New BrowserParameterInputFieldContainer(lParameter))
								End Select

								' SET VISIBILITY
								.Last().Visible = Not lParameter.InputFieldSpecification.Hidden

								If Not lParameter.InputFieldSpecification.Hidden Then
									lVisibleParameterCount += 1
								End If
							Next
						End With

						' A report with three parameters that are all hidden keeps the group, and
						' so its position, but hides it.
						If (lVisibleParameterCount = 0) Then
							lParametersGroup.Visible = False
						End If
					End With
				End If

				' GROUP DISTRIBUTION
				With .AddItem(New Group("[@HubService.Ui.CreateReportDocumentRequestSheet.GeneralPage.DistributionGroup.Title@]")).CastAs(Of Group)()
					.Height = ComponentLength.FromAbsolute(125)

					With .Components
						' ADD TO LIBRARY FIELD
						.Add(GeneralPage_DistributionGroup_AddToLibraryField)

						' SEND BY E-MAIL FIELD
						With GeneralPage_DistributionGroup_SendByEMailField
							' Users without an e-mail address cannot choose e-mail delivery;
							' otherwise the localized caption has their address inserted.
							If (ServiceRequestContext.User.EMailAddress = String.Empty) Then
								.Visible = False
							Else
								.Caption = ServiceRequestContext.LanguageDictionary.Localize("[@HubService.Ui.CreateReportDocumentRequestSheet.GeneralPage.DistributionGroup.SendByEMailToSelfField.Title@]", ServiceRequestContext.User.EMailAddress)
							End If
						End With

						.Add(GeneralPage_DistributionGroup_SendByEMailField)
					End With
				End With
			End With

			' PAGE SETTINGS
			With Pages.AddItem(New Sheet.SheetPage("[@HubService.Ui.CreateReportDocumentRequestSheet.AdditionalSettingsPage.Title@]")).Components
				' GROUP FILE TYPE SETTINGS
				.AddItem(New Group("[@HubService.Ui.CreateReportDocumentRequestSheet.AdditionalSettingsPage.FileTypeSettingsGroup.Title@]")).CastAs(Of Group)().Components.Add(AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor)
			End With

			' Opens the sheet on the general page.
			SelectedPage = Pages.First()


			' BUTTONS
			HeaderButtons.Add(New Button(Symbol.Okay, "[@HubService.Ui.CreateReportDocumentRequestSheet.HeaderButton.Okay.Tooltip@]"))
			' The keys "Okay" and "Cancel" must match the cases in the header-button handler.
			HeaderButtons.Last().Key = "Okay"

			HeaderButtons.Add(New Button(Symbol.Cancel, "[@HubService.Ui.CreateReportDocumentRequestSheet.HeaderButton.Cancel.Tooltip@]"))
			HeaderButtons.Last().Key = "Cancel"

			' EVENTS
			AddHandler HeaderButtonClicked, AddressOf CreateReportDocumentRequestSheet_HeaderButtonClicked

			' INITIALIZE
			GeneralPage_GeneralDataGroup_FileTypeField.PopulateSelectedEnumValues(Report.GetSupportedFileTypes().ToArray)
		End Sub

		''' <summary>
		''' Together with GetWindowHeight, fixes the window at 800 by 700.
		''' </summary>
		Friend Overrides Function GetWindowWidth() As ComponentLength
			Return ComponentLength.FromAbsolute(800)
		End Function

		Friend Overrides Function GetWindowHeight() As ComponentLength
			Return ComponentLength.FromAbsolute(700)
		End Function
#End Region

#Region "EVENTS"
		''' <summary>
		''' pSender is the Key of the clicked header button.
		''' </summary>
		Private Sub CreateReportDocumentRequestSheet_HeaderButtonClicked(pSender As System.String)
			Select Case pSender
				Case "Okay"
					Dim lParametersContainer As Container = Nothing
					Dim lCreateReportDocumentRequest As New CreateReportDocumentRequest

					' BUILD CREATE REPORT DOCUMENT REQUEST
					lCreateReportDocumentRequest.Specification = New CreateReportDocumentFromReportSpecification(Report, GeneralPage_GeneralDataGroup_FileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument), AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor.GetEntity())
					lCreateReportDocumentRequest.User = ServiceRequestContext.User
					' The requester also receives the document.
					lCreateReportDocumentRequest.RecipientUser = lCreateReportDocumentRequest.User

					' CONNECT ADDITIONAL PARAMETER VALUES
					If (Report.Parameters.Count > 0) Then
						' REMINDER: THE SECOND COMPONENT OF THE FIRST PAGE CONTAINS ALL ADDITIONAL PARAMETERS
						lParametersContainer = Pages.First().Components()(1).CastAs(Of Group).Components().First().CastAs(Of Container)

						With lCreateReportDocumentRequest.Specification.CastAs(Of CreateReportDocumentFromReportSpecification)
							' Casts every component to IParameterInputFieldContainer and adds one
							' ParameterValue per parameter, named after it, with all of its input
							' values.
							For Each lParameterInputFieldComponent As IParameterInputFieldContainer In lParametersContainer.Components
								.ParameterValues.Add(New ParameterValue)

								With .ParameterValues.Last
									.ParameterName = lParameterInputFieldComponent.Parameter.Name
									.Values.AddRange(lParameterInputFieldComponent.GetValues)
								End With
							Next
						End With
					End If

					' BUILD SERVICE REQUEST

					' ADD TO LIBRARY
					lCreateReportDocumentRequest.AddToLibrary = GeneralPage_DistributionGroup_AddToLibraryField.Checked

					' SEND BY E-MAIL
					lCreateReportDocumentRequest.SendByEMail = GeneralPage_DistributionGroup_SendByEMailField.Checked
					' No custom e-mail text, and the document is not used as the message body.
					lCreateReportDocumentRequest.CustomEMailMessageBody = Nothing
					lCreateReportDocumentRequest.CustomEMailMessageSubject = Nothing
					lCreateReportDocumentRequest.UseReportDocumentAsEMailMessageBody = False

					lCreateReportDocumentRequest.Origin = Request.RequestOrigin.HubService
					' Stored with the hub as its origin and marked as not yet processed.
					lCreateReportDocumentRequest.HasBeenProcessed = False

					' Stored before the window closes, so a failure here leaves the sheet open.
					lCreateReportDocumentRequest.Persist()

					' CLOSE WINDOW
					Window.Close(New Window.WindowResult(Window, Nothing, Nothing, True))

				Case "Cancel"
					' Cancel closes with a different result and persists nothing.
					Window.Close(New Window.WindowResult(Window, Nothing, Nothing, False, True))
			End Select
		End Sub
#End Region

	End Class
End Namespace
