Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.Table

Namespace Services.Management.Ui

  ''' <summary>
  ''' Lists the reports of the active workspace, one row each, with edit, copy, authorization,
  ''' delete and dependency buttons. One create button per report kind opens that kind's window.
  ''' </summary>
  Friend Class ReportsSheet
    Inherits EntityListSheet(Of Report)

    ''' <summary>The report kinds a user may create, each with its symbol and caption key.</summary>
    Private Shared ReadOnly CreatableReportTypes As Tuple(Of System.Type, Symbol, String)() = {
      Tuple.Create(GetType(MicrosoftWordReport), Symbol.MicrosoftWordDocument, "MicrosoftWordReport"),
      Tuple.Create(GetType(MicrosoftExcelReport), Symbol.MicrosoftExcelWorkbook, "MicrosoftExcelReport"),
      Tuple.Create(GetType(MicrosoftPowerPointReport), Symbol.MicrosoftPowerPointPresentation, "MicrosoftPowerPointReport"),
      Tuple.Create(GetType(HtmlReport), Symbol.Html, "HtmlReport"),
      Tuple.Create(GetType(CsvReport), Symbol.CsvFile, "CsvReport"),
      Tuple.Create(GetType(XmlReport), Symbol.XmlFile, "XmlReport"),
      Tuple.Create(GetType(ImageReport), Symbol.ImageFile, "ImageReport"),
      Tuple.Create(GetType(QlikViewEmbeddedReport), Symbol.Report, "QlikViewEmbeddedReport")
    }

    Friend Sub New()
      MyBase.New(Symbol.Report, "[@ManagementService.Ui.ReportsSheet.Title@]", ManagementService.EntityWindowManager)
      ReloadEntitiesTable()
    End Sub

    Protected Overrides Function CreateTableColumns() As IEnumerable(Of TableColumn)
      Dim vColumns As New List(Of TableColumn) From {
        New TableColumn("[@ManagementService.Ui.ReportsSheet.ListPage.ReportsTable.NameColumn.Title@]", ComponentLength.FromPercentage(60), ControlHorizontalAlignment.Left, True),
        New TableColumn("[@ManagementService.Ui.ReportsSheet.ListPage.ReportsTable.TypeColumn.Title@]", ComponentLength.FromPercentage(40), ControlHorizontalAlignment.Left, True),
        New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right),
        New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right)
      }
      If ServiceRequestContext.User.Type = UserType.Administrator Then
        vColumns.Add(New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right))
      End If
      vColumns.Add(New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right))
      vColumns.Add(New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right))
      Return vColumns
    End Function

    Protected Overrides Function CreateButtons() As IEnumerable(Of Button)
      Dim vButtons As New List(Of Button)
      For Each vReportType In CreatableReportTypes
        Dim vButton As New Button(vReportType.Item2,
                                  "[@ManagementService.Ui.ReportsSheet.ListPage.Create" & vReportType.Item3 & "Button.Caption@]",
                                  "[@ManagementService.Ui.ReportsSheet.ListPage.Create" & vReportType.Item3 & "Button.Tooltip@]")
        Dim vType As System.Type = vReportType.Item1
        AddHandler vButton.Clicked, Sub(pSender As String) DisplayCreateEntityWindow(vType)
        vButtons.Add(vButton)
      Next
      Return vButtons
    End Function

    Protected Overrides Sub ReloadEntitiesTable()
      With ListPage_EntitiesTable.Rows
        .Clear()
        For Each vReport In RuntimeContext.Repository.QueryEntities(Of Report)().Select(Function(qReport) qReport).OrderBy(Function(qReport) qReport.Name)
          Dim vTypeName As String = Localization.LocalizationSupporter.GetEntityTypeSingularName(vReport.GetType).GetLocalizedText
          With .AddItem(New TableRow(vReport)).Cells
            .AddItems({
              New TableTextCell(vReport.Name, vReport.Name),
              New TableTextCell(vTypeName, vTypeName),
              New TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.ReportsSheet.ListPage.ReportsTable.EditButton.Tooltip@]"),
              New TableButtonCell("CreateCopy", Symbol.Clone, "[@ManagementService.Ui.ReportsSheet.ListPage.ReportsTable.CreateCopyButton.Tooltip@]")
            })
            If ServiceRequestContext.User.Type = UserType.Administrator Then
              .Add(New TableButtonCell("ManageAuthorizations", Symbol.Authorization, "[@ManagementService.Ui.ReportsSheet.ListPage.ReportsTable.ManageAuthorizationsButton.Tooltip@]"))
            End If
            .AddItems({
              New TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.ReportsSheet.ListPage.ReportsTable.DeleteButton.Tooltip@]"),
              New TableButtonCell("ViewDependencies", Symbol.Dependencies, "[@ManagementService.Ui.ReportsSheet.ListPage.ReportsTable.ViewDependenciesButton.Tooltip@]")
            })
          End With
        Next
      End With
    End Sub

    Protected Overrides Sub ListPage_EntitiesTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "CreateCopy"
          Dim vReport As Report = RuntimeContext.Repository.QueryEntity(Of Report)(New Guid(pData)).GetCopy
          vReport.Name += "_Copy_" & Date.Now.ToString("yyyyMMdd_HHmm_ss")
          If UiSupporter.PersistEntity(vReport) Then ReloadEntitiesTable()
        Case "ManageAuthorizations"
          Page.DisplayWindow(New Window(New ReportAuthorizationsSheet(RuntimeContext.Repository.QueryEntity(Of Report)(New Guid(pData)))))
        Case "ViewDependencies"
          Page.DisplayWindow(New Window(New DependenciesSheet(RuntimeContext.Repository.QueryEntity(Of Report)(New Guid(pData)))))
        Case Else
          MyBase.ListPage_EntitiesTable_CellButtonClicked(pSender, pData)
      End Select
    End Sub

  End Class

End Namespace
