' Supplies three editor controls: a page-size editor, a list editor for filter values, and a table
' editor for filters, along with the filter sheet they open. PageSizeField keeps page dimensions
' in six integer number fields that hold ten times the PageSize value. FiltersEditor opens
' FilterSheet to create or edit one filter. FilterSheet fills a field-name drop-down from the
' datasource cache and embeds a FilterValuesField. FilterValuesField in turn opens
' FilterValueSheet for each value. Each list control rebuilds its whole table from its backing
' collection after every confirmed create, edit or delete.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities

Namespace Ui

  ''' <summary>
  ''' Edits a PageSize through six number fields stacked vertically; the private accessors below
  ''' find each field by its position in ChildComponents.
  ''' </summary>
  Friend Class PageSizeField

    Inherits Control

#Region "Private Matters"

    Private ReadOnly Property WidthField As NumberField
      Get
        ' The index order (width, height, top, bottom, left, right) must match the order of
        ' AddItems in the constructor, or the accessors return the wrong field.
        Return ChildComponents.First.CastAs(Of NumberField)()
      End Get
    End Property

    Private ReadOnly Property HeightField As NumberField
      Get
        Return ChildComponents(1).CastAs(Of NumberField)()
      End Get
    End Property

    Private ReadOnly Property MarginTopField As NumberField
      Get
        Return ChildComponents(2).CastAs(Of NumberField)()
      End Get
    End Property

    Private ReadOnly Property MarginBottomField As NumberField
      Get
        Return ChildComponents(3).CastAs(Of NumberField)()
      End Get
    End Property

    Private ReadOnly Property MarginLeftField As NumberField
      Get
        Return ChildComponents(4).CastAs(Of NumberField)()
      End Get
    End Property

    Private ReadOnly Property MarginRightField As NumberField
      Get
        Return ChildComponents(5).CastAs(Of NumberField)()
      End Get
    End Property

#End Region

#Region "Friend Properties"

    Friend Property PageSize As PageSize
      Get
        ' The fields hold ten times the stored value, so dividing by 10D gives the PageSize value
        ' with one decimal place; a width field showing 210 yields Width = 21.0.
        Return New PageSize With {
          .Width = WidthField.Value / 10D,
          .Height = HeightField.Value / 10D,
          .MarginTop = MarginTopField.Value / 10D,
          .MarginBottom = MarginBottomField.Value / 10D,
          .MarginLeft = MarginLeftField.Value / 10D,
          .MarginRight = MarginRightField.Value / 10D
        }
      End Get
      Set(pValue As PageSize)
        ' With no page size, the fields fall back to 210 × 297 with margins of 10, which reads
        ' back as 21.0 × 29.7 with margins of 1.0.
        If pValue Is Nothing Then
          WidthField.Value = 210
          HeightField.Value = 297
          MarginTopField.Value = 10
          MarginBottomField.Value = 10
          MarginLeftField.Value = 10
          MarginRightField.Value = 10
        Else
          ' Scaling by 10 is the inverse of the getter, so a Width of 21.0 shows as 210.
          WidthField.Value = pValue.Width * 10
          HeightField.Value = pValue.Height * 10
          MarginTopField.Value = pValue.MarginTop * 10
          MarginBottomField.Value = pValue.MarginBottom * 10
          MarginLeftField.Value = pValue.MarginLeft * 10
          MarginRightField.Value = pValue.MarginRight * 10
        End If
      End Set
    End Property

    Friend Property Enabled As Boolean
      Get
        ' Only the width field is read, because the setter always changes all six fields together.
        Return WidthField.Enabled
      End Get
      Set(pEnabled As Boolean)
        WidthField.Enabled = pEnabled
        HeightField.Enabled = pEnabled
        MarginTopField.Enabled = pEnabled
        MarginBottomField.Enabled = pEnabled
        MarginLeftField.Enabled = pEnabled
        MarginRightField.Enabled = pEnabled
      End Set
    End Property

#End Region

#Region "Friend Methods"

    Friend Sub New()
      ' Width and height accept 50–500 and margins 0–500. In PageSize units that is 5.0–50.0 and
      ' 0–50.0 after the division by ten.
      ChildComponents.AddItems(
        New NumberField("[@Core.Ui.PageSizeField.WidthField.Title@]", 50, 500),
        New NumberField("[@Core.Ui.PageSizeField.HeightField.Title@]", 50, 500),
        New NumberField("[@Core.Ui.PageSizeField.MarginTopField.Title@]", 0, 500),
        New NumberField("[@Core.Ui.PageSizeField.MarginBottomField.Title@]", 0, 500),
        New NumberField("[@Core.Ui.PageSizeField.MarginLeftField.Title@]", 0, 500),
        New NumberField("[@Core.Ui.PageSizeField.MarginRightField.Title@]", 0, 500))
      ' Runs the PageSize setter with a fresh object, so the fields start from that object's
      ' values instead of the Nothing defaults.
      Me.PageSize = New PageSize
    End Sub

