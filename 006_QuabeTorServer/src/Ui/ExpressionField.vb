' Provides an input field for editing an expression as code text, with buttons that insert dynamic
' portions at the caret, open a full expression editor, or check syntax. The text input holds the
' code. The Expression property parses that text on every read and writes code back on every set,
' so the text is the only stored form of the value. Which portion kinds the insert button offers
' depends on the field's ExpressionType and on lists kept in a per-session ExpressionFieldContext,
' read at click time. Clicking insert opens a browser of portion kinds, and its close handler
' opens a second picker whose callback builds a portion or constant and hands its code to
' InsertCode.
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Printing

Namespace Ui
    Friend Class ExpressionField
        Inherits InputField
        ''' <summary>
        ''' The constructor passes a single TextInput as the field's component list, and this
        ''' property relies on it being the first component; every member that reads or writes the
        ''' text goes through it.
        ''' </summary>
        Private ReadOnly Property Input As TextInput
            Get
                Return Me.FieldComponents.First
            End Get
        End Property
        ''' <summary>
        ''' Gets or sets whether the underlying text input is a single browser line or is a real multiline text box.
        ''' </summary>
        Friend Property Multiline As Boolean
            Get
                Return Me.Input.Multiline
            End Get
            Set(ByVal pValue As Boolean)
                Me.Input.Multiline = pValue
                ' Switching to multiline also stretches the input to the full height of its
                ' container, and switching back returns it to automatic height, so the two
                ' settings always change together.
                Select Case pValue
                    Case True
                        Me.Input.Height = ComponentLength.FromPercentage(100)
                    Case False
                        Me.Input.Height = ComponentLength.FromAutomatic
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Buttons are looked up by position. Indices 0, 1 and 2 match the order in which the
        ''' constructor adds the insert, editor and validation buttons, so that order must not
        ''' change.
        ''' </summary>
        Private ReadOnly Property InsertPortionButton As Button
            Get
                Return Me.Buttons(0).CastAs(Of Button)()
            End Get
        End Property

        Private ReadOnly Property OpenEditorButton As Button
            Get
                Return Me.Buttons(1).CastAs(Of Button)()
            End Get
        End Property

        Private ReadOnly Property ValidateSyntaxButton As Button
            Get
                Return Me.Buttons(2).CastAs(Of Button)()
            End Get
        End Property

        ''' <summary>
        ''' The numeric values are set explicitly and are not in declaration order
        ''' (ParameterDefaultValue is 2, ParameterValue is 3). Keep each value as it is when adding
        ''' or reordering members, because the byte value, not the position, identifies the member.
        ''' </summary>
        Friend Enum ExpressionType As Byte
            DefaultDynamic = 0
            DatasourcePreCacheRebuildFilterValue = 1
            ParameterValue = 3
            ParameterDefaultValue = 2
            GlobalVariable = 4
            SplittedReportDocumentOutputPath = 5
            OpenIdConnectIdentityProviderUserPropertyRule = 6
            NumberOfParallelizedTaskJobs = 7
        End Enum

        ''' <summary>
        ''' Defaults to DefaultDynamic, the type for which GetAvailablePortionTypes allows the most
        ''' portion kinds.
        ''' </summary>
        Private _Type As ExpressionType = ExpressionType.DefaultDynamic

        ''' <summary>
        ''' Only stores the value. Setting Type after construction does not change
        ''' ExpressionParameters, which the constructor fills from the type it was given. The new
        ''' type does take effect on the next insert-button click and the next time the editor is
        ''' opened.
        ''' </summary>
        Friend Property Type As ExpressionType
            Get
                Return _Type
            End Get
            Set(ByVal pValue As ExpressionType)
                _Type = pValue
            End Set
        End Property

        ''' <summary>
        ''' Session-wide lists that the insert pickers offer. All expression fields in the same
        ''' session share one instance through GetContext, and each Has/Get helper reads it when
        ''' called, so the lists' contents at the time the insert button is clicked decide what is
        ''' offered.
        ''' </summary>
        Friend Class ExpressionFieldContext
            Friend ReadOnly Property CycleValueNames As New List(Of String)
            Friend ReadOnly Property LocalVariableNames As New List(Of String)
            Friend ReadOnly Property ReportDocumentInformations As New List(Of ReportDocumentCreatingAction.CreatedReportDocumentInformation)
            Friend ReadOnly Property ReportParameters As New List(Of Parameter)
            Friend ReadOnly Property TaskParameters As New List(Of Parameter)
        End Class

        ''' <summary>
        ''' The text is the stored value. Reading parses the current text with FromCode. Writing
        ''' Nothing clears the input to an empty string, so a read afterwards parses empty text
        ''' rather than returning Nothing.
        ''' </summary>
        Friend Property Expression As Expression
            Get
                Return Expression.FromCode(Me.Input.Text)
            End Get
            Set(ByVal pExpression As Expression)
                If pExpression Is Nothing Then
                    Me.Input.Text = String.Empty
                Else
                    Me.Input.Text = pExpression.ToCode
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether the expression editor is enabled.
        ''' </summary>
        Friend Property AllowOpenEditor As Boolean
            Get
                ' The button's visibility is the stored flag; there is no separate field behind
                ' it.
                Return Me.OpenEditorButton.Visible
            End Get
            Set(ByVal pValue As Boolean)
                Me.OpenEditorButton.Visible = pValue
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether the syntax validation button is enabled.
        ''' </summary>
        Friend Property AllowValidateSyntax As Boolean
            Get
                Return Me.ValidateSyntaxButton.Visible
            End Get
            Set(ByVal pValue As Boolean)
                Me.ValidateSyntaxButton.Visible = pValue
            End Set
        End Property

        ''' <summary>
        ''' Named parameters that expressions in this field may refer to. The constructor fills the
        ''' list for some types, and because the list itself is exposed, callers can add more; once
        ''' it is non-empty, the expression-parameter portion appears in the insert browser.
        ''' </summary>
        Private ReadOnly _ExpressionParameters As New List(Of Expression.ExpressionParameter)

        Friend ReadOnly Property ExpressionParameters As List(Of Expression.ExpressionParameter)
            Get
                Return _ExpressionParameters
            End Get
        End Property

        ''' <summary>
        ''' Order matters here. The TextInput goes to the base class so Input can find it. The
        ''' buttons must exist before the Allow properties and the handlers, since those reach the
        ''' buttons by index. The type-specific parameters are added only here.
        ''' </summary>
        Friend Sub New(ByVal pTitle As String, ByVal pType As ExpressionType)
            MyBase.New(pTitle, {New TextInput})

            Me.Type = pType

            Me.Buttons.AddItems(New Button(Symbol.Add, "[@Core.Ui.ExpressionField.InsertDynamicPortionButton.Tooltip@]"),
                                New Button(Symbol.ExpandAllSides, "[@Core.Ui.ExpressionField.OpenEditorButton.Tooltip@]"),
                                New Button(Symbol.Test, "[@Core.Ui.ExpressionField.ValidateSyntaxButton.Tooltip@]")
                                )

            ' Syntax validation starts hidden; a caller has to set AllowValidateSyntax to show the
            ' button.
            Me.AllowValidateSyntax = False

            ' Example: a SplittedReportDocumentOutputPath field starts with two parameters,
            ' PageNumber and PageTitle, and an OpenIdConnectIdentityProviderUserPropertyRule field
            ' starts with IdpUser. Every other type starts with none. Descriptions are localized
            ' once, with the current request's dictionary, at construction time.
            Select Case pType
                Case ExpressionType.SplittedReportDocumentOutputPath
                    Me.ExpressionParameters.Add(New Expression.ExpressionParameter("PageNumber", ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.ExpressionField.ParameterDescription.SplittedReportDocumentOutputPath.PageNumber@]")))
                    Me.ExpressionParameters.Add(New Expression.ExpressionParameter("PageTitle", ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.ExpressionField.ParameterDescription.SplittedReportDocumentOutputPath.PageTitle@]")))
                Case ExpressionType.OpenIdConnectIdentityProviderUserPropertyRule
                    Me.ExpressionParameters.Add(New Expression.ExpressionParameter("IdpUser", ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.ExpressionField.ParameterDescription.OpenIdConnectIdentityProviderUserPropertyRule.IdpUser@]")))
            End Select

            AddHandler Me.InsertPortionButton.Clicked, AddressOf Me.InsertPortionButton_Clicked
            AddHandler Me.OpenEditorButton.Clicked, AddressOf Me.OpenEditorButton_Clicked
            ' The validate button checks the expression parsed from the text at click time. The
            ' key argument of the click event is not used.
            AddHandler Me.ValidateSyntaxButton.Clicked, Sub(pKey As String)
                                                            UiSupporter.PerformSyntaxValidation(Me.Expression, Nothing)
                                                        End Sub

        End Sub

        ''' <summary>
        ''' Splices pCode into the raw text at the browser's caret or over its selected range, then
        ''' writes the result back through the Expression property. The selection end index is used
        ''' as inclusive, so the character at that index is replaced too. The indices read are those
        ''' current when this runs; for picker callbacks that is when the picker closes, not when
        ''' the insert button was clicked.
        ''' </summary>
        Private Sub InsertCode(ByVal pCode As String)

            Dim lCode As String = String.Empty

            ' The raw input text is used as typed. This check guards against the text being
            ' Nothing, in which case the insertion starts from empty code.
            If Me.Input.Text IsNot Nothing Then
                lCode = Me.Input.Text
            End If

            ' The selection indices come from the browser view state and are applied to the raw
            ' input text they were taken from.
            If Me.Input.ViewStateHasSelection Then
                ' Example with text "abcdef" (length 6) and a selection from 2 to 3: the Case Else
                ' branch keeps "ab", adds pCode and keeps "ef" from index 4. With a selection from
                ' 2 to 5, the end reaches the last index 5, so the result is "ab" followed by
                ' pCode.
                Select Case Me.Input.ViewStateSelectionStartIndex
                    Case 0
                        ' A selection that starts at the first character keeps only what follows
                        ' the end index, after the inserted code.
                        lCode = pCode & lCode.Substring(Me.Input.ViewStateSelectionEndIndex + 1)
                    Case Else
                        If Me.Input.ViewStateSelectionEndIndex >= lCode.Length - 1 Then
                            lCode = lCode.Substring(0, Me.Input.ViewStateSelectionStartIndex) & pCode
                        Else
                            lCode = lCode.Substring(0, Me.Input.ViewStateSelectionStartIndex) & pCode & lCode.Substring(Me.Input.ViewStateSelectionEndIndex + 1)
                        End If
                End Select
            Else
                ' Without a selection, the start index is the caret position. For "abc", caret 0
                ' prepends, caret 3 (past the last index 2) appends, and caret 1 gives "a", pCode,
                ' "bc". On empty text the length is 0, so caret 0 takes the prepend branch and the
                ' result is just pCode.
                Select Case Me.Input.ViewStateSelectionStartIndex
                    Case 0
                        lCode = pCode & lCode
                    Case Is > lCode.Length - 1
                        lCode = lCode & pCode
                    Case Else
                        lCode = lCode.Substring(0, Me.Input.ViewStateSelectionStartIndex) & pCode & lCode.Substring(Me.Input.ViewStateSelectionStartIndex)
                End Select

            End If

            ' Writing through the setter replaces the text with the parsed expression's ToCode
            ' form, so the displayed text comes from the parsed expression rather than the spliced
            ' string.
            Me.Expression = Expression.FromCode(lCode)

            ' If the spliced code parses to an empty expression, the field is cleared: setting
            ' Nothing writes an empty string to the input.
            If Me.Expression.IsEmpty Then
                Me.Expression = Nothing
            End If

        End Sub

        Private Sub InsertPortion(ByVal pPortion As ExpressionPortion)

            ' Portions are inserted as their code text, so they go through the same splice and
            ' re-parse as constant code does.
            Me.InsertCode(pPortion.ToCode)

        End Sub

        ''' <summary>
        ''' Creates the shared context on first use in a session, under the key
        ''' ExpressionFieldContext, and returns the same stored object afterwards. Additions made to
        ''' its lists therefore last for the rest of the session and are seen by every field that
        ''' calls this.
        ''' </summary>
        Friend Shared Function GetContext() As ExpressionFieldContext

            If UiServiceRequestContext.Session("ExpressionFieldContext") Is Nothing Then
                UiServiceRequestContext.Session("ExpressionFieldContext") = New ExpressionFieldContext
            End If

            Return DirectCast(UiServiceRequestContext.Session("ExpressionFieldContext"), ExpressionFieldContext)

        End Function

        ''' <summary>
        ''' Each Has helper reports whether the matching context list is non-empty.
        ''' GetAvailablePortionTypes uses them so that context-driven portion kinds are offered only
        ''' when their picker would have something to list.
        ''' </summary>
        Private Function HasCycleValueNames() As Boolean

            If ExpressionField.GetContext.CycleValueNames.Count > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        Private Function GetCycleValueNames() As IEnumerable(Of String)

            Return ExpressionField.GetContext.CycleValueNames

        End Function

        Private Function HasLocalVariableNames() As Boolean

            If ExpressionField.GetContext.LocalVariableNames.Count > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        Private Function GetLocalVariableNames() As IEnumerable(Of String)

            Return ExpressionField.GetContext.LocalVariableNames

        End Function

        Private Function HasReportDocumentInformations() As Boolean

            If ExpressionField.GetContext.ReportDocumentInformations.Count > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Overload limited to one file type. It returns at the first match, so it answers whether
        ''' at least one created report document of pFileType exists, for example whether any HTML
        ''' document is there for the HTML body portion.
        ''' </summary>
        Private Function HasReportDocumentInformations(ByVal pFileType As FileType) As Boolean

            For Each lElement In ExpressionField.GetContext.ReportDocumentInformations
                If lElement.FileType = pFileType Then Return True
            Next lElement

            Return False

        End Function

        Private Function GetReportDocumentInformations() As IEnumerable(Of ReportDocumentCreatingAction.CreatedReportDocumentInformation)

            Return ExpressionField.GetContext.ReportDocumentInformations

        End Function

        ''' <summary>
        ''' Keeps the context order and collects the matches into a new list, so later changes to
        ''' the context list do not alter the returned result.
        ''' </summary>
        Private Function GetReportDocumentInformations(ByVal pFileType As FileType) As IEnumerable(Of ReportDocumentCreatingAction.CreatedReportDocumentInformation)

            Dim lResult As New List(Of ReportDocumentCreatingAction.CreatedReportDocumentInformation)

            For Each lElement In ExpressionField.GetContext.ReportDocumentInformations
                If lElement.FileType = pFileType Then
                    lResult.Add(lElement)
                End If
            Next lElement

            Return lResult

        End Function

        Private Function HasReportParameters() As Boolean

            If ExpressionField.GetContext.ReportParameters.Count > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        Private Function GetReportParameters() As IEnumerable(Of Parameter)

            Return ExpressionField.GetContext.ReportParameters

        End Function

        Private Function HasTaskParameters() As Boolean

            If ExpressionField.GetContext.TaskParameters.Count > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        Private Function GetTaskParameters() As IEnumerable(Of Parameter)

            Return ExpressionField.GetContext.TaskParameters

        End Function

        ''' <summary>
        ''' Unlike the other Has helpers, this reads the field's own ExpressionParameters, not the
        ''' session context.
        ''' </summary>
        Private Function HasExpressionParameters() As Boolean

            If Me.ExpressionParameters.Count > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        Private Function GetExpressionParameters() As IEnumerable(Of Expression.ExpressionParameter)

            Return Me.ExpressionParameters

        End Function

        ''' <summary>
        ''' Builds the ordered list of portion kinds for the insert browser; the order of the Add
        ''' calls is the order shown. Example: a GlobalVariable field adds nothing here unless
        ''' parameters were added to ExpressionParameters. An
        ''' OpenIdConnectIdentityProviderUserPropertyRule field with an empty context gets only
        ''' ExpressionParameterExpressionPortion and GlobalVariableExpressionPortion.
        ''' </summary>
        Private Function GetAvailablePortionTypes() As IEnumerable(Of System.Type)

            Dim lResult As New List(Of System.Type)

            If Me.Type = ExpressionType.DefaultDynamic OrElse Me.Type = ExpressionType.SplittedReportDocumentOutputPath Then
                If Me.HasCycleValueNames Then
                    lResult.Add(GetType(CycleValueExpressionPortion))
                End If
            End If


            If Me.HasExpressionParameters Then
                lResult.Add(GetType(ExpressionParameterExpressionPortion))
            End If


            ' Offered to every type except GlobalVariable, whatever the context holds.
            If Me.Type <> ExpressionType.GlobalVariable Then
                lResult.Add(GetType(GlobalVariableExpressionPortion))
            End If


            If Me.Type = ExpressionType.DefaultDynamic OrElse Me.Type = ExpressionType.SplittedReportDocumentOutputPath Then
                If Me.HasLocalVariableNames Then
                    lResult.Add(GetType(LocalVariableExpressionPortion))
                End If
            End If


            ' These five kinds need no context list and are offered for DefaultDynamic and
            ' SplittedReportDocumentOutputPath with no further check.
            If Me.Type = ExpressionType.DefaultDynamic OrElse Me.Type = ExpressionType.SplittedReportDocumentOutputPath Then
                lResult.Add(GetType(DatasourceFieldExpressionPortion))
                lResult.Add(GetType(DatasourceVariableExpressionPortion))
                lResult.Add(GetType(DatasourceObjectVisitorUrlExpressionPortion))
                lResult.Add(GetType(DatasourceExpressionResultExpressionPortion))
                lResult.Add(GetType(DatasourceObjectTitleExpressionPortion))
            End If

            If Me.Type = ExpressionType.DefaultDynamic OrElse Me.Type = ExpressionType.SplittedReportDocumentOutputPath Then
                If Me.HasReportParameters Then
                    lResult.Add(GetType(ReportParameterExpressionPortion))
                End If
            End If

            ' Report document portions are limited to DefaultDynamic. The HTML body kind
            ' additionally needs at least one created document of type HtmlDocument.
            If Me.Type = ExpressionType.DefaultDynamic Then
                If Me.HasReportDocumentInformations Then
                    lResult.Add(GetType(ReportDocumentTitleExpressionPortion))
                End If
            End If

            If Me.Type = ExpressionType.DefaultDynamic Then
                If Me.HasReportDocumentInformations(FileType.HtmlDocument) Then
                    lResult.Add(GetType(ReportDocumentHtmlBodyExpressionPortion))
                End If
            End If

            ' Task parameters are also offered to NumberOfParallelizedTaskJobs fields. For that
            ' type, this is the only context-driven portion kind enabled.
            If Me.Type = ExpressionType.DefaultDynamic OrElse Me.Type = ExpressionType.SplittedReportDocumentOutputPath OrElse Me.Type = ExpressionType.NumberOfParallelizedTaskJobs Then
                If Me.HasTaskParameters Then
                    lResult.Add(GetType(TaskParameterExpressionPortion))
                End If
            End If

            Return lResult

        End Function

        ''' <summary>
        ''' Shows the available portion kinds plus three fixed items (color, printer name, printer
        ''' paper source name) in one browser. Each fixed item gets a fresh GUID key and its
        ''' System.Type, and the close handler compares the returned tag against these types to
        ''' choose the follow-up picker.
        ''' </summary>
        Private Sub InsertPortionButton_Clicked(ByVal pSender As String)

            Dim lItems As New List(Of BrowserSheet.TitleDescriptionItem)

            For Each lElement In Me.GetAvailablePortionTypes
                lItems.Add(BrowserSheet.TitleDescriptionItem.FromEntityType(lElement))
            Next lElement

            lItems.Add(New BrowserSheet.TitleDescriptionItem(System.Guid.NewGuid.ToString, GetType(System.Drawing.Color), ServiceRequestContext.LanguageDictionary.Localize("Color"), ServiceRequestContext.LanguageDictionary.Localize("Allows you to pick a color from a collection of pre-defined colors, or to specify a custom color by providing RGB values or a hex code.")))

            lItems.Add(New BrowserSheet.TitleDescriptionItem(System.Guid.NewGuid.ToString, GetType(Printer), ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.ExpressionField.DynamicPortionItem.PrinterName.Title@]"), ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.ExpressionField.DynamicPortionItem.PrinterName.Description@]")))
            lItems.Add(New BrowserSheet.TitleDescriptionItem(System.Guid.NewGuid.ToString, GetType(PrinterPaperSource), ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.ExpressionField.DynamicPortionItem.PrinterPaperSourceName.Title@]"), ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.ExpressionField.DynamicPortionItem.PrinterPaperSourceName.Description@]")))

            Me.Page.DisplayWindow(BrowserSheet.CreateBrowserWindow(lItems, AddressOf Me.BrowseExpressionValueToInsertTypeWindow_Closed))
        End Sub

        Private Sub OpenEditorButton_Clicked(ByVal pSender As String)

            ' The editor receives the current parsed expression and the field's type. On confirm,
            ' the handler below replaces the whole text, unlike inserts, which splice at the
            ' caret.
            Me.Page.DisplayWindow(New Window(New ExpressionEditorSheet(Me.Expression, Me.Type), AddressOf Me.ExpressionEditorWindow_Closed))

        End Sub

        Private Sub ExpressionEditorWindow_Closed(ByVal pResult As Window.WindowResult)

            If pResult.HasBeenCancelled Then Exit Sub

            ' The window's entity is cast to Expression and written through the setter; a Nothing
            ' entity clears the text.
            Me.Expression = CType(pResult.Entity, Expression)

        End Sub

        ''' <summary>
        ''' Second stage of an insert: dispatches on the tag returned by the first browser and opens
        ''' a picker for that kind. Each picker callback does nothing on cancellation and otherwise
        ''' inserts at the current caret. Constants (color, printer name, paper source name) are
        ''' converted with FromConstant, and every other kind is built as a portion and inserted
        ''' through InsertPortion.
        ''' </summary>
        Private Sub BrowseExpressionValueToInsertTypeWindow_Closed(ByVal pResult As Window.WindowResult)

            If pResult.HasBeenCancelled Then Exit Sub

            Dim lTag = pResult.Tag
            ' Filled only in the cases that list plain names from the context. There, key, title
            ' and tag are the same string, so GetTag(Of String) returns the chosen name.
            Dim lItems As List(Of BrowserSheet.TextItem) = Nothing

            Select Case lTag
                Case GetType(System.Drawing.Color)
                    Me.Page.DisplayWindow(BrowserSheet.CreateColorBrowserWindow(
                            Sub(pWindowResult As Window.WindowResult)
                                If pWindowResult.HasBeenCancelled Then Exit Sub

                                Me.InsertCode(Expression.FromConstant(DirectCast(pWindowResult.Tag, System.Drawing.Color)).ToCode)

                            End Sub))
                Case GetType(Printer)
                    Me.Page.DisplayWindow(BrowserSheet.CreatePrinterNameBrowserWindow(
                            Sub(pWindowResult As Window.WindowResult)
                                If pWindowResult.HasBeenCancelled Then Exit Sub

                                Me.InsertCode(Expression.FromConstant(CType(pWindowResult.Tag, Printer).Name).ToCode)

                            End Sub))
                ' Paper sources belong to a printer, so this case first opens the printer picker
                ' and, once a printer is chosen, opens the paper source picker for that printer.
                ' Cancelling either step inserts nothing.
                Case GetType(PrinterPaperSource)
                    Me.Page.DisplayWindow(BrowserSheet.CreatePrinterNameBrowserWindow(
                           Sub(pWindowResult As Window.WindowResult)
                               If pWindowResult.HasBeenCancelled Then Exit Sub

                               Me.Page.DisplayWindow(BrowserSheet.CreatePrinterPaperSourceNameBrowserWindow(DirectCast(pWindowResult.Tag, Printer),
                               Sub(pInnerWindowResult As Window.WindowResult)
                                   If pInnerWindowResult.HasBeenCancelled Then Exit Sub

                                   Me.InsertCode(Expression.FromConstant(CType(pInnerWindowResult.Tag, PrinterPaperSource).Name).ToCode)

                               End Sub))

                           End Sub))
                Case GetType(CycleValueExpressionPortion)
                    lItems = New List(Of BrowserSheet.TextItem)
                    lItems.Clear()
                    For Each lElement In Me.GetCycleValueNames
                        lItems.Add(New BrowserSheet.TextItem(lElement, lElement, lElement))
                    Next lElement

                    Me.Page.DisplayWindow(BrowserSheet.CreateBrowserWindow(lItems, Sub(pWindowResult As Window.WindowResult)
                                                                                       If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                       Me.InsertPortion(New CycleValueExpressionPortion(pWindowResult.GetTag(Of String)))
                                                                                   End Sub))
                Case GetType(DatasourceFieldExpressionPortion)
                    Me.Page.DisplayWindow(BrowserSheet.CreateDatasourceFieldBrowserWindow(Sub(pWindowResult As Window.WindowResult)
                                                                                              If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                              Me.InsertPortion(New DatasourceFieldExpressionPortion(pWindowResult.GetTag(Of DatasourceFieldReference)))
                                                                                          End Sub))
                Case GetType(DatasourceVariableExpressionPortion)
                    Me.Page.DisplayWindow(BrowserSheet.CreateDatasourceVariableBrowserWindow(Sub(pWindowResult As Window.WindowResult)
                                                                                                 If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                                 Me.InsertPortion(New DatasourceVariableExpressionPortion(pWindowResult.GetTag(Of DatasourceVariableReference)))
                                                                                             End Sub))
                Case GetType(DatasourceObjectVisitorUrlExpressionPortion)
                    ' The object picker is limited by a selector that requires the
                    ' SupportsVisitorUrl feature; the title case below passes Nothing instead.
                    Me.Page.DisplayWindow(BrowserSheet.CreateDatasourceObjectBrowserWindow(New DatasourceObjectSelector({DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl}),
                                                                                           Sub(pWindowResult As Window.WindowResult)
                                                                                               If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                               Me.InsertPortion(New DatasourceObjectVisitorUrlExpressionPortion(pWindowResult.GetTag(Of DatasourceObjectReference)))
                                                                                           End Sub))
                Case GetType(DatasourceExpressionResultExpressionPortion)
                    Me.Page.DisplayWindow(BrowserSheet.CreateDatasourceBrowserWindow(Sub(pWindowResult As Window.WindowResult)
                                                                                         If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                         ' The portion is created for the chosen datasource
                                                                                         ' with an empty string as its second argument.
                                                                                         Me.InsertPortion(New DatasourceExpressionResultExpressionPortion(pWindowResult.GetTag(Of Datasource), String.Empty))
                                                                                     End Sub))
                Case GetType(DatasourceObjectTitleExpressionPortion)
                    Me.Page.DisplayWindow(BrowserSheet.CreateDatasourceObjectBrowserWindow(Nothing,
                                                                                           Sub(pWindowResult As Window.WindowResult)
                                                                                               If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                               Me.InsertPortion(New DatasourceObjectTitleExpressionPortion(pWindowResult.GetTag(Of DatasourceObjectReference)))
                                                                                           End Sub))
                Case GetType(GlobalVariableExpressionPortion)
                    Me.Page.DisplayWindow(BrowserSheet.CreateGlobalVariableBrowserWindow(Sub(pWindowResult As Window.WindowResult)
                                                                                             If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                             Me.InsertPortion(New GlobalVariableExpressionPortion(pWindowResult.GetTag(Of GlobalVariable)))
                                                                                         End Sub))
                Case GetType(LocalVariableExpressionPortion)
                    lItems = New List(Of BrowserSheet.TextItem)
                    lItems.Clear()
                    For Each lElement In Me.GetLocalVariableNames
                        lItems.Add(New BrowserSheet.TextItem(lElement, lElement, lElement))
                    Next lElement

                    Me.Page.DisplayWindow(BrowserSheet.CreateBrowserWindow(lItems, Sub(pWindowResult As Window.WindowResult)
                                                                                       If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                       Me.InsertPortion(New LocalVariableExpressionPortion(pWindowResult.GetTag(Of String)))
                                                                                   End Sub))

                Case GetType(ExpressionParameterExpressionPortion)
                    Me.Page.DisplayWindow(BrowserSheet.CreateExpressionParameterBrowserWindow(Sub(pWindowResult As Window.WindowResult)
                                                                                                  If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                                  ' The browser returns the whole ExpressionParameter,
                                                                                                  ' but only its Name goes into the portion; the list
                                                                                                  ' offered is this field's own parameters.
                                                                                                  Me.InsertPortion(New ExpressionParameterExpressionPortion(pWindowResult.GetTag(Of Expression.ExpressionParameter).Name))
                                                                                              End Sub,
                                                                                              Me.GetExpressionParameters.ToArray))
                Case GetType(ReportParameterExpressionPortion)
                    Me.Page.DisplayWindow(BrowserSheet.CreateParameterBrowserWindow(Sub(pWindowResult As Window.WindowResult)
                                                                                        If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                        ' Only the parameter's name is stored in the
                                                                                        ' portion. The task parameter case below works the
                                                                                        ' same way with the task parameter list.
                                                                                        Me.InsertPortion(New ReportParameterExpressionPortion(pWindowResult.GetTag(Of Parameter).Name))
                                                                                    End Sub, Me.GetReportParameters.ToArray))
                Case GetType(ReportDocumentTitleExpressionPortion)
                    lItems = New List(Of BrowserSheet.TextItem)
                    lItems.Clear()
                    ' Titles are listed by document name from all created documents, whatever
                    ' their file type, while the HTML body case below lists only HtmlDocument
                    ' entries.
                    For Each lElement In Me.GetReportDocumentInformations
                        lItems.Add(New BrowserSheet.TextItem(lElement.Name, lElement.Name, lElement.Name))
                    Next lElement

                    Me.Page.DisplayWindow(BrowserSheet.CreateBrowserWindow(lItems, Sub(pWindowResult As Window.WindowResult)
                                                                                       If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                       Me.InsertPortion(New ReportDocumentTitleExpressionPortion(pWindowResult.GetTag(Of String)))
                                                                                   End Sub))

                Case GetType(ReportDocumentHtmlBodyExpressionPortion)
                    lItems = New List(Of BrowserSheet.TextItem)
                    lItems.Clear()
                    For Each lElement In Me.GetReportDocumentInformations(FileType.HtmlDocument)
                        lItems.Add(New BrowserSheet.TextItem(lElement.Name, lElement.Name, lElement.Name))
                    Next lElement

                    Me.Page.DisplayWindow(BrowserSheet.CreateBrowserWindow(lItems, Sub(pWindowResult As Window.WindowResult)
                                                                                       If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                       Me.InsertPortion(New ReportDocumentHtmlBodyExpressionPortion(pWindowResult.GetTag(Of String)))
                                                                                   End Sub))
                Case GetType(TaskParameterExpressionPortion)
                    Me.Page.DisplayWindow(BrowserSheet.CreateParameterBrowserWindow(Sub(pWindowResult As Window.WindowResult)
                                                                                        If pWindowResult.HasBeenCancelled Then Exit Sub
                                                                                        Me.InsertPortion(New TaskParameterExpressionPortion(pWindowResult.GetTag(Of Parameter).Name))
                                                                                    End Sub, Me.GetTaskParameters.ToArray))
            End Select

        End Sub

    End Class

End Namespace
