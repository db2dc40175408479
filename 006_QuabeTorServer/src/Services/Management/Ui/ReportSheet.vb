' Provides the shared edit sheet for report entities: its general page holds name, description,
' condition, ID, designer launch argument, document settings and a parameters editor. The
' constructor creates every field, InitializeUi lays them out in three groups,
' LoadEntityIntoUserInterface fills them from Entity, and WriteEntityFromUserInterface copies the
' editable values back. Whenever the report parameters are loaded or edited, they are copied into
' the context returned by ExpressionField.GetContext, and that copy is emptied again when the
' window closes.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui
    ''' <summary>
    ''' Kept abstract and generic over Report subtypes, so each concrete report sheet reuses this
    ''' page and typed Entity access.
    ''' </summary>
    Friend MustInherit Class ReportSheet(Of T As Report)
        Inherits EntitySheet(Of T)

#Region "Index"
#End Region

#Region "Properties"
        ''' <summary>
        ''' These read-only auto-properties are assigned only through their backing fields in the
        ''' constructor, so every field exists before InitializeUi places it.
        ''' </summary>
        Protected ReadOnly Property GeneralPage_GeneralDataGroup_NameField As TextField

        Protected ReadOnly Property GeneralPage_GeneralDataGroup_DescriptionField As TextField

        Protected ReadOnly Property GeneralPage_DocumentSettingsGroup_DocumentTitleField As ExpressionField

        Protected ReadOnly Property GeneralPage_DocumentSettingsGroup_ActivateLibraryReportDocumentsExpirationField As CheckboxField

        Protected ReadOnly Property GeneralPage_DocumentSettingsGroup_MaximumLibraryReportDocumentAgeField As TimeSpanField

        Protected ReadOnly Property GeneralPage_DocumentSettingsGroup_DocumentTagsField As ExpressionsField

        Protected ReadOnly Property GeneralPage_GeneralDataGroup_ConditionField As ExpressionField

        Protected ReadOnly Property GeneralPage_GeneralDataGroup_IdField As TextField

        Protected ReadOnly Property GeneralPage_ParametersGroup_ParametersEditor As ParametersEditor

        Protected ReadOnly Property GeneralPage_GeneralDataGroup_DesignerLaunchArgumentField As TextField
#End Region