#End Region

#Region "Private Methods"

    Friend Overrides Function GetBoxWidth() As ComponentLength
      Return ComponentLength.FromPercentage(100)
    End Function

    Friend Overrides Function GetBoxHeight() As ComponentLength
      Return ComponentLength.FromAutomatic()
    End Function

    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function

    Protected Overrides Function GetBoxStackSpacing() As Double
      Return 10
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Edits an array of FilterValue objects as a table with edit and delete buttons per row, plus a
  ''' create button below the table.
  ''' </summary>
  Friend Class FilterValuesField

    Inherits InputField

    ''' <summary>
    ''' Starts as an empty array, so the table can be rebuilt before any values are assigned.
    ''' </summary>
    Private m_Values As FilterValue() = {}

    Private ReadOnly Property InputContainer As Container
      Get
        ' The input container is the single component handed to the base constructor. Its first
        ' child is the table and its last child is the create button, in the order the constructor
        ' adds them.
        Return FieldComponents.First.CastAs(Of Container)()
      End Get
    End Property

    Private ReadOnly Property ValuesTable As Table
      Get
        Return InputContainer.Components.First.CastAs(Of Table)()
      End Get
    End Property

    Private ReadOnly Property CreateButton As Button
      Get
        Return InputContainer.Components.Last.CastAs(Of Button)()
      End Get
    End Property

#Region "Friend Properties"

    Friend Property Values As FilterValue()
      Get
        Return m_Values
      End Get
      Set(pValues As FilterValue())
        ' Assigning a new array always rebuilds the table. The delete and create handlers rely on
        ' this by assigning a fresh array, never changing the old one.
        m_Values = pValues
        ReloadFilterValuesTable()
      End Set
    End Property

#End Region

#Region "Friend Methods"

    Friend Sub New(pTitle As String)
      MyBase.New(pTitle,
                 New Container(ComponentLength.FromPercentage(100),
                               ComponentLength.FromPercentage(100),
                               ControlStackDirection.Vertical,
                               10,
                               ControlHorizontalAlignment.Left,
                               ControlVerticalAlignment.Top))
      Me.InputContainer.Components.AddItems(
        New Table(
          {New Table.TableColumn(String.Empty, ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left),
           New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
           New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)}),
        New Button(Symbol.Create,
                   "[@Core.Ui.FilterValuesField.CreateButton.Caption@]",
                   "[@Core.Ui.FilterValuesField.CreateButton.Tooltip@]"))
      ' Stretches the field to full height so the table can grow inside the fixed-size sheet
      ' window.
      Me.Height = ComponentLength.FromPercentage(100)
      AddHandler ValuesTable.CellButtonClicked, AddressOf ValuesTable_CellButtonClicked
      AddHandler CreateButton.Clicked, AddressOf CreateButton_Clicked
    End Sub

#End Region

#Region "Private Methods"

    Private Sub ReloadFilterValuesTable()
      With Me.ValuesTable.Rows
        .Clear()
        ' Each row is tagged with its FilterValue. The edit and delete handlers get the entity
        ' back through GetRow(...).Tag.
        For Each xValue In Me.Values
          With .AddItem(New Table.TableRow(xValue, False)).Cells
            .AddItems(
              New Table.TableTextCell(xValue.Value, False),
              New Table.TableButtonCell("Edit",
                                        Symbol.Edit,
                                        "[@Core.Ui.FilterValuesField.ValuesTable.EditButton.Tooltip@]"),
              New Table.TableButtonCell("Delete",
                                        Symbol.Delete,
                                        "[@Core.Ui.FilterValuesField.ValuesTable.DeleteButton.Tooltip@]"))
          End With
        Next
      End With

    End Sub

    Private Sub ValuesTable_CellButtonClicked(pSender As String, pData As String)
      ' pSender is the button cell key and pData identifies the row whose tag holds the
      ' FilterValue.
      Select Case pSender
        Case "Edit"
          ' The sheet receives the tagged FilterValue object itself. On confirm only the table is
          ' rebuilt and the array is not replaced, so the edit shows to the extent the sheet
          ' changed that object.
          Me.Page.DisplayWindow(New Window(New FilterValueSheet(ValuesTable.GetRow(pData).Tag),
                                           Sub(pResult)
                                             If Not pResult.HasBeenCancelled Then
                                               Me.ReloadFilterValuesTable()
                                             End If
                                           End Sub))
        Case "Delete"
          ' The row's FilterValue goes into the dialog and comes back as pResult.Entity, which
          ' identifies the item to remove.
          Me.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(),
                                                                   Me.ValuesTable.GetRow(pData).Tag, Nothing,
                                                                   Sub(pResult)
                                                                     Dim xFilterValues As EntityList(Of FilterValue) = Nothing
                                                                     If Not pResult.HasBeenCancelled Then
                                                                       ' Copies into an EntityList to remove the item.
                                                                       ' Assigning the resulting array goes through the
                                                                       ' Values setter, which rebuilds the table.
                                                                       xFilterValues = New EntityList(Of FilterValue)
                                                                       xFilterValues.AddRange(Me.Values)
                                                                       xFilterValues.Remove(pResult.Entity)
                                                                       Me.Values = xFilterValues.ToArray
                                                                     End If
                                                                   End Sub))
      End Select
    End Sub

    Private Sub CreateButton_Clicked()
      ' Opens a sheet with no entity. On confirm, the returned entity is appended to a copy of the
      ' current values, and the Values setter redraws the table.
      Me.Page.DisplayWindow(New Window(New FilterValueSheet,
                                       Sub(pResult)
                                         Dim xFilterValues As EntityList(Of FilterValue) = Nothing
                                         If Not pResult.HasBeenCancelled Then
                                           xFilterValues = New EntityList(Of FilterValue)
                                           xFilterValues.AddRange(Me.Values)
                                           xFilterValues.Add(pResult.Entity)
                                           Me.Values = xFilterValues.ToArray
                                         End If
                                       End Sub))
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Edits a list of Filter entities as a table with a field-name column, a joined-values column,
  ''' and edit and delete buttons.
  ''' </summary>
  Friend Class FiltersEditor

    Inherits SizableControl

    ''' <summary>
    ''' The list is changed in place by the create and delete handlers, so the caller's assigned
    ''' EntityList receives those changes directly.
    ''' </summary>
    Private m_Filters As EntityList(Of Filter) = Nothing
    ''' <summary>
    ''' Passed to every FilterSheet so its field-name drop-down can be filled from this datasource.
    ''' </summary>
    Friend Property Datasource As Datasource = Nothing

