' Lists alert entities in a table and lets the user create, edit, copy or delete them. The
' constructor stores whether only the current request user's alerts are shown and then fills the
' table. ReloadEntitiesTable queries the workspace, adding a user condition when that flag is set,
' and builds one row per alert whose cells line up with the nine columns from CreateTableColumns.
' The three button cells carry the keys Edit, CreateCopy and Delete. CellButtonClicked handles
' CreateCopy itself, persisting the copy and reloading, and hands every other key to the base
' sheet, while the Create toolbar button opens the base create window.
Namespace Ui
  Friend Class AlertsSheet
    Inherits EntityListSheet(Of Persistency.Entities.Alert)

#Region "Members"

    ''' <summary>
    ''' Set once by the constructor and read on each reload; when True the query is limited to
    ''' alerts whose User equals the current request user.
    ''' </summary>
    Private _OnlyShowOwnAlerts As Boolean = False

#End Region

#Region "Construction"

    Friend Sub New(pEntityWindowManager As EntityWindowManager, pOnlyShowOwnAlerts As Boolean)
      MyBase.New(Symbol.Alert, "[@Core.Ui.AlertsSheet.Title@]", pEntityWindowManager)
      Me._OnlyShowOwnAlerts = pOnlyShowOwnAlerts
      ' Runs after the flag is stored, so the first fill already applies the own-alerts condition.
      Me.ReloadEntitiesTable()
    End Sub

#End Region