#Region "Constructors"
        Friend Sub New(pReport As T)
            ' The base sheet receives the report symbol together with the report, which may be
            ' Nothing when the parameterless constructor is used.
            MyBase.New(Symbol.Report, pReport)

            ' Each title is passed as a bracketed key in the [@...@] form rather than as display
            ' text.
            _GeneralPage_GeneralDataGroup_NameField = New TextField("[@ManagementService.Ui.ReportSheet.GeneralPage.GeneralDataGroup.NameField.Title@]")
            _GeneralPage_GeneralDataGroup_DescriptionField = New TextField("[@ManagementService.Ui.ReportSheet.GeneralPage.GeneralDataGroup.DescriptionField.Title@]")
            _GeneralPage_DocumentSettingsGroup_DocumentTitleField = New ExpressionField("[@ManagementService.Ui.ReportSheet.GeneralPage.DocumentSettingsGroup.DocumentTitleField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
            _GeneralPage_DocumentSettingsGroup_ActivateLibraryReportDocumentsExpirationField = New CheckboxField("[@ManagementService.Ui.ReportSheet.GeneralPage.DocumentSettingsGroup.ActivateLibraryReportDocumentExpirationField.Title@]")
            _GeneralPage_DocumentSettingsGroup_MaximumLibraryReportDocumentAgeField = New TimeSpanField("[@ManagementService.Ui.ReportSheet.GeneralPage.DocumentSettingsGroup.MaximumLibraryReportDocumentAgeField.Title@]")
            _GeneralPage_DocumentSettingsGroup_DocumentTagsField = New ExpressionsField("[@ManagementService.Ui.ReportSheet.GeneralPage.DocumentSettingsGroup.DocumentTagsField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
            _GeneralPage_GeneralDataGroup_ConditionField = New ExpressionField("[@ManagementService.Ui.ReportSheet.GeneralPage.GeneralDataGroup.ConditionField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
            ' Unlike the other fields, the ID field gets the literal title "ID" instead of a
            ' bracketed key.
            _GeneralPage_GeneralDataGroup_IdField = New TextField("ID")
            _GeneralPage_ParametersGroup_ParametersEditor = New ParametersEditor
            _GeneralPage_GeneralDataGroup_DesignerLaunchArgumentField = New TextField("[@ManagementService.Ui.ReportSheet.GeneralPage.GeneralDataGroup.DesignerLaunchArgumentField.Title@]")
        End Sub

        ''' <summary>
        ''' Chains to the main constructor with Nothing, so the fields are built the same way even
        ''' without a report.
        ''' </summary>
        Friend Sub New()
            Me.New(Nothing)
        End Sub
#End Region

#Region "User interface"
        ''' <summary>
        ''' The base UI is built first, and then one page is added with three fixed-height groups:
        ''' 250 for general data, 270 for document settings and 180 for parameters.
        ''' </summary>
        Protected Overrides Sub InitializeUi()
            MyBase.InitializeUi()

            With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ReportSheet.GeneralPage.Title@]")).Components

                Dim generalDataGroup As Group = .AddItem(New Group("[@ManagementService.Ui.ReportSheet.GeneralPage.GeneralDataGroup.Title@]")).CastAs(Of Group)
                generalDataGroup.Height = ComponentLength.FromAbsolute(250)
                With generalDataGroup.Components
                    .Add(GeneralPage_GeneralDataGroup_NameField)
                    With GeneralPage_GeneralDataGroup_DescriptionField
                        .Multiline = True
                        .Height = ComponentLength.FromAbsolute(75)
                    End With
                    .Add(GeneralPage_GeneralDataGroup_DescriptionField)
                    .Add(GeneralPage_GeneralDataGroup_ConditionField)
                    ' The ID and the launch argument are shown for reading or copying only, and
                    ' WriteEntityFromUserInterface never reads them back.
                    GeneralPage_GeneralDataGroup_IdField.IsReadOnly = True
                    .Add(GeneralPage_GeneralDataGroup_IdField)
                    GeneralPage_GeneralDataGroup_DesignerLaunchArgumentField.IsReadOnly = True
                    .Add(GeneralPage_GeneralDataGroup_DesignerLaunchArgumentField)
                End With

                Dim documentSettingsGroup As Group = .AddItem(New Group("[@ManagementService.Ui.ReportSheet.GeneralPage.DocumentSettingsGroup.Title@]")).CastAs(Of Group)
                documentSettingsGroup.Height = ComponentLength.FromAbsolute(270)
                With documentSettingsGroup.Components
                    .Add(GeneralPage_DocumentSettingsGroup_DocumentTitleField)
                    .Add(GeneralPage_DocumentSettingsGroup_ActivateLibraryReportDocumentsExpirationField)
                    ' The age field follows the checkbox through this handler alone, so it is
                    ' enabled only while expiration is checked.
                    AddHandler GeneralPage_DocumentSettingsGroup_ActivateLibraryReportDocumentsExpirationField.CheckedChanged,
                        Sub()
                            GeneralPage_DocumentSettingsGroup_MaximumLibraryReportDocumentAgeField.Enabled = GeneralPage_DocumentSettingsGroup_ActivateLibraryReportDocumentsExpirationField.Checked
                        End Sub
                    ' The field starts disabled and changes only when the checkbox raises
                    ' CheckedChanged.
                    GeneralPage_DocumentSettingsGroup_MaximumLibraryReportDocumentAgeField.Enabled = False
                    .Add(GeneralPage_DocumentSettingsGroup_MaximumLibraryReportDocumentAgeField)
                    ' The tags list takes the full height, filling whatever the group leaves after
                    ' the fields above it.
                    GeneralPage_DocumentSettingsGroup_DocumentTagsField.Height = ComponentLength.FromPercentage(100)
                    .Add(GeneralPage_DocumentSettingsGroup_DocumentTagsField)
                End With

                Dim parametersGroup As Group = .AddItem(New Group("[@ManagementService.Ui.ReportSheet.GeneralPage.ParametersGroup.Title@]")).CastAs(Of Group)
                parametersGroup.Height = ComponentLength.FromAbsolute(180)
                With parametersGroup.Components
                    With GeneralPage_ParametersGroup_ParametersEditor
                        .Width = ComponentLength.FromPercentage(100)
                        .Height = ComponentLength.FromPercentage(100)
                    End With
                    .Add(GeneralPage_ParametersGroup_ParametersEditor)
                    ' Any edit in the parameters editor rebuilds the expression context, so
                    ' expression fields see the report parameters straight away; the rebuild reads
                    ' Entity.Parameters.
                    AddHandler GeneralPage_ParametersGroup_ParametersEditor.ContentChanged,
                        Sub()
                            RefreshExpressionFieldContext()
                        End Sub
                End With
            End With
        End Sub

        ''' <summary>
        ''' The window size is fixed at 1000 by 830 in absolute units, the same for every report
        ''' sheet.
        ''' </summary>
        Friend Overrides Function GetWindowWidth() As ComponentLength
            Return ComponentLength.FromAbsolute(1000)
        End Function

        Friend Overrides Function GetWindowHeight() As ComponentLength
            Return ComponentLength.FromAbsolute(830)
        End Function

        ''' <summary>
        ''' The expression context is filled before any expression field receives its expression, so
        ''' condition, title and tags are shown against this report's parameters.
        ''' </summary>
        Protected Overrides Sub LoadEntityIntoUserInterface()
            'Refresh expression field context
            RefreshExpressionFieldContext()

            'Set fields
            GeneralPage_GeneralDataGroup_NameField.Text = Entity.Name
            GeneralPage_GeneralDataGroup_DescriptionField.Text = Entity.Description
            GeneralPage_GeneralDataGroup_ConditionField.Expression = Entity.Condition
            GeneralPage_GeneralDataGroup_IdField.Text = Entity.Id.ToString
            ' Each load builds a new launch argument, which also registers a new service token
            ' with the designer service.
            GeneralPage_GeneralDataGroup_DesignerLaunchArgumentField.Text = CreateDesignerLaunchArgument()

            GeneralPage_DocumentSettingsGroup_DocumentTitleField.Expression = Entity.DocumentTitle
            GeneralPage_DocumentSettingsGroup_ActivateLibraryReportDocumentsExpirationField.Checked = Entity.ActivateTimeBasedLibraryReportDocumentExpiration
            GeneralPage_DocumentSettingsGroup_MaximumLibraryReportDocumentAgeField.Value = Entity.MaximumLibraryReportDocumentAge
            ' The tags are passed to the field as an array; they return to the entity through
            ' ReplaceAll on write.
            GeneralPage_DocumentSettingsGroup_DocumentTagsField.Expressions = Entity.DocumentTags.ToArray
            GeneralPage_ParametersGroup_ParametersEditor.Parameters = Entity.Parameters
        End Sub

        ''' <summary>
        ''' Only the name, description, condition, title, expiration and tag values are written back
        ''' here; the ID, the launch argument and the parameters are not touched.
        ''' </summary>
        Protected Overrides Sub WriteEntityFromUserInterface()
            Entity.Name = GeneralPage_GeneralDataGroup_NameField.Text
            Entity.Description = GeneralPage_GeneralDataGroup_DescriptionField.Text
            Entity.Condition = GeneralPage_GeneralDataGroup_ConditionField.Expression

            Entity.DocumentTitle = GeneralPage_DocumentSettingsGroup_DocumentTitleField.Expression
            Entity.ActivateTimeBasedLibraryReportDocumentExpiration = GeneralPage_DocumentSettingsGroup_ActivateLibraryReportDocumentsExpirationField.Checked
            Entity.MaximumLibraryReportDocumentAge = GeneralPage_DocumentSettingsGroup_MaximumLibraryReportDocumentAgeField.Value
            ' ReplaceAll swaps the whole tag collection, so tags removed in the field disappear
            ' from the entity too.
            Entity.DocumentTags.ReplaceAll(GeneralPage_DocumentSettingsGroup_DocumentTagsField.Expressions)
        End Sub

        ''' <summary>
        ''' After the base close handling runs, the report parameters are removed from the
        ''' expression context so that no other sheet later sees this report's parameters there.
        ''' </summary>
        Friend Overrides Sub OnWindowClose()
            MyBase.OnWindowClose()

            ClearExpressionFieldContext()
        End Sub
#End Region

#Region "Helpers"
        ''' <summary>
        ''' Clear comes before AddRange, so each refresh replaces the parameter list instead of
        ''' appending duplicates. The list is read from Entity.Parameters, not from the editor.
        ''' </summary>
        ''' <summary>
        ''' The argument the designer starts with (read-only, to be copied): the report, its workspace, the
        ''' user's language, the designer service's root URL and a service token registered there for the
        ''' signed-in user, as XML encrypted with the designer's key and vector (all zero bytes).
        ''' </summary>
        Private Function CreateDesignerLaunchArgument() As String
            ' If no designer service is available, the method returns an empty string and the
            ' read-only field stays blank.
            Dim lDesignerService As Designer.DesignerService = Runtime.RuntimeContext.GetService(Of Designer.DesignerService)()
            If lDesignerService Is Nothing Then Return String.Empty

            ' The token is created for the current user and added to the designer service before
            ' its value is written into the argument.
            Dim lToken As New ServiceToken(ServiceRequestContext.User)
            lDesignerService.AddServiceToken(lToken)

            Dim lElement As New Xml.XmlElement("Designer")
            lElement.SetAttribute("ReportId", Entity.Id.ToString)
            lElement.SetAttribute("WorkspaceId", Persistency.Entities.Workspace.Current.Id.ToString)
            lElement.SetAttribute("LanguageCode", ServiceRequestContext.User.Language.Code)
            lElement.SetAttribute("RootUrl", ServiceRequestContext.Url.Scheme & "://" & ServiceRequestContext.Url.Host & ":" & ServiceRequestContext.Url.Port.ToString & "/Designer")
            lElement.SetAttribute("ServiceToken", lToken.Value)

            ' A 32-byte key with a 16-byte vector matches Rijndael's 256-bit key size and its
            ' default 128-bit block size.
            Using lRijndael As New System.Security.Cryptography.RijndaelManaged With {.Key = New Byte(31) {}, .IV = New Byte(15) {}}
                Using lEncryptor As System.Security.Cryptography.ICryptoTransform = lRijndael.CreateEncryptor
                    ' The XML text is encoded as UTF-8, encrypted in a single TransformFinalBlock
                    ' call, and then Base64-encoded so the result can be shown and copied as plain
                    ' text.
                    Dim lData As Byte() = System.Text.Encoding.UTF8.GetBytes(lElement.GetXmlCode)
                    Return Convert.ToBase64String(lEncryptor.TransformFinalBlock(lData, 0, lData.Length))
                End Using
            End Using
        End Function

        Private Sub RefreshExpressionFieldContext()
            With ExpressionField.GetContext
                ' With no report parameters in Entity.Parameters, the context is left with an
                ' empty list.
                .ReportParameters.Clear()

                .ReportParameters.AddRange(Entity.Parameters)
            End With
        End Sub

        ''' <summary>
        ''' Only the report parameters are cleared; nothing else in the context is touched.
        ''' </summary>
        Private Sub ClearExpressionFieldContext()
            With ExpressionField.GetContext
                .ReportParameters.Clear()
            End With
        End Sub
#End Region

    End Class
End Namespace
