' Renders a complete HTML page for a session and routes browser view state and events back to the
' server-side components on it. The page's content container puts the main menu first and the
' current sheet second, side by side, and it also holds a list of windows and at most one
' notification dialog drawn as overlays after that container. AppendOuterHtmlCode fills a themed
' template with the session id, title, CSS, scripts and body, and it gets the body from
' AppendInnerHtmlCode. Initialize must run before Menu or Sheet is used, because both read the
' container's children by position. Incoming view state and event requests find their target by id
' across the container, the windows and the dialog.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Web

Namespace Ui
Friend MustInherit Class Page
   Inherits Component

   ''' <summary>
   ''' Holds the single notification dialog. Nothing means no dialog is shown, and
   ''' AppendInnerHtmlCode and GetAllComponents then skip it.
   ''' </summary>
   Private ReadOnly m_NotificationDialog As ComponentScalarProperty(Of NotificationDialog)

   Private _Title As String = String.Empty
   ''' <summary>
   ''' Returned by UpdateScope. Nothing in this class assigns it, so it stays InnerHtml.
   ''' </summary>
   Private _UpdateScope As ComponentUpdateScope = ComponentUpdateScope.InnerHtml

   ''' <summary>
   ''' Child order matters here: index 0 is the MainMenu and index 1, when present, is the current
   ''' PageSheet.
   ''' </summary>
   Private _ContentContainer As Container
   Private _Windows As ComponentListProperty(Of Window)

   ''' <summary>
   ''' Menu_ItemSelected calls this with the selected menu key, and the sheet it returns becomes the
   ''' page's sheet.
   ''' </summary>
   Protected MustOverride Function GetSheetByMenuKey(pKey As String) As PageSheet


   Private ReadOnly Property Title As String
      Get
         Return Me._Title
      End Get
   End Property
   Friend Overrides ReadOnly Property UpdateScope As ComponentUpdateScope
      Get
         Return Me._UpdateScope
      End Get
   End Property

   Private ReadOnly Property ContentContainer As Container
      Get
         Return Me._ContentContainer
      End Get
   End Property
   Protected Property Menu As MainMenu
      Get
         ' Relies on Initialize having added the menu as the container's first child.
         Return Me.ContentContainer.ChildComponents.First.CastAs(Of MainMenu)()
      End Get
      Private Set(value As MainMenu)
         ' Overwrites slot 0, so the menu slot must already exist.
         Me.ContentContainer.Components(0) = value
      End Set
   End Property
   ''' <summary>
   ''' Width of the menu column in pixels. The template style and both overlay types use it, so
   ''' overlays line up with the menu column.
   ''' </summary>
   Friend Overridable ReadOnly Property MenuWidth As Integer
      Get
         Return 250
      End Get
   End Property
   Protected Property Sheet As PageSheet
      Get
         ' Once a sheet is set it is the last child, because the setter always appends it after
         ' the menu.
         Return Me.ContentContainer.ChildComponents.Last.CastAs(Of PageSheet)()
      End Get
      Set(value As PageSheet)
         ' Keeps the container at menu plus one sheet. With 1 child the new sheet is simply
         ' appended; with 2, the old sheet at index 1 is dropped first.
         If (Me.ContentContainer.Components.Count = 2) Then
            Me.ContentContainer.Components.RemoveAt(1)
         End If
         Me.ContentContainer.Components.Add(value)
      End Set
   End Property
   Protected Property NotificationDialog As NotificationDialog
      Get
         Return Me.m_NotificationDialog.Value
      End Get
      Set(value As NotificationDialog)
         Me.m_NotificationDialog.Value = value
      End Set
   End Property
   Private ReadOnly Property Windows As ComponentListProperty(Of Window)
      Get
         Return Me._Windows
      End Get
   End Property

   Friend Sub New(pTitle As String)
      ' The page starts with no notification dialog.
      Me.m_NotificationDialog = New ComponentScalarProperty(Of NotificationDialog)(Me, Nothing)
      ' A full-size horizontal stack, so the menu and the sheet sit next to each other.
      Me._ContentContainer = New Container(ComponentLength.FromPercentage(100), ComponentLength.FromPercentage(100), ControlStackDirection.Horizontal, 0, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top)
      Me._Windows = New ComponentListProperty(Of Window)(Me)
      Me._Title = pTitle
   End Sub
   Friend Overridable Sub Initialize()
      ' Added first so the Menu getter finds the menu at index 0; the handlers are then attached
      ' to that instance.
      Me.ContentContainer.Components.Add(New MainMenu())
      AddHandler Me.Menu.ItemClicked, AddressOf Me.Menu_ItemClicked
      AddHandler Me.Menu.ItemSelected, AddressOf Me.Menu_ItemSelected
   End Sub
   Friend NotOverridable Overrides Sub AppendOuterHtmlCode(pCodeBuilder As System.Text.StringBuilder)
      ' Configuration is read on every render; EnableDebugMode decides whether CSS and JS are
      ' minified.
      Dim lServerConfiguration As ServerConfiguration = ServerConfiguration.Read()
      Dim lTheme As Theme
      Dim lCssIncludesCodeBuilder As System.Text.StringBuilder = Nothing
      Dim lJsIncludesCodeBuilder As System.Text.StringBuilder = Nothing
      Dim lBodyContentCodeBuilder As System.Text.StringBuilder = Nothing

      ' A request without a user falls back to the "Default" theme.
      If (ServiceRequestContext.User Is Nothing) Then
         lTheme = UiSupporter.GetTheme("Default")
      Else
         lTheme = UiSupporter.GetTheme(ServiceRequestContext.User.ThemeName)
      End If

      ' The themed template is appended, and each Replace below then rewrites placeholders in the
      ' whole builder.
      pCodeBuilder.Append(lTheme.Apply(My.Resources.BaseResources.Ui_Page_htm))
      pCodeBuilder.Replace("@@PageTemplate.SessionId@@", UiServiceRequestContext.Session.Id)
      pCodeBuilder.Replace("@@PageTemplate.Title@@", Me.Title)

      lCssIncludesCodeBuilder = New System.Text.StringBuilder()
      With lCssIncludesCodeBuilder
         ' Each CSS include passes through the theme; the JS includes below do not.
         For Each iCssInclude As String In Me.GetCssIncludes()
            .Append(lTheme.Apply(iCssInclude))
         Next
      End With
      ' Debug mode inserts the CSS as written; otherwise CssSupporter.Minify shrinks it first.
      pCodeBuilder.Replace("/*PageTemplate.ImportedCss*/", If(lServerConfiguration.EnableDebugMode, lCssIncludesCodeBuilder.ToString(), CssSupporter.Minify(lCssIncludesCodeBuilder.ToString())))

      lJsIncludesCodeBuilder = New System.Text.StringBuilder()
      With lJsIncludesCodeBuilder
         For Each iJsInclude As String In Me.GetJsIncludes()
            .Append(iJsInclude)
         Next
      End With
      ' Same choice for scripts: unchanged in debug mode, minified otherwise.
      pCodeBuilder.Replace("/*PageTemplate.ImportedJs*/", If(lServerConfiguration.EnableDebugMode, lJsIncludesCodeBuilder.ToString(), JavaScriptSupporter.Minify(lJsIncludesCodeBuilder.ToString())))

      lBodyContentCodeBuilder = New System.Text.StringBuilder()
      With lBodyContentCodeBuilder
         ' Wraps the inner HTML in a page element that carries this component's id and concrete
         ' type name and is laid out as a full-size flex row.
         .Append($"<page id='{Me.Id.ToString()}'      data-componenttype='{Me.GetType().Name}'      style='{New CssStylePropertyCollection(CssStyleDisplayProperty.FromFlex(), CssStyleFlexDirectionProperty.FromRow(), CssStyleJustifyContentProperty.FromFlexStart(), CssStyleAlignItemsProperty.FromFlexStart(), CssStyleWidthProperty.FromPercentage(100), CssStyleHeightProperty.FromPercentage(100)).ToCssDeclaration()}'>")
         .Append(Me.ToInnerHtmlCode())
         .Append("</page>")
      End With
      ' Body content goes in after the CSS and JS placeholders have already been replaced.
      pCodeBuilder.Replace("@@PageTemplate.BodyContent@@", lBodyContentCodeBuilder.ToString())
      ' For the default MenuWidth of 250 this inserts a 250-pixel width declaration.
      pCodeBuilder.Replace("/*PageTemplate.MenuWidth*/", CssStyleWidthProperty.FromPixels(Me.MenuWidth).ToCssDeclaration())
   End Sub
   Friend NotOverridable Overrides Sub AppendInnerHtmlCode(pCodeBuilder As System.Text.StringBuilder)
      With pCodeBuilder
         ' The container is written first, so every window and the dialog come after it in
         ' document order.
         .Append(Me.ContentContainer.ToOuterHtmlCode())

         For Each iWindow As Window In Me.Windows
            .Append("<div class='Base_Page_WindowContainer'>")
            ' This overlay gets the menu's width so it covers the menu column, and the next
            ' overlay holds the window.
            .Append($"   <div class='Base_Page_WindowContainer_Container_MainMenuOverlay' style='{CssStyleWidthProperty.FromPixels(Me.MenuWidth).ToCssDeclaration()}'>")
            .Append("   </div>")
            .Append("   <div class='Base_Page_WindowContainer_Container_PageSheetOverlay'>")
            ' The window writes straight into the same builder, between the overlay's opening and
            ' closing tags.
            iWindow.AppendOuterHtmlCode(pCodeBuilder)
            .Append("   </div>")
            .Append("</div> ")
         Next
         ' The dialog is emitted after all windows.
         If Me.NotificationDialog IsNot Nothing Then
            .Append("<div class='Base_Page_NotificationDialogContainer'>")
            .Append($"   <div class='Base_Page_NotificationDialogContainer_Container_MainMenuOverlay' style='{CssStyleWidthProperty.FromPixels(Me.MenuWidth).ToCssDeclaration()}'>")
            .Append("   </div>")
            .Append("   <div class='Base_Page_NotificationDialogContainer_Container_PageSheetOverlay'>")
            Me.NotificationDialog.AppendOuterHtmlCode(pCodeBuilder)
            .Append("   </div>")
            .Append("</div> ")
         End If
      End With
   End Sub

   Friend Shared Function CreateEventHandlingRequestCall(pComponent As Component, pEventName As String, pEventSender As String, pEventData As String, pShowUiBlocker As Boolean) As String
      ' Builds a client call with every text argument HTML-encoded. The view-state context id
      ' names the owning sheet, and the blocker flag is written as a JavaScript boolean literal.
      Return $"Base_Page_Function_ServerConnector_RequestEventHandling('{HtmlSupporter.ConvertTextToHtml(pComponent.Id.ToString())}', '{HtmlSupporter.ConvertTextToHtml(pEventName)}','{HtmlSupporter.ConvertTextToHtml(pEventSender)}','{HtmlSupporter.ConvertTextToHtml(pEventData)}','{GetViewStateContextId(pComponent)}',{If(pShowUiBlocker, "true", "false")});"
   End Function
   Friend Shared Function CreateShowToolTipCall(pContent As String) As String
      ' In an inline handler, this is the element that raised the event.
      Return $"Base_Page_Function_Tooltip_Show(this, '{HtmlSupporter.ConvertTextToHtml(pContent)}')"
   End Function
   Friend Shared Function CreateHideToolTipCall() As String
      Return $"Base_Page_Function_Tooltip_Hide()"
   End Function

   ''' <summary>
   ''' Builds a new flat list on each call, in order: container tree, then windows, then the dialog.
   ''' </summary>
   Friend Function GetAllComponents() As IEnumerable(Of Component)
      Dim lResults As New List(Of Component)

      Me.CollectAllComponents(Me.ContentContainer, lResults)
      ' Iterates over a ToList snapshot of the windows.
      For Each iWindow As Window In Me.Windows.ToList()
         Me.CollectAllComponents(iWindow, lResults)
      Next
      If Me.NotificationDialog IsNot Nothing Then
         Me.CollectAllComponents(Me.NotificationDialog, lResults)
      End If

      Return lResults
   End Function
   ''' <summary>
   ''' Depth-first, parent before children. Controls are recursed into, and other components are
   ''' added as leaves.
   ''' </summary>
   Private Sub CollectAllComponents(pControl As Control, pResults As List(Of Component))
      pResults.Add(pControl)
      For Each iComponent As Component In pControl.ChildComponents.ToList()
         If TypeOf (iComponent) Is Control Then
            Me.CollectAllComponents(iComponent.CastAs(Of Control)(), pResults)
         Else
            pResults.Add(iComponent)
         End If
      Next
   End Sub
   ''' <summary>
   ''' Linear search over a freshly built list, so each lookup walks the whole page. The first match
   ''' wins, and an unknown id gives Nothing.
   ''' </summary>
   Private Function GetComponentById(pId As Guid) As Component
      For Each iComponent In Me.GetAllComponents()
         If (iComponent.Id = pId) Then
            Return iComponent
         End If
      Next
      Return Nothing
   End Function

   Protected Overridable Function GetCssIncludes() As IEnumerable(Of String)
      ' The symbol stylesheet has both font files embedded as base64 into its placeholders, so the
      ' fonts are part of the inlined CSS.
      Return {My.Resources.BaseResources.Ui_BrowserField_css,
              My.Resources.BaseResources.Ui_Button_css,
              My.Resources.BaseResources.Ui_CheckboxInput_css,
              My.Resources.BaseResources.Ui_ColorEditor_css,
              My.Resources.BaseResources.Ui_ColorField_css,
              My.Resources.BaseResources.Ui_DaysOfWeekField_css,
              My.Resources.BaseResources.Ui_DayView_css,
              My.Resources.BaseResources.Ui_DropDownInput_css,
              My.Resources.BaseResources.Ui_ExecutionLogViewer_css,
              My.Resources.BaseResources.Ui_Field_css,
              My.Resources.BaseResources.Ui_Group_css,
              My.Resources.BaseResources.Ui_Label_css,
              My.Resources.BaseResources.Ui_MainMenu_css,
              My.Resources.BaseResources.Ui_MonthView_css,
              My.Resources.BaseResources.Ui_NumberInput_css,
              My.Resources.BaseResources.Ui_NotificationDialog_css,
              My.Resources.BaseResources.Ui_Page_css,
              My.Resources.BaseResources.Ui_Paginator_css,
              My.Resources.BaseResources.Ui_Sheet_css,
              My.Resources.BaseResources.Ui_Symbol_css.Replace("/*Ui_Symbol_Solid_woff2*/", Convert.ToBase64String(Runtime.RuntimeContext.GetResource(Of Byte())("Ui_Symbol_Solid_woff2"))).Replace("/*Ui_Symbol_Brands_woff2*/", Convert.ToBase64String(Runtime.RuntimeContext.GetResource(Of Byte())("Ui_Symbol_Brands_woff2"))),
              My.Resources.BaseResources.Ui_Table_css,
              My.Resources.BaseResources.Ui_TextInput_css,
              My.Resources.BaseResources.Ui_TextLiteral_css,
              My.Resources.BaseResources.Ui_TileGrid_css,
              My.Resources.BaseResources.Ui_TimeSpanField_css,
              My.Resources.BaseResources.Ui_TreeView_css}
   End Function
   Protected Overridable Function GetJsIncludes() As IEnumerable(Of String)
      ' Derived pages can override this to add their own scripts.
      Return {My.Resources.BaseResources.Ui_Page_js,
              My.Resources.BaseResources.Ui_Table_js,
              My.Resources.BaseResources.Ui_TextInput_js,
              My.Resources.BaseResources.Ui_Timer_js}
   End Function

   ''' <summary>
   ''' Only one dialog slot exists, so a new dialog replaces any shown one.
   ''' </summary>
   Friend Sub DisplayNotificationDialog(pDialog As NotificationDialog)
      Me.NotificationDialog = pDialog
   End Sub
   Friend Sub CloseNotificationDialog()
      Me.NotificationDialog = Nothing
   End Sub
   Friend Sub DisplayWindow(pWindow As Window)
      ' The window is added before OnDisplay runs, so it is already part of the page when
      ' OnDisplay is called.
      Me.Windows.Add(pWindow)
      pWindow.OnDisplay()
   End Sub
   Friend Sub CloseWindow(pWindow As Window)
      Me.Windows.Remove(pWindow)
   End Sub

   Friend Sub ApplyViewState(pViewState As ViewState)
      Dim lComponent As IViewStateComponent = Nothing

      ' Properties whose component id is not found on the page are skipped.
      For Each iProperty As ViewStateProperty In pViewState.Properties
         lComponent = Me.GetComponentById(iProperty.ComponentId)
         If lComponent IsNot Nothing Then
            ' The value is applied before the selection range.
            lComponent.SetViewStateValue(iProperty.Value)
            lComponent.SetViewStateSelection(iProperty.SelectionStartIndex, iProperty.SelectionEndIndex)
         End If
      Next
   End Sub
   Friend Shared Function GetViewStateContextId(pComponent As Component) As String
      Dim lSheet As Sheet = Nothing

      ' Uses the component itself when it is a Sheet; otherwise it uses the Sheet returned by
      ' GetParent.
      lSheet = If(TypeOf (pComponent) Is Sheet, pComponent, pComponent.GetParent(Of Sheet)())
      If lSheet IsNot Nothing Then
         Return lSheet.Id.ToString()
      Else
         ' A component with no sheet gets an empty context id.
         Return String.Empty
      End If
   End Function
   Friend Sub ProcessEventHandlingRequest(pRequest As EventHandlingRequest)
      Dim lComponent As Component = Nothing

      ' Requests for ids not on the page are ignored.
      lComponent = Me.GetComponentById(pRequest.ComponentId)
      If lComponent IsNot Nothing Then
         lComponent.HandleEvent(pRequest.EventName, pRequest.EventSender, pRequest.EventParameter)
      End If
   End Sub

   ''' <summary>
   ''' Does nothing by default; derived pages may react to menu clicks.
   ''' </summary>
   Protected Overridable Sub Menu_ItemClicked(pSender As String)
   End Sub
   Protected Overridable Sub Menu_ItemSelected(pSender As String)
      ' Goes through the Sheet setter, so the previous sheet is removed and the new one becomes
      ' the container's second child.
      Me.Sheet = Me.GetSheetByMenuKey(pSender)
   End Sub
End Class
End Namespace