#Region "Friend Properties"

    Private ReadOnly Property FiltersTable As Table = New Table(
      {New Table.TableColumn("[@Core.Ui.FiltersEditor.FiltersTable.FieldNameColumn.Title@]", ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left),
       New Table.TableColumn("[@Core.Ui.FiltersEditor.FiltersTable.ValuesColumn.Title@]", ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left),
       New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
       New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)})

    Private ReadOnly Property CreateButton As Button = New Button(Symbol.Create,
                                                                  "[@Core.Ui.FiltersEditor.CreateButton.Caption@]",
                                                                  "[@Core.Ui.FiltersEditor.CreateButton.Tooltip@]")

    Friend Property Filters As EntityList(Of Filter)
      Get
        Return m_Filters
      End Get
      Set(pFilters As EntityList(Of Filter))
        m_Filters = pFilters
        Me.ReloadFiltersTable()
      End Set
    End Property

#End Region

#Region "Friend Methods"

    Friend Sub New()
      ' The table is added before the button, so the button stacks below it in the vertical
      ' layout.
      ChildComponents.AddItems(Me.FiltersTable, Me.CreateButton)
      AddHandler Me.FiltersTable.CellButtonClicked, AddressOf FiltersTable_CellButtonClicked
      AddHandler Me.CreateButton.Clicked, AddressOf CreateButton_Clicked
    End Sub

#End Region

