' Builds pick-one dialogs: each Create… factory gathers candidate values, wraps each one as an
' item with a row key, a Tag and display text, and returns a Window around a fresh BrowserSheet.
' The sheet has one page holding one Group, and slot 0 of that group holds exactly one chooser: a
' filterable table, a color editor or a month view. Each chooser is attached through a property
' setter that also wires its event. When that event fires, or a header button is clicked, the
' window closes with a WindowResult that carries the chosen value. For table rows the chosen value
' is the Tag of the clicked row's item, so callers get back objects, not display strings.
Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Windows.Forms
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution

Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Entities.Expression
Imports QuabeTor.Server.Persistency.Linking
Imports QuabeTor.Server.Printing
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Ui.BrowserSheet
Imports QuabeTor.Server.Web

Namespace Ui
  ''' <summary>
  ''' Sheet whose only job is to let the user choose one value and close. Results flow out only
  ''' through Window.Close, and the closed-event handler supplied to each factory receives them.
  ''' </summary>
  Friend Class BrowserSheet
    Inherits WindowSheet

    ''' <summary>
    ''' Fixed at construction and exposed through the GetWindowWidth and GetWindowHeight overrides,
    ''' so each factory decides the dialog size by what it passes to the constructor.
    ''' </summary>
    Private _WindowWidth As ComponentLength = Nothing
    Private _WindowHeight As ComponentLength = Nothing

    Private ReadOnly Property WindowWidth As ComponentLength
      Get
        Return _WindowWidth
      End Get
    End Property
    Private ReadOnly Property WindowHeight As ComponentLength
      Get
        Return _WindowHeight
      End Get
    End Property

    ''' <summary>
    ''' Shares slot 0 of the page's group with BrowsePage_ColorEditor and BrowsePage_MonthView, so
    ''' only one chooser exists per sheet. The getter casts whatever sits in that slot to a table
    ''' and returns Nothing only while the group is still empty.
    ''' </summary>
    Private Property BrowsePage_ItemsTable As Table
      Get
        ' Relies on the constructor having created the first page and its group; before any setter
        ' runs the group is empty, and this returns Nothing.
        If Me.Pages.First.Components.First.CastAs(Of Group).Components.Count = 0 Then Return Nothing

        Return Me.Pages.First.Components.First.CastAs(Of Group).Components.First.CastAs(Of Table)
      End Get
      Set(ByVal value As Table)
        ' Replaces slot 0 instead of appending, so assigning again swaps the chooser rather than
        ' stacking a second one under it.
        With Me.Pages.First.Components.First.CastAs(Of Group)
          If .Components.Count = 0 Then
            .Components.Add(value)
          Else
            .Components(0) = value
          End If

          ' Every table shown here gets filtering, and its row clicks are routed to
          ' BrowsePage_ItemsTable_RowClicked, which closes the window with the clicked row's Tag.
          value.SupportsFiltering = True
          AddHandler value.RowClicked, AddressOf BrowsePage_ItemsTable_RowClicked
        End With
      End Set
    End Property

    ''' <summary>
    ''' Same slot-0 accessor as BrowsePage_ItemsTable, typed for the color editor; the Okay
    ''' header-button handler uses its Nothing result to tell that no color editor is present.
    ''' </summary>
    Private Property BrowsePage_ColorEditor As ColorEditor
      Get
        If Me.Pages.First.Components.First.CastAs(Of Group).Components.Count = 0 Then Return Nothing

        Return Me.Pages.First.Components.First.CastAs(Of Group).Components.First.CastAs(Of ColorEditor)
      End Get
      Set(ByVal value As ColorEditor)
        With Me.Pages.First.Components.First.CastAs(Of Group)
          If .Components.Count = 0 Then
            .Components.Add(value)
          Else
            .Components(0) = value
          End If

          ' ColorPicked closes the window directly, and ModeChanged toggles the Okay header
          ' button, so a color can be returned either by a pick or by confirming with Okay.
          AddHandler value.ColorPicked, AddressOf BrowsePage_ColorEditor_ColorPicked
          AddHandler value.ModeChanged, AddressOf BrowsePage_ColorEditor_ModeChanged
        End With
      End Set
    End Property

    ''' <summary>
    ''' Same slot-0 accessor, typed for the month calendar used by the date-picking factory.
    ''' </summary>
    Private Property BrowsePage_MonthView As MonthView
      Get
        If Me.Pages.First.Components.First.CastAs(Of Group).Components.Count = 0 Then Return Nothing

        Return Me.Pages.First.Components.First.CastAs(Of Group).Components.First.CastAs(Of MonthView)
      End Get
      Set(ByVal value As MonthView)
        With Me.Pages.First.Components.First.CastAs(Of Group)
          If .Components.Count = 0 Then
            .Components.Add(value)
          Else
            .Components(0) = value
          End If

          ' Any change of the selected day ends the dialog immediately, with no confirming button.
          AddHandler value.SelectedDayChanged, AddressOf BrowsePage_MonthView_SelectedDayChanged
        End With
      End Set
    End Property

    ''' <summary>
    ''' Creates the fixed layout every browser shares: one page with a group stacked at spacing 5,
    ''' an Okay button that starts hidden, and a Cancel button. Width and height are stored for the
    ''' size overrides.
    ''' </summary>
    Friend Sub New(ByVal pWindowWidth As ComponentLength, ByVal pWindowHeight As ComponentLength)
      MyBase.New(Symbol.Window, "[@Core.Ui.BrowserSheet.Title@]")

      '
      ' Pages
      '
      Me.Pages.AddItem(New SheetPage("[@Core.Ui.BrowserSheet.BrowsePage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).StackSpacing = 5
      ' The page added just above is the only page, so it is selected at once; the slot-0
      ' accessors also reach it through Pages.First.
      Me.SelectedPage = Me.Pages.First

      '
      ' Header buttons
      '
      Me.HeaderButtons.Add(New Button(Symbol.Okay, "[@Core.Ui.BrowserSheet.HeaderButton.Okay.Tooltip@]"))
      ' The keys "Okay" and "Cancel" are the strings that BrowserSheet_HeaderButtonClicked
      ' switches on. Okay stays hidden unless BrowsePage_ColorEditor_ModeChanged makes it visible.
      Me.HeaderButtons.Last.Key = "Okay"
      Me.HeaderButtons.Last.Visible = False
      Me.HeaderButtons.Add(New Button(Symbol.Cancel, "[@Core.Ui.BrowserSheet.HeaderButton.Cancel.Tooltip@]"))
      Me.HeaderButtons.Last.Key = "Cancel"
      ' Cancel works for every kind of chooser; Okay only has an effect when a color editor is
      ' present.
      AddHandler Me.HeaderButtonClicked, AddressOf BrowserSheet_HeaderButtonClicked

      Me._WindowWidth = pWindowWidth
      Me._WindowHeight = pWindowHeight
    End Sub

    ''' <summary>
    ''' Returns the size given to the constructor, for example 600 by 600 from the short
    ''' CreateBrowserWindow overload, or 300 by 330 for the month view.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return Me.WindowWidth
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return Me.WindowHeight
    End Function

    ''' <summary>
    ''' Default-size overload: 600 by 600 absolute units.
    ''' </summary>
    Friend Overloads Shared Function CreateBrowserWindow(ByVal pItems As IEnumerable(Of SingleColumnItem), ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return BrowserSheet.CreateBrowserWindow(ComponentLength.FromAbsolute(600), ComponentLength.FromAbsolute(600), pItems, pClosedEventHandler)
    End Function
    ''' <summary>
    ''' Builds a single-column table without a header, one row per item, in the order the sequence
    ''' yields them. Callers sort their items before passing them in.
    ''' </summary>
    Friend Overloads Shared Function CreateBrowserWindow(ByVal pWindowWidth As ComponentLength, ByVal pWindowHeight As ComponentLength, ByVal pItems As IEnumerable(Of SingleColumnItem), ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lBrowserSheet As New BrowserSheet(pWindowWidth, pWindowHeight)
      With lBrowserSheet
        ' One column spanning 100 percent with an empty title, which is why the header row is
        ' turned off on the next line.
        .BrowsePage_ItemsTable = New Table({New Table.TableColumn(String.Empty, ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left)})
        .BrowsePage_ItemsTable.DisplayHeaderRow = False
        With .BrowsePage_ItemsTable
          For Each lItem In pItems
            ' Select Case on a Type compares exact types, so only TextItem and
            ' TitleDescriptionItem instances get rows; an item of any other runtime type,
            ' including a subclass of these two, is skipped silently.
            Select Case lItem.GetType
              Case GetType(TextItem)
                ' The row keeps the item's Key and Tag, so a click can look the row up by key and
                ' return the Tag; the text cell also gets the item's Tag.
                .Rows.AddItem(New Table.TableRow(lItem.Key, lItem.Tag, True)).Cells.Add(New Table.TableTextCell(lItem.CastAs(Of TextItem).Text, lItem.CastAs(Of TextItem).Tag, False))
              Case GetType(TitleDescriptionItem)
                ' Title and description go into a single cell, as used by the entity-type and
                ' expression-parameter browsers.
                .Rows.AddItem(New Table.TableRow(lItem.Key, lItem.Tag, True)).Cells.Add(New Table.TableTitleDescriptionCell(lItem.CastAs(Of TitleDescriptionItem).Title, lItem.CastAs(Of TitleDescriptionItem).Description))
            End Select
          Next
        End With
      End With

      ' The sheet is wrapped in a Window that reports its result through the supplied handler.
      Return New Window(lBrowserSheet, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Multi-column counterpart of the default-size overload, also 600 by 600; private, so only the
    ''' factories below can build multi-column tables.
    ''' </summary>
    Private Overloads Shared Function CreateBrowserWindow(ByVal pColumns As IEnumerable(Of Table.TableColumn), ByVal pItems As IEnumerable(Of MultiColumnItem), ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return BrowserSheet.CreateBrowserWindow(ComponentLength.FromAbsolute(600), ComponentLength.FromAbsolute(600), pColumns, pItems, pClosedEventHandler)
    End Function
    ''' <summary>
    ''' Builds a table whose columns come from the caller and turns the header row on. Each item's
    ''' Texts fill the row's cells left to right, so the number of texts should match the columns
    ''' passed.
    ''' </summary>
    Private Overloads Shared Function CreateBrowserWindow(ByVal pWindowWidth As ComponentLength, ByVal pWindowHeight As ComponentLength, ByVal pColumns As IEnumerable(Of Table.TableColumn), ByVal pItems As IEnumerable(Of MultiColumnItem), ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lBrowserSheet As New BrowserSheet(pWindowWidth, pWindowHeight)
      With lBrowserSheet
        ' The column sequence is copied to an array because the Table constructor takes one.
        .BrowsePage_ItemsTable = New Table(pColumns.ToArray)
        .BrowsePage_ItemsTable.DisplayHeaderRow = True
        With .BrowsePage_ItemsTable
          For Each lItem In pItems
            ' Rows.AddItem returns the row it added, so the inner With adds the cells to that same
            ' row.
            With .Rows.AddItem(New Table.TableRow(lItem.Key, lItem.Tag, True))
              For Each lText In lItem.Texts
                .Cells.Add(New Table.TableTextCell(lText, True))
              Next
            End With
          Next
        End With
      End With

      Return New Window(lBrowserSheet, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Date chooser at a fixed 300 by 330; the result is the selected day, not a table row.
    ''' </summary>
    Friend Overloads Shared Function CreateBrowserWindow(ByVal pInitialMonth As Month, ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lBrowserSheet As New BrowserSheet(ComponentLength.FromAbsolute(300), ComponentLength.FromAbsolute(330))

      ' The setter attaches the SelectedDayChanged handler before the initial month is assigned on
      ' the next line.
      lBrowserSheet.BrowsePage_MonthView = New MonthView
      lBrowserSheet.BrowsePage_MonthView.Month = pInitialMonth

      Return New Window(lBrowserSheet, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Offers every value the enum type defines, in the order [Enum].GetValues returns them.
    ''' </summary>
    Friend Overloads Shared Function CreateEnumBrowserWindow(ByVal pEnumType As Type, ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return CreateEnumBrowserWindow(pEnumType, [Enum].GetValues(pEnumType), pClosedEventHandler)
    End Function
    ''' <summary>
    ''' Lets a caller restrict the enum values offered. Each value becomes a TextItem with the
    ''' value's name as key, the value itself as Tag, and its localized caption as text, so the
    ''' dialog returns the enum value.
    ''' </summary>
    Friend Overloads Shared Function CreateEnumBrowserWindow(ByVal pEnumType As Type, ByVal pAvailableValues As IEnumerable, ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lItems As New List(Of TextItem)
      For Each lValue In pAvailableValues
        ' Each element must be an enum value, because the CType to [Enum] needs it for the caption
        ' lookup.
        lItems.Add(New TextItem(lValue.ToString, lValue, LocalizationSupporter.GetEnumValueCaption(CType(lValue, [Enum])).GetLocalizedText))
      Next

      Return BrowserSheet.CreateBrowserWindow(lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Color chooser at a fixed 400 by 375; it returns a Color through either ColorPicked or the
    ''' Okay button.
    ''' </summary>
    Friend Overloads Shared Function CreateColorBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lBrowserSheet As New BrowserSheet(ComponentLength.FromAbsolute(400), ComponentLength.FromAbsolute(375))

      lBrowserSheet.BrowsePage_ColorEditor = New ColorEditor

      Return New Window(lBrowserSheet, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Lists strings and numbers from a mixed sequence, in sorted order. A value that passes
    ''' neither the string check nor the numeric check gets no row.
    ''' </summary>
    Friend Overloads Shared Function CreateValueBrowserWindow(ByVal pValues As IEnumerable(Of Object), ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lItems As New List(Of TextItem)
      Dim lTempItems As New List(Of Tuple(Of Object, String, String))

      ' Each value is turned into a tuple of (original value, display text, sort key); the
      ' original value becomes the Tag.
      For Each lValue In pValues
        If TypeOf lValue Is String Then
          Dim lStringValue = CType(lValue, String)
          lTempItems.Add(New Tuple(Of Object, String, String)(lValue, CType(lValue, String), CType(lValue, String)))
        End If

        If TypeSupporter.IsOfNumericType(lValue) Then
          Dim lNumericValue = Convert.ToDouble(lValue)
          ' Numbers are sorted by their text left-padded with zeros to 25 characters, so that text
          ' order matches size for non-negative whole numbers. Example: 7 and 12 become "0…07" and
          ' "0…12", so 7 comes first, while plain text comparison would put "12" before "7".
          lTempItems.Add(New Tuple(Of Object, String, String)(lValue, lValue.ToString, lValue.ToString.PadLeft(25, "0"c)))
        End If
      Next

      ' Strings use their own text as the sort key, so strings and padded numbers are sorted
      ' together in one text ordering.
      For Each lTempItem In (From Value As Tuple(Of Object, String, String) In lTempItems Order By Value.Item3)
        ' A fresh GUID serves as the row key, because displayed values can repeat and each row key
        ' must still differ.
        lItems.Add(New TextItem(Guid.NewGuid.ToString, lTempItem.Item1, lTempItem.Item2))
      Next

      Return BrowserSheet.CreateBrowserWindow(lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Lists the installed printers by name; each row's Tag is the Printer object, and a fresh GUID
    ''' is the row key.
    ''' </summary>
    Friend Overloads Shared Function CreatePrinterNameBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lItems As New List(Of TextItem)
      For Each lPrinter In (From Printer As Printer In Printer.GetInstalledPrinters Order By Printer.Name)
        lItems.Add(New TextItem(Guid.NewGuid.ToString, lPrinter, lPrinter.Name))
      Next

      Return BrowserSheet.CreateBrowserWindow(lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Lists the given printer's paper sources ordered by name, returning the PrinterPaperSource
    ''' object itself.
    ''' </summary>
    Friend Overloads Shared Function CreatePrinterPaperSourceNameBrowserWindow(ByVal pPrinter As Printer, ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lItems As New List(Of TextItem)
      For Each lPaperSource In (From PaperSource As PrinterPaperSource In pPrinter.PaperSources Order By PaperSource.Name)
        lItems.Add(New TextItem(Guid.NewGuid.ToString, lPaperSource, lPaperSource.Name))
      Next

      Return BrowserSheet.CreateBrowserWindow(lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Lists the current workspace context's datasources by name, keyed by datasource Id, with the
    ''' Datasource as Tag.
    ''' </summary>
    Friend Overloads Shared Function CreateDatasourceBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lItems As New List(Of TextItem)
      For Each lDatasource In (From Datasource As Datasource In WorkspaceContext.GetDatasources() Order By Datasource.Name)
        lItems.Add(New TextItem(lDatasource.Id.ToString, lDatasource, lDatasource.Name))
      Next

      Return BrowserSheet.CreateBrowserWindow(lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' No required features: an empty feature array is passed, so the filter in the overload is
    ''' applied with nothing to require.
    ''' </summary>
    Friend Overloads Shared Function CreateDatasourceFieldBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return CreateDatasourceFieldBrowserWindow(New DatasourceFeature() {}, pClosedEventHandler)
    End Function
    ''' <summary>
    ''' Two-column table of every field in every cached datasource that has all the required
    ''' features. The result Tag is a DatasourceFieldReference pairing the datasource with the field
    ''' name.
    ''' </summary>
    Friend Overloads Shared Function CreateDatasourceFieldBrowserWindow(ByVal pRequiredDatasourceFeatures() As DatasourceFeature, ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lItems As New List(Of MultiColumnItem)
      Dim lColumns As New List(Of Table.TableColumn)
      lColumns.Add(New Table.TableColumn("Field Name", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left, True))
      lColumns.Add(New Table.TableColumn("Datasource", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left, True))

      ' Datasources are ordered by name and fields by name within each, so rows group by
      ' datasource.
      For Each lDatasourceCache In (From DatasourceCache As DatasourceCache In WorkspaceContext.GetDatasourceCaches() Where DatasourceCache.Datasource.HasFeatures(pRequiredDatasourceFeatures) Order By DatasourceCache.Datasource.Name)
        For Each lFieldName In (From FieldName As String In lDatasourceCache.FieldNames Order By FieldName)
          ' Only the field name is converted to HTML for display; the reference keeps the raw
          ' field name.
          lItems.Add(New MultiColumnItem(Guid.NewGuid.ToString, New DatasourceFieldReference(lDatasourceCache.Datasource, lFieldName), {HtmlSupporter.ConvertTextToHtml(lFieldName), lDatasourceCache.Datasource.Name}))
        Next
      Next

      Return BrowserSheet.CreateBrowserWindow(lColumns, lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Like the field browser, but for variables, with no feature filter. The Tag is a
    ''' DatasourceVariableReference.
    ''' </summary>
    Friend Overloads Shared Function CreateDatasourceVariableBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lItems As New List(Of MultiColumnItem)
      Dim lColumns As New List(Of Table.TableColumn)
      lColumns.Add(New Table.TableColumn("Variable Name", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left))
      lColumns.Add(New Table.TableColumn("Datasource", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left))

      For Each lDatasourceCache In (From DatasourceCache As DatasourceCache In WorkspaceContext.GetDatasourceCaches Order By DatasourceCache.Datasource.Name)
        ' Variable names keep the order the cache yields them in; only the datasources are sorted.
        For Each lVariableName In lDatasourceCache.VariableNames
          lItems.Add(New MultiColumnItem(Guid.NewGuid.ToString, New DatasourceVariableReference(lDatasourceCache.Datasource, lVariableName), {HtmlSupporter.ConvertTextToHtml(lVariableName), lDatasourceCache.Datasource.Name}))
        Next
      Next

      Return BrowserSheet.CreateBrowserWindow(lColumns, lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Four-column, 800 by 600 table of datasource objects. The result Tag is a
    ''' DatasourceObjectReference built from the datasource and the object's ObjectId.
    ''' </summary>
    Friend Overloads Shared Function CreateDatasourceObjectBrowserWindow(ByVal pSelector As DatasourceObjectSelector, ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lItems As New List(Of MultiColumnItem)
      Dim lColumns As New List(Of Table.TableColumn)
      lColumns.Add(New Table.TableColumn("Name", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Left, True))
      lColumns.Add(New Table.TableColumn("ID", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Left, True))
      lColumns.Add(New Table.TableColumn("Type", ComponentLength.FromPercentage(25), ControlHorizontalAlignment.Left, True))
      lColumns.Add(New Table.TableColumn("Datasource", ComponentLength.FromPercentage(25), ControlHorizontalAlignment.Left, True))

      For Each lDatasourceCache In (From DatasourceCache As DatasourceCache In WorkspaceContext.GetDatasourceCaches Order By DatasourceCache.Datasource.Name)
        For Each lObject In (From DatasourceObject In lDatasourceCache.Objects Order By DatasourceObject.Name)
          ' A Nothing selector admits every object; otherwise only objects that meet its criteria
          ' are listed.
          If pSelector Is Nothing OrElse pSelector.FulfillsCriteria(lObject) Then
            lItems.Add(New MultiColumnItem(Guid.NewGuid.ToString, New DatasourceObjectReference(lDatasourceCache.Datasource, lObject.ObjectId), {lObject.Name, lObject.ObjectId, lObject.Type.Name, lDatasourceCache.Datasource.Name}))
          End If
        Next
      Next

      ' Uses the wider 800 width so the four columns fit.
      Return BrowserSheet.CreateBrowserWindow(ComponentLength.FromAbsolute(800), ComponentLength.FromAbsolute(600), lColumns, lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Lists repository GlobalVariable entities by name, keyed by Id, with the entity as Tag.
    ''' </summary>
    Friend Overloads Shared Function CreateGlobalVariableBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lItems As New List(Of TextItem)
      For Each lGlobalVariable In (From GlobalVariable As GlobalVariable In RuntimeContext.Repository.QueryEntities(Of GlobalVariable) Order By GlobalVariable.Name)
        lItems.Add(New TextItem(lGlobalVariable.Id.ToString, lGlobalVariable, lGlobalVariable.Name))
      Next

      Return BrowserSheet.CreateBrowserWindow(lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Same pattern for User entities from the repository.
    ''' </summary>
    Friend Overloads Shared Function CreateUserBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lItems As New List(Of TextItem)
      For Each lUser In (From User As User In RuntimeContext.Repository.QueryEntities(Of User) Order By User.Name)
        lItems.Add(New TextItem(lUser.Id.ToString, lUser, lUser.Name))
      Next

      Return BrowserSheet.CreateBrowserWindow(lItems, pClosedEventHandler)
    End Function
    ''' <summary>
    ''' Same pattern for UserGroup entities from the repository.
    ''' </summary>
    Friend Overloads Shared Function CreateUserGroupBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lItems As New List(Of TextItem)
      For Each lUserGroup In (From UserGroup As UserGroup In RuntimeContext.Repository.QueryEntities(Of UserGroup) Order By UserGroup.Name)
        lItems.Add(New TextItem(lUserGroup.Id.ToString, lUserGroup, lUserGroup.Name))
      Next

      Return BrowserSheet.CreateBrowserWindow(lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' With exactly one workspace, lists its datasources in a single 1000 by 600 column. With any
    ''' other count, including zero, it builds a two-column table of datasource and workspace names
    ''' at the default size.
    ''' </summary>
    Friend Overloads Shared Function CreateDatasourceBrowserWindow(ByVal pWorkspaces As IEnumerable(Of Workspace), ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lTextItems As List(Of TextItem) = Nothing
      Dim lMultiColumnItems As List(Of MultiColumnItem) = Nothing

      ' Count enumerates the sequence, so the sequence is walked again below and must give the
      ' same workspaces each time.
      If pWorkspaces.Count = 1 Then
        lTextItems = New List(Of TextItem)
        For Each lReference In (From DatasourceReference As Datasource In pWorkspaces.First.GetDatasources Order By DatasourceReference.Name)
          lTextItems.Add(New TextItem(lReference.Id.ToString, lReference, lReference.Name))
        Next
        ' The single-workspace case needs no workspace column, because every row belongs to the
        ' same workspace.
        Return BrowserSheet.CreateBrowserWindow(ComponentLength.FromAbsolute(1000), ComponentLength.FromAbsolute(600), lTextItems, pClosedEventHandler)
      End If

      lMultiColumnItems = New List(Of MultiColumnItem)
      ' Workspaces are ordered by name and datasources by name within each, so the rows come out
      ' grouped by workspace.
      For Each lWorkspace In (From Workspace As Workspace In pWorkspaces Order By Workspace.Name)
        For Each lReference In (From DatasourceReference As Datasource In lWorkspace.GetDatasources Order By DatasourceReference.Name)
          ' The two text arguments fill the datasource and workspace columns declared below, in
          ' that order.
          lMultiColumnItems.Add(New MultiColumnItem(lReference.Id.ToString(), lReference, lReference.Name, lWorkspace.Name))
        Next
      Next
      ' Column titles are the localized singular entity names, so the header follows the user's
      ' language.
      Return BrowserSheet.CreateBrowserWindow({New Table.TableColumn(LocalizationSupporter.GetEntityTypeSingularName(GetType(Datasource)).GetLocalizedText, ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left), New Table.TableColumn(LocalizationSupporter.GetEntityTypeSingularName(GetType(Workspace)).GetLocalizedText, ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left)}, lMultiColumnItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Same one-or-many workspace logic as CreateDatasourceBrowserWindow, applied to reports.
    ''' </summary>
    Friend Overloads Shared Function CreateReportBrowserWindow(ByVal pWorkspaces As IEnumerable(Of Workspace), ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lTextItems As List(Of TextItem) = Nothing
      Dim lMultiColumnItems As List(Of MultiColumnItem) = Nothing

      If pWorkspaces.Count = 1 Then
        lTextItems = New List(Of TextItem)
        For Each lReference In (From Report As Report In pWorkspaces.First.GetReports Order By Report.Name)
          lTextItems.Add(New TextItem(lReference.Id.ToString, lReference, lReference.Name))
        Next
        Return BrowserSheet.CreateBrowserWindow(ComponentLength.FromAbsolute(1000), ComponentLength.FromAbsolute(600), lTextItems, pClosedEventHandler)
      End If

      lMultiColumnItems = New List(Of MultiColumnItem)
      For Each lWorkspace In (From Workspace As Workspace In pWorkspaces Order By Workspace.Name)
        For Each lReference In (From Report As Report In lWorkspace.GetReports Order By Report.Name)
          lMultiColumnItems.Add(New MultiColumnItem(lReference.Id.ToString(), lReference, lReference.Name, lWorkspace.Name))
        Next
      Next
      Return BrowserSheet.CreateBrowserWindow({New Table.TableColumn(LocalizationSupporter.GetEntityTypeSingularName(GetType(Report)).GetLocalizedText, ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left), New Table.TableColumn(LocalizationSupporter.GetEntityTypeSingularName(GetType(Workspace)).GetLocalizedText, ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left)}, lMultiColumnItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Same one-or-many workspace logic, applied to tasks.
    ''' </summary>
    Friend Overloads Shared Function CreateTaskBrowserWindow(ByVal pWorkspaces As IEnumerable(Of Workspace), ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lTextItems As List(Of TextItem) = Nothing
      Dim lMultiColumnItems As List(Of MultiColumnItem) = Nothing

      If pWorkspaces.Count = 1 Then
        lTextItems = New List(Of TextItem)
        For Each lReference In (From Task As Task In pWorkspaces.First.GetTasks Order By Task.Name)
          lTextItems.Add(New TextItem(lReference.Id.ToString, lReference, lReference.Name))
        Next
        Return BrowserSheet.CreateBrowserWindow(ComponentLength.FromAbsolute(1000), ComponentLength.FromAbsolute(600), lTextItems, pClosedEventHandler)
      End If

      lMultiColumnItems = New List(Of MultiColumnItem)
      For Each lWorkspace In (From Workspace As Workspace In pWorkspaces Order By Workspace.Name)
        For Each lReference In (From Task As Task In lWorkspace.GetTasks Order By Task.Name)
          lMultiColumnItems.Add(New MultiColumnItem(lReference.Id.ToString(), lReference, lReference.Name, lWorkspace.Name))
        Next
      Next
      Return BrowserSheet.CreateBrowserWindow({New Table.TableColumn(LocalizationSupporter.GetEntityTypeSingularName(GetType(Task)).GetLocalizedText, ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left), New Table.TableColumn(LocalizationSupporter.GetEntityTypeSingularName(GetType(Workspace)).GetLocalizedText, ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left)}, lMultiColumnItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Same one-or-many workspace logic, applied to value tables.
    ''' </summary>
    Friend Overloads Shared Function CreateValueTableBrowserWindow(ByVal pWorkspaces As IEnumerable(Of Workspace), ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lTextItems As List(Of TextItem) = Nothing
      Dim lMultiColumnItems As List(Of MultiColumnItem) = Nothing

      If pWorkspaces.Count = 1 Then
        lTextItems = New List(Of TextItem)
        For Each lReference In (From ValueTable As ValueTable In pWorkspaces.First.GetValueTables Order By ValueTable.Name)
          lTextItems.Add(New TextItem(lReference.Id.ToString, lReference, lReference.Name))
        Next
        Return BrowserSheet.CreateBrowserWindow(ComponentLength.FromAbsolute(1000), ComponentLength.FromAbsolute(600), lTextItems, pClosedEventHandler)
      End If

      lMultiColumnItems = New List(Of MultiColumnItem)
      For Each lWorkspace In (From Workspace As Workspace In pWorkspaces Order By Workspace.Name)
        For Each lReference In (From ValueTable As ValueTable In lWorkspace.GetValueTables Order By ValueTable.Name)
          lMultiColumnItems.Add(New MultiColumnItem(lReference.Id.ToString(), lReference, lReference.Name, lWorkspace.Name))
        Next
      Next
      Return BrowserSheet.CreateBrowserWindow({New Table.TableColumn(LocalizationSupporter.GetEntityTypeSingularName(GetType(ValueTable)).GetLocalizedText, ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left), New Table.TableColumn(LocalizationSupporter.GetEntityTypeSingularName(GetType(Workspace)).GetLocalizedText, ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left)}, lMultiColumnItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Lists the given workspaces by name, keyed by Id, returning the Workspace.
    ''' </summary>
    Friend Overloads Shared Function CreateWorkspaceBrowserWindow(ByVal pWorkspaces As IEnumerable(Of Workspace), ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lItems As New List(Of TextItem)
      For Each lWorkspace In (From Workspace As Workspace In pWorkspaces Order By Workspace.Name)
        lItems.Add(New TextItem(lWorkspace.Id.ToString, lWorkspace, lWorkspace.Name))
      Next

      Return BrowserSheet.CreateBrowserWindow(lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Shared builder for the type choosers: the result Tag is a Type. The requested types are
    ''' first reduced by EditionSupporter, and only the types it returns are listed.
    ''' </summary>
    Private Overloads Shared Function CreateEntityTypeBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler, ParamArray pTypes() As Type) As Window
      Dim lItems As New List(Of TitleDescriptionItem)
      For Each lType In EditionSupporter.ReduceToSupportedEntityTypes(pTypes)
        ' Each type becomes a titled item with a description and, for licensable types, a
        ' license-status suffix.
        lItems.Add(TitleDescriptionItem.FromEntityType(lType))
      Next

      ' Sorted by the full title, including any license suffix, so the order follows the localized
      ' text.
      Return BrowserSheet.CreateBrowserWindow((From Item In lItems Order By Item.Title), pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Keeps only action types that ActionModel allows in the given hierarchy, then lists them as
    ''' entity types.
    ''' </summary>
    Friend Overloads Shared Function CreateActionTypeBrowserWindow(ByVal pHierarchyType As ActionHierarchyType, ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lTypes As New List(Of Type)
      For Each lType In ActionModel.GetTypes()
        If ActionModel.MayBeUsedInHierarchy(lType, pHierarchyType) Then lTypes.Add(lType)
      Next

      Return BrowserSheet.CreateEntityTypeBrowserWindow(pClosedEventHandler, lTypes.ToArray)
    End Function

    ''' <summary>
    ''' Offers the four authorization entity types.
    ''' </summary>
    Friend Overloads Shared Function CreateAuthorizationTypeBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return BrowserSheet.CreateEntityTypeBrowserWindow(pClosedEventHandler, GetType(WorkspaceAuthorization), GetType(DatasourceAuthorization), GetType(ReportAuthorization), GetType(TaskAuthorization))
    End Function

    ''' <summary>
    ''' Builds the list of datasource types; some of them are offered only outside the Saas edition.
    ''' </summary>
    Friend Overloads Shared Function CreateDatasourceTypeBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lTypes As New List(Of Type)()
      With lTypes
        .Add(GetType(MicrosoftSqlServerDatabaseDatasource))
        .Add(GetType(MySqlDatabaseDatasource))
        .Add(GetType(OracleDatabaseDatasource))
        .Add(GetType(QlikSenseSaasAppDatasource))
        .Add(GetType(QlikSenseServerAppDatasource))

        ' These three types are added only when the instance edition is not Edition.Saas.
        If RuntimeContext.InstanceConfiguration.Edition <> Data.Edition.Saas Then
          .Add(GetType(QlikViewLocalDocumentDatasource))
          .Add(GetType(QlikViewServerDocumentDatasource))
          .Add(GetType(QlikSenseDesktopAppDatasource))
        End If

        .Add(GetType(SnowflakeDatabaseDatasource))
        .Add(GetType(BigQueryDatasource))
        .Add(GetType(OdbcDatasource))
        .Add(GetType(PowerBiDatasource))
      End With

      Return BrowserSheet.CreateEntityTypeBrowserWindow(pClosedEventHandler, lTypes.ToArray())
    End Function

    ''' <summary>
    ''' Offers the single connection type in the list.
    ''' </summary>
    Friend Overloads Shared Function CreateConnectionTypeBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Dim lTypes As New List(Of Type)()
      lTypes.Add(GetType(AwsS3BucketConnection))

      Return BrowserSheet.CreateEntityTypeBrowserWindow(pClosedEventHandler, lTypes.ToArray())
    End Function

    ''' <summary>
    ''' Offers the fixed set of report types.
    ''' </summary>
    Friend Overloads Shared Function CreateReportTypeBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return BrowserSheet.CreateEntityTypeBrowserWindow(pClosedEventHandler, GetType(CsvReport), GetType(HtmlReport), GetType(ImageReport), GetType(MicrosoftExcelReport), GetType(MicrosoftPowerPointReport), GetType(MicrosoftWordReport), GetType(QlikViewEmbeddedReport), GetType(XmlReport))
    End Function

    ''' <summary>
    ''' Offers the six report element types; the pName argument is not used in building the list.
    ''' </summary>
    Friend Overloads Shared Function CreateReportElementTypeBrowserWindow(ByVal pName As String, ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return BrowserSheet.CreateEntityTypeBrowserWindow(pClosedEventHandler, GetType(ExpressionReportElement), GetType(ChartReportElement), GetType(TableReportElement), GetType(ImageReportElement), GetType(ConditionReportElement), GetType(RepeaterReportElement))
    End Function

    ''' <summary>
    ''' The caller decides which subscription types to offer.
    ''' </summary>
    Friend Overloads Shared Function CreateSubscriptionTypeBrowserWindow(ByVal pAvailableTypes As IEnumerable(Of Type), ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return BrowserSheet.CreateEntityTypeBrowserWindow(pClosedEventHandler, pAvailableTypes.ToArray)
    End Function

    ''' <summary>
    ''' Offers the single identity-provider type.
    ''' </summary>
    Friend Overloads Shared Function CreateIdentityProviderTypeBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return BrowserSheet.CreateEntityTypeBrowserWindow(pClosedEventHandler, GetType(OpenIdConnectIdentityProvider))
    End Function

    ''' <summary>
    ''' Offers the four user-directory types.
    ''' </summary>
    Friend Overloads Shared Function CreateUserDirectoryTypeBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return BrowserSheet.CreateEntityTypeBrowserWindow(pClosedEventHandler, GetType(AzureAdUserDirectory), GetType(ActiveDirectoryUserDirectory), GetType(CsvFileUserDirectory), GetType(XmlFileUserDirectory))
    End Function

    ''' <summary>
    ''' Offers the two e-mail server types.
    ''' </summary>
    Friend Overloads Shared Function CreateEMailServerTypeBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return BrowserSheet.CreateEntityTypeBrowserWindow(pClosedEventHandler, GetType(SmtpEMailServer), GetType(Microsoft365OutlookEMailServer))
    End Function

    ''' <summary>
    ''' Type chooser built from plain TextItems, without the entity-type reduction or license
    ''' suffixes. Rows keep the listed order, and each Tag is a Type.
    ''' </summary>
    Friend Overloads Shared Function CreateUserContainerTypeBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return CreateBrowserWindow({New TextItem(Guid.NewGuid.ToString, GetType(User), LocalizationSupporter.GetEntityTypeSingularName(GetType(User)).GetLocalizedText),
                                  New TextItem(Guid.NewGuid.ToString, GetType(UserGroup), LocalizationSupporter.GetEntityTypeSingularName(GetType(UserGroup)).GetLocalizedText)}, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Same plain-type pattern: workspace, user, report and task, in that order.
    ''' </summary>
    Friend Overloads Shared Function CreateExecutionCalendarFilterEntityTypeBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return CreateBrowserWindow({New TextItem(Guid.NewGuid.ToString, GetType(Workspace), LocalizationSupporter.GetEntityTypeSingularName(GetType(Workspace)).GetLocalizedText),
                                  New TextItem(Guid.NewGuid.ToString, GetType(User), LocalizationSupporter.GetEntityTypeSingularName(GetType(User)).GetLocalizedText),
                                  New TextItem(Guid.NewGuid.ToString, GetType(Report), LocalizationSupporter.GetEntityTypeSingularName(GetType(Report)).GetLocalizedText),
                                  New TextItem(Guid.NewGuid.ToString, GetType(Task), LocalizationSupporter.GetEntityTypeSingularName(GetType(Task)).GetLocalizedText)}, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Same plain-type pattern with report and task.
    ''' </summary>
    Friend Overloads Shared Function CreateDeploymentEntityTypeBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return CreateBrowserWindow({New TextItem(Guid.NewGuid.ToString, GetType(Report), LocalizationSupporter.GetEntityTypeSingularName(GetType(Report)).GetLocalizedText),
                                  New TextItem(Guid.NewGuid.ToString, GetType(Task), LocalizationSupporter.GetEntityTypeSingularName(GetType(Task)).GetLocalizedText)}, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Same plain-type pattern with the four entity types that can be copied between workspaces.
    ''' </summary>
    Friend Overloads Shared Function CreateCopyToWorkspaceEntityTypeBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler) As Window
      Return CreateBrowserWindow({New TextItem(Guid.NewGuid.ToString, GetType(Datasource), LocalizationSupporter.GetEntityTypeSingularName(GetType(Datasource)).GetLocalizedText),
                                  New TextItem(Guid.NewGuid.ToString, GetType(Report), LocalizationSupporter.GetEntityTypeSingularName(GetType(Report)).GetLocalizedText),
                                  New TextItem(Guid.NewGuid.ToString, GetType(Task), LocalizationSupporter.GetEntityTypeSingularName(GetType(Task)).GetLocalizedText),
                                  New TextItem(Guid.NewGuid.ToString, GetType(ValueTable), LocalizationSupporter.GetEntityTypeSingularName(GetType(ValueTable)).GetLocalizedText)}, pClosedEventHandler)
    End Function


    ''' <summary>
    ''' Shows each expression parameter with its name and description, in the order passed; the Tag
    ''' is the parameter.
    ''' </summary>
    Friend Overloads Shared Function CreateExpressionParameterBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler, ParamArray pParameters() As ExpressionParameter) As Window
      Dim lItems As New List(Of TitleDescriptionItem)
      For Each lParameter In pParameters
        lItems.Add(New TitleDescriptionItem(Guid.NewGuid.ToString, lParameter, lParameter.Name, lParameter.Description))
      Next

      Return BrowserSheet.CreateBrowserWindow(lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Lists parameters in the order passed, keyed by Id, with the Parameter as Tag.
    ''' </summary>
    Friend Overloads Shared Function CreateParameterBrowserWindow(ByVal pClosedEventHandler As Window.ClosedEventHandler, ParamArray pParameters() As Parameter) As Window
      Dim lItems As New List(Of TextItem)
      For Each lParameter In pParameters
        lItems.Add(New TextItem(lParameter.Id.ToString, lParameter, lParameter.Name))
      Next

      Return BrowserSheet.CreateBrowserWindow(lItems, pClosedEventHandler)
    End Function

    ''' <summary>
    ''' Header clicks arrive as the button key assigned in the constructor.
    ''' </summary>
    Private Sub BrowserSheet_HeaderButtonClicked(ByVal pSender As String)
      Select Case pSender
        Case "Okay"
          ' Okay does nothing when no color editor occupies the slot; it is only made visible by
          ' the color editor's mode changes anyway.
          If Me.BrowsePage_ColorEditor Is Nothing Then Return
          ' Returns the color configured in the editor as the result value, with both flags False.
          Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, Me.BrowsePage_ColorEditor.GetConfiguredColor, False, False))
        Case "Cancel"
          ' Cancel returns no value and sets the last flag True, which is the only thing that sets
          ' it apart from a normal result.
          Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, Nothing, False, True))
      End Select
    End Sub

    ''' <summary>
    ''' pSender is the key of the clicked row.
    ''' </summary>
    Private Sub BrowsePage_ItemsTable_RowClicked(ByVal pSender As String)
      ' Looks the row up by its key and returns the Tag taken from the item, for example the User
      ' entity in CreateUserBrowserWindow.
      Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, Me.BrowsePage_ItemsTable.GetRow(pSender).Tag, False, False))
    End Sub

    ''' <summary>
    ''' In Pick mode a click returns the color at once, so Okay is hidden; in any other mode Okay is
    ''' shown so the user can confirm the configured color.
    ''' </summary>
    Private Sub BrowsePage_ColorEditor_ModeChanged(ByVal pMode As ColorEditor.ColorEditorMode)
      Select Case pMode
        Case ColorEditor.ColorEditorMode.Pick
          ' HeaderButtons.First is Okay, because the constructor adds it before Cancel.
          Me.HeaderButtons.First.Visible = False
        Case Else
          Me.HeaderButtons.First.Visible = True
      End Select
    End Sub

    ''' <summary>
    ''' Closes at once with the picked color.
    ''' </summary>
    Private Sub BrowsePage_ColorEditor_ColorPicked(ByVal pColor As Color)
      Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, pColor, False, False))
    End Sub

    ''' <summary>
    ''' Closes as soon as a day is selected, returning that day.
    ''' </summary>
    Private Sub BrowsePage_MonthView_SelectedDayChanged()
      Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, Me.BrowsePage_MonthView.SelectedDay, False, False))
    End Sub

    ''' <summary>
    ''' Base class for a table row's data: Key identifies the row for GetRow, and Tag is the value
    ''' the dialog returns when the row is clicked. Both are set only in the constructor.
    ''' </summary>
    Friend MustInherit Class Item
      Inherits BaseObject

      Private _Key As String = String.Empty
      Private _Tag As Object = Nothing

      Friend ReadOnly Property Key As String
        Get
          Return _Key
        End Get
      End Property
      Friend ReadOnly Property Tag As Object
        Get
          Return _Tag
        End Get
      End Property

      Friend Sub New(ByVal pKey As String, ByVal pTag As Object)
        Me._Key = pKey
        Me._Tag = pTag
      End Sub
    End Class

    ''' <summary>
    ''' Marks items that the single-column CreateBrowserWindow overload accepts; only its two
    ''' concrete subclasses are given rows there.
    ''' </summary>
    Friend MustInherit Class SingleColumnItem
      Inherits Item

      Friend Sub New(ByVal pKey As String, ByVal pTag As Object)
        MyBase.New(pKey, pTag)
      End Sub
    End Class

    ''' <summary>
    ''' Shown as one plain-text cell.
    ''' </summary>
    Friend Class TextItem
      Inherits SingleColumnItem

      Private _Text As String = String.Empty

      Friend ReadOnly Property Text As String
        Get
          Return _Text
        End Get
      End Property

      Friend Sub New(ByVal pKey As String, ByVal pTag As Object, ByVal pText As String)
        MyBase.New(pKey, pTag)

        Me._Text = pText
      End Sub
    End Class

    ''' <summary>
    ''' Shown as one cell that holds both title and description.
    ''' </summary>
    Friend Class TitleDescriptionItem
      Inherits SingleColumnItem

      Private _Title As String = String.Empty
      Private _Description As String = String.Empty

      Friend ReadOnly Property Title As String
        Get
          Return _Title
        End Get
      End Property

      Friend ReadOnly Property Description As String
        Get
          Return _Description
        End Get
      End Property

      Friend Sub New(ByVal pKey As String, ByVal pTag As Object, ByVal pTitle As String, ByVal pDescription As String)
        MyBase.New(pKey, pTag)

        Me._Title = pTitle
        Me._Description = pDescription
      End Sub

      ''' <summary>
      ''' Builds the item that lists an entity type. The Tag is the Type itself, and a new GUID is
      ''' the row key.
      ''' </summary>
      Friend Shared Function FromEntityType(ByVal pType As Type) As TitleDescriptionItem
        Dim lLicensingText As String = String.Empty
        ' Only entity types are allowed; any other type stops with an exception naming the type.
        If Not Persistency.Model.EntityModel.IsEntityType(pType) Then Throw New Exception($"The type '{pType.Name}' is not an entity type.")

        ' Non-licensable types get no suffix, so lLicensingText stays empty.
        If Licensing.LicensePackage.IsLicenseableType(pType) Then
          Select Case Licensing.LicensePackage.GetLicenseStatusForType(RuntimeContext.GetLicense, pType)
            Case Licensing.LicensePackageStatus.Licensed
              ' The suffix is a localized status in parentheses after a space, for example "Title
              ' (licensed text)".
              lLicensingText = $" ({ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.BrowserSheet.LicensedText@]")})"
            Case Licensing.LicensePackageStatus.Unlicensed
              lLicensingText = $" ({ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.BrowserSheet.UnlicensedText@]")})"
            Case Licensing.LicensePackageStatus.Expired
              lLicensingText = $" ({ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.BrowserSheet.ExpiredText@]")})"
            Case Else
              Diagnostics.Debugger.Break()
          End Select
        End If

        ' The license suffix is part of the title, so it is shown and also used when the
        ' entity-type browser sorts by title.
        Return New TitleDescriptionItem(Guid.NewGuid.ToString, pType, $"{LocalizationSupporter.GetEntityTypeItemTitle(pType).GetLocalizedText}{lLicensingText}", LocalizationSupporter.GetEntityTypeItemDescription(pType).GetLocalizedText)
      End Function
    End Class

    ''' <summary>
    ''' Row data for multi-column tables: Texts fill the cells left to right and must line up with
    ''' the columns given to the table.
    ''' </summary>
    Friend Class MultiColumnItem
      Inherits Item

      Private _Texts() As String = Nothing

      Friend ReadOnly Property Texts As String()
        Get
          Return _Texts
        End Get
      End Property

      ''' <summary>
      ''' ParamArray lets callers pass the texts either one by one or as an array literal; the array
      ''' given is stored as is.
      ''' </summary>
      Friend Sub New(ByVal pKey As String, ByVal pTag As Object, ByVal ParamArray pTexts() As String)
        MyBase.New(pKey, pTag)

        Me._Texts = pTexts
      End Sub
    End Class
  End Class
End Namespace