#Region "Properties"

    Private ReadOnly Property OnlyShowOwnAlerts As Boolean
      Get
        Return Me._OnlyShowOwnAlerts
      End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' The six data columns take 20+20+20+10+15+15 = 100 percent of the width and pass True as the
    ''' last argument. The three trailing button columns have no title, a fixed width of 20 each,
    ''' and omit that argument. The order must match the cells that ReloadEntitiesTable adds to each
    ''' row.
    ''' </summary>
    Protected Overrides Function CreateTableColumns() As IEnumerable(Of QuabeTor.Server.Ui.Table.TableColumn)
      Return {New QuabeTor.Server.Ui.Table.TableColumn("[@Core.Ui.AlertsSheet.ListPage.AlertsTable.NameColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left, True),
              New QuabeTor.Server.Ui.Table.TableColumn("[@Core.Ui.AlertsSheet.ListPage.AlertsTable.UserColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left, True),
              New QuabeTor.Server.Ui.Table.TableColumn("[@Core.Ui.AlertsSheet.ListPage.AlertsTable.DatasourceColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left, True),
              New QuabeTor.Server.Ui.Table.TableColumn("[@Core.Ui.AlertsSheet.ListPage.AlertsTable.ActiveColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(10), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center, True),
              New QuabeTor.Server.Ui.Table.TableColumn("[@Core.Ui.AlertsSheet.ListPage.AlertsTable.LastExecutionColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(15), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center, True),
              New QuabeTor.Server.Ui.Table.TableColumn("[@Core.Ui.AlertsSheet.ListPage.AlertsTable.NextExecutionColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(15), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center, True),
              New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center),
              New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center),
              New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center)}

    End Function

    ''' <summary>
    ''' Returns a single Create button whose Clicked event is wired to
    ''' ListPage_CreateButton_Clicked.
    ''' </summary>
    Protected Overrides Function CreateButtons() As IEnumerable(Of QuabeTor.Server.Ui.Button)
      Dim qCreateButton As QuabeTor.Server.Ui.Button = Nothing
      Dim qButtons As New List(Of QuabeTor.Server.Ui.Button)

      qCreateButton = New QuabeTor.Server.Ui.Button(Symbol.Create, "[@Core.Ui.AlertsSheet.ListPage.CreateButton.Caption@]", "[@Core.Ui.AlertsSheet.ListPage.CreateButton.Tooltip@]")
      qButtons.Add(qCreateButton)
      AddHandler qCreateButton.Clicked, AddressOf Me.ListPage_CreateButton_Clicked

      Return qButtons

    End Function
    Protected Overrides Sub ReloadEntitiesTable()

      ' With the flag off the list stays empty, so GetAlerts receives an empty array and no user
      ' condition.
      Dim qConditions As List(Of Persistency.Querying.EntityQueryCondition) = New List(Of Persistency.Querying.EntityQueryCondition)
      If OnlyShowOwnAlerts Then qConditions.Add(New Persistency.Querying.EntityPropertyQueryCondition("User", Persistency.Querying.EntityPropertyQueryOperator.Equals, Server.Services.ServiceRequestContext.User))

      With Me.ListPage_EntitiesTable.Rows
        ' Clearing first keeps a reload, such as the one after a copy, from appending duplicate
        ' rows.
        .Clear()
        For Each qAlert In Data.WorkspaceContext.GetAlerts(qConditions.ToArray).Select(Function(qItem) qItem)

          ' Each row is bound to its alert entity and gets nine cells in column order. An alert
          ' without a user shows "-". Both execution times are converted from UTC into the current
          ' user's local time and passed as formatted text plus the converted value.
          .AddItem(New QuabeTor.Server.Ui.Table.TableRow(qAlert)).Cells.AddItems({New QuabeTor.Server.Ui.Table.TableTextCell(qAlert.Name),
                                                                   New QuabeTor.Server.Ui.Table.TableTextCell(If(qAlert.User Is Nothing, "-", qAlert.User.Name)),
                                                                   New QuabeTor.Server.Ui.Table.TableTextCell(qAlert.Datasource.Name),
                                                                   New QuabeTor.Server.Ui.Table.TableTextCell(Localization.LocalizationSupporter.GetLocalizedBooleanValue(qAlert.ExecutionPlan.IsActive)),
                                                                   New QuabeTor.Server.Ui.Table.TableTextCell(Services.ServiceRequestContext.User.FormatShortDateTime(Services.ServiceRequestContext.User.ConvertUtcToLclDateTime(qAlert.LastExecutionDateTimeUtc), " "), Services.ServiceRequestContext.User.ConvertUtcToLclDateTime(qAlert.LastExecutionDateTimeUtc)),
                                                                   New QuabeTor.Server.Ui.Table.TableTextCell(Services.ServiceRequestContext.User.FormatShortDateTime(Services.ServiceRequestContext.User.ConvertUtcToLclDateTime(qAlert.GetNextPlannedExecutionDateTimeUtc()), " "), Services.ServiceRequestContext.User.ConvertUtcToLclDateTime(qAlert.GetNextPlannedExecutionDateTimeUtc())),
                                                                   New QuabeTor.Server.Ui.Table.TableButtonCell("Edit", Symbol.Edit, "[@Core.Ui.AlertsSheet.ListPage.AlertsTable.EditButton.Tooltip@]"),
                                                                   New QuabeTor.Server.Ui.Table.TableButtonCell("CreateCopy", Symbol.Clone, "[@Core.Ui.AlertsSheet.ListPage.AlertsTable.CreateCopyButton.Tooltip@]"),
                                                                   New QuabeTor.Server.Ui.Table.TableButtonCell("Delete", Symbol.Delete, "[@Core.Ui.AlertsSheet.ListPage.AlertsTable.DeleteButton.Tooltip@]")})

        Next
      End With
    End Sub

    Private Sub ListPage_CreateButton_Clicked(ByVal pSender As String)

      Me.DisplayCreateEntityWindow()

    End Sub

    ''' <summary>
    ''' pData is parsed as a Guid, so a value that is not a valid Guid string makes New Guid throw
    ''' before any copy is made.
    ''' </summary>
    Protected Overrides Sub ListPage_EntitiesTable_CellButtonClicked(ByVal pSender As String, ByVal pData As String)

      Select Case pSender
        Case "CreateCopy"
          Dim qAlert As Persistency.Entities.Alert = Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.Alert)(New Guid(pData)).GetCopy()
          ' The suffix uses the server's local time down to the second: eight date digits, four
          ' time digits and two second digits, separated by underscores. Two copies of the same
          ' alert made within the same second therefore get the same name.
          qAlert.Name &= "_Copy_" & DateTime.Now.ToString("yyyyMMdd_HHmm_ss")
          qAlert.Persist()
          Me.ReloadEntitiesTable()
        Case Else
          ' Edit, Delete and any other key are handled by the base sheet.
          MyBase.ListPage_EntitiesTable_CellButtonClicked(pSender, pData)
      End Select


    End Sub


#End Region

  End Class
End Namespace