#Region "Private Methods"

    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function

    Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
      Return ControlHorizontalAlignment.Left
    End Function

    Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
      Return ControlVerticalAlignment.Top
    End Function

    Private Sub ReloadFiltersTable()
      With Me.FiltersTable.Rows
        .Clear()
        ' Rows are tagged with their Filter so the cell button handler can recover it.
        For Each xFilter In Me.Filters
          With .AddItem(New Table.TableRow(xFilter)).Cells
            .AddItems(
              New Table.TableTextCell(xFilter.FieldName, False),
              New Table.TableTextCell(String.Join(", ", xFilter.Values.Select(Function(qValue) qValue.Value)), False),
              New Table.TableButtonCell("Edit",
                                        Symbol.Edit,
                                        "[@Core.Ui.FiltersEditor.FiltersTable.EditButton.Tooltip@]"),
              New Table.TableButtonCell("Delete",
                                        Symbol.Delete,
                                        "[@Core.Ui.FiltersEditor.FiltersTable.DeleteButton.Tooltip@]"))
          End With
        Next
      End With
    End Sub

    Private Sub CreateButton_Clicked(pSender As String)
      Me.Page.DisplayWindow(New Window(New FilterSheet(Me.Datasource),
                                       Sub(pResult)
                                         If Not pResult.HasBeenCancelled Then
                                           ' The list is changed in place instead of reassigned,
                                           ' so the Filters setter does not run and the table has
                                           ' to be reloaded explicitly.
                                           Me.Filters.Add(pResult.Entity)
                                           Me.ReloadFiltersTable()
                                         End If
                                       End Sub))
    End Sub

    Private Sub FiltersTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "Edit"
          ' FilterSheet is given the tagged Filter. On confirm only the table is redrawn, picking
          ' up whatever the sheet wrote into that object.
          Me.Page.DisplayWindow(New Window(New FilterSheet(Me.FiltersTable.GetRow(pData).Tag, Me.Datasource),
                                           Sub(pResult)
                                             If Not pResult.HasBeenCancelled Then
                                               Me.ReloadFiltersTable()
                                             End If
                                           End Sub))
        Case "Delete"
          Me.Page.DisplayNotificationDialog(
            New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(),
                                   Me.FiltersTable.GetRow(pData).Tag, Nothing,
                                   Sub(pResult)
                                     If Not pResult.HasBeenCancelled Then
                                       ' The entity that came back from the confirmation dialog is
                                       ' removed from the shared list, and the table is then
                                       ' rebuilt to match.
                                       Me.Filters.Remove(pResult.Entity)
                                       Me.ReloadFiltersTable()
                                     End If
                                   End Sub))
      End Select
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Sheet for one Filter: picks a field name from the datasource's cached field names and edits
  ''' the filter's values.
  ''' </summary>
  Friend Class FilterSheet

    Inherits EntitySheet(Of Filter)

#Region "Private Matters"

    Private ReadOnly Property Datasource As Datasource = Nothing
    Private ReadOnly Property DatasourceCache As DatasourceCache = Nothing

    Private ReadOnly Property GeneralPage_FieldNameField As DropDownField =
                               New DropDownField("[@Core.Ui.FilterSheet.GeneralPage.FieldNameField.Title@]")
    Private ReadOnly Property GeneralPage_ValuesField As FilterValuesField =
                               New FilterValuesField("[@Core.Ui.FilterSheet.GeneralPage.ValuesField.Title@]")

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Datasource and its cache are stored before Initialize is called, because LoadSupportingData
    ''' reads the cache to fill the drop-down.
    ''' </summary>
    Friend Sub New(pFilter As Filter, pDatasource As Datasource)
      MyBase.New(Symbol.Filter, pFilter)
      Me.Datasource = pDatasource
      Me.DatasourceCache = pDatasource.GetOrCreateCache
      Me.Initialize()
    End Sub

    Friend Sub New(pDatasource As Datasource)
      ' Used for creating a filter: no entity is passed, only the datasource.
      Me.New(Nothing, pDatasource)
    End Sub

#End Region

#Region "Private Methods"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()
      With Me.Pages.AddItem(New SheetPage("[@Core.Ui.FilterSheet.GeneralPage.Title@]")).Components.
                    AddItem(New Group).CastAs(Of Group).Components
        .Add(Me.GeneralPage_FieldNameField)
        ' Full height lets the values table fill the rest of the 600 × 400 window under the
        ' field-name drop-down.
        With Me.GeneralPage_ValuesField
          .Width = ComponentLength.FromPercentage(100)
          .Height = ComponentLength.FromPercentage(100)
        End With
        .Add(Me.GeneralPage_ValuesField)
      End With
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(400)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()
      ' The items are cleared first so repeated loads do not duplicate entries.
      With Me.GeneralPage_FieldNameField.Items
        .Clear()
        If Me.Datasource IsNot Nothing Then
          ' Field names are listed in ascending order. Each name serves as key, caption and tag,
          ' so SelectItemByTag can match the filter's FieldName string directly.
          For Each xFieldName In Me.DatasourceCache.FieldNames.
                                                    Select(Function(qFieldName) qFieldName).
                                                    OrderBy(Function(qFieldName) qFieldName)
            .Add(New DropDownInput.DropDownItem(xFieldName, xFieldName, xFieldName))
          Next
        End If
      End With
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      Me.GeneralPage_FieldNameField.SelectItemByTag(Me.Entity.FieldName)
      ' ToArray gives the field its own array. Added or deleted values reach the entity only when
      ' WriteEntityFromUserInterface calls ReplaceAll.
      Me.GeneralPage_ValuesField.Values = Me.Entity.Values.ToArray
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' Nothing is passed as the fallback for GetSelectedTag.
      Me.Entity.FieldName = Me.GeneralPage_FieldNameField.GetSelectedTag(Of String)(Nothing)
      Me.Entity.Values.ReplaceAll(Me.GeneralPage_ValuesField.Values)
    End Sub

#End Region

  End Class

End Namespace
