Imports System.IO
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports Xunit

''' <summary>
''' The runtime of this process on a fresh root folder: the repository with its datasource object
''' types, as the server initializes them, without its engines and services.
''' </summary>
Public Class ConnectorRuntimeFixture
  Implements IDisposable

  Public Sub New()
    Dim lRuntime As New RuntimeFixture()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
  End Sub
End Class

''' <summary>
''' Each datasource kind through the connector that its entity creates, as the engine and the
''' designer's field value requests use it.
''' </summary>
<Collection("Server")>
Public Class ConnectorTests
  Implements IClassFixture(Of ConnectorRuntimeFixture)

  Private Shared Function Persisted(Of T As Datasource)(pDatasource As T, Optional pRebuildCache As Boolean = True) As T
    Dim lWorkspace As New Workspace With {.Name = "Connectors " & Guid.NewGuid().ToString("N")}
    Assert.True(RuntimeContext.Repository.PersistEntity(lWorkspace).Success)
    pDatasource.Name = "Datasource " & Guid.NewGuid().ToString("N")
    pDatasource.Workspace = lWorkspace
    Dim lResult = RuntimeContext.Repository.PersistEntity(pDatasource)
    Assert.True(lResult.Success, lResult.Type.ToString())
    If pRebuildCache Then pDatasource.RebuildCache()
    Return pDatasource
  End Function

  ''' <summary>The rows of a table as "a,b|c,d".</summary>
  Private Shared Function CellTexts(pTable As QuabeTor.Server.Data.DataTable) As String
    Return String.Join("|", pTable.Rows.Select(Function(r) String.Join(",", r.Cells.Select(Function(c) Convert.ToString(c.Value)))))
  End Function

  Private Shared Function MySqlDatasource(pHost As String, pPassword As String) As MySqlDatabaseDatasource
    Return New MySqlDatabaseDatasource With {.ConnectionConfiguration = New MySqlDatabaseConnectionConfiguration With {
      .Host = pHost, .Database = "quabetor", .UseCredentials = True,
      .Credentials = New Credentials With {.Username = "quabetor", .Password = QuabeTor.Server.Data.EncryptedString.FromPlainText(pPassword)}}}
  End Function

  Private Shared Sub ExecuteMySql(pSql As String)
    Using lConnection As New MySqlConnector.MySqlConnection("Server=127.0.0.1;Database=quabetor;Uid=quabetor;Pwd=quabetor")
      lConnection.Open()
      Using lCommand As New MySqlConnector.MySqlCommand(pSql, lConnection)
        lCommand.ExecuteNonQuery()
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub MySqlTableAndFieldValuesComeFromTheDatabase()
    ExecuteMySql("DROP TABLE IF EXISTS people; CREATE TABLE people (name VARCHAR(20), city VARCHAR(20)); INSERT INTO people VALUES ('Ann','Bern'),('Bob','Chur'),('Cid','Bern')")
    Dim lDatasource = Persisted(MySqlDatasource("127.0.0.1", "quabetor"))
    Using lConnector = lDatasource.CreateConnector(Nothing)
      Assert.Equal({"people"}, lDatasource.GetCache().Objects.Select(Function(o) o.ObjectId).ToArray())
      Assert.Equal("name,city|Ann,Bern|Bob,Chur|Cid,Bern", CellTexts(lConnector.ExtractDataTable("people")))
      Assert.Equal({"Bern", "Chur"}, lConnector.GetFieldValues("people.city", DatasourceFieldValueSelector.All).Cast(Of String)().OrderBy(Function(v) v).ToArray())
      lConnector.FilterField("people.city", New QuabeTor.Server.Collections.ObjectList From {"Chur"}, False, False)
      Assert.Equal("name,city|Bob,Chur", CellTexts(lConnector.ExtractDataTable("people")))
    End Using
  End Sub

  <Fact>
  Public Sub MySqlMatchFilterWithSeveralPatternsKeepsTheRowsOfEach()
    ExecuteMySql("DROP TABLE IF EXISTS people; CREATE TABLE people (name VARCHAR(20), city VARCHAR(20)); INSERT INTO people VALUES ('Ann','Bern'),('Bob','Chur'),('Cid','Bern')")
    Using lConnector = Persisted(MySqlDatasource("127.0.0.1", "quabetor")).CreateConnector(Nothing)
      lConnector.FilterField("people.name", New QuabeTor.Server.Collections.ObjectList From {"A%", "C%"}, True, False)
      Assert.Equal("name,city|Ann,Bern|Cid,Bern", CellTexts(lConnector.ExtractDataTable("people")))
    End Using
  End Sub

  <Fact>
  Public Sub OdbcTableAndFieldValuesComeFromTheDatabase()
    Dim lDatabasePath = Path.Combine(Path.GetTempPath(), "quabetor-odbc-" & Guid.NewGuid().ToString("N") & ".db")
    Try
      Using lConnection As New System.Data.SQLite.SQLiteConnection("Data Source=" & lDatabasePath)
        lConnection.Open()
        Using lCommand As New System.Data.SQLite.SQLiteCommand("CREATE TABLE orders (item TEXT, amount INTEGER); INSERT INTO orders VALUES ('Pen', 3), ('Ink', 5), ('Pen', 7)", lConnection)
          lCommand.ExecuteNonQuery()
        End Using
      End Using
      Dim lDatasource = Persisted(New OdbcDatasource With {
        .ConnectionString = QuabeTor.Server.Data.EncryptedString.FromPlainText("Driver=SQLite3;Database=" & lDatabasePath),
        .TableQuery = "SELECT name AS TABLE_NAME FROM sqlite_master WHERE type = 'table'",
        .FieldQuery = "SELECT m.name AS TABLE_NAME, p.name AS COLUMN_NAME FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table'"})
      Using lConnector = lDatasource.CreateConnector(Nothing)
        Assert.Equal({"orders.item", "orders.amount"}, lConnector.GetFieldNames().ToArray())
        Assert.Equal("item,amount|Pen,3|Ink,5|Pen,7", CellTexts(lConnector.ExtractDataTable("orders")))
        Assert.Equal({"Ink", "Pen"}, lConnector.GetFieldValues("orders.item", DatasourceFieldValueSelector.All).Cast(Of String)().OrderBy(Function(v) v).ToArray())
        lConnector.FilterField("orders.item", New QuabeTor.Server.Collections.ObjectList From {"Pen"}, False, False)
        Assert.Equal("item,amount|Pen,3|Pen,7", CellTexts(lConnector.ExtractDataTable("orders")))
      End Using
    Finally
      File.Delete(lDatabasePath)
    End Try
  End Sub

  <Fact>
  Public Sub QlikSenseTableAndPivotTableComeFromTheEngine()
    Using lEngine As New QlikEngine.StandIn.EngineHost(4848, {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "Sales.json")})
      lEngine.Start()
      Dim lDatasource = Persisted(New QlikSenseDesktopAppDatasource With {.AppId = "Sales.qvf"})
      Using lConnector = lDatasource.CreateConnector(Nothing)
        ' Extraction reads the settings of the task that the engine runs.
        QuabeTor.Server.Execution.TaskExecutionContext.Current = New QuabeTor.Server.Execution.TaskExecutionContext(New Task With {.Workspace = lDatasource.Workspace}, {})
        Dim lObjectIds = lDatasource.GetCache().Objects.Select(Function(o) o.ObjectId).ToArray()
        Assert.Contains("tbl-sales", lObjectIds)
        Assert.Contains("pvt-sales", lObjectIds)
        Assert.Equal({"North", "South", "West"}, lConnector.GetFieldValues("Region", DatasourceFieldValueSelector.All).Cast(Of String)().ToArray())
        Try
          Assert.Equal("Region,Product,Sales,Quantity|Totals,,9600.75,90|North,Apples,2700.5,22|North,Pears,800,8|North,Plums,300,3|South,Apples,3100,31|South,Pears,700,7|South,Plums,950.25,9|West,Pears,640,6|West,Plums,410,4", CellTexts(lConnector.ExtractDataTable("tbl-sales")))
          Assert.Equal(",2023,2023,2024,2024|Region,Sales,Quantity,Sales,Quantity|North,2000.5,18,1800,15|South,2700,27,2050.25,20|West,410,4,640,6", CellTexts(lConnector.ExtractDataTable("pvt-sales")))
          lConnector.FilterField("Region", New QuabeTor.Server.Collections.ObjectList From {"West"}, False, False)
          Assert.Equal("Region,Product,Sales,Quantity|Totals,,1050,10|West,Pears,640,6|West,Plums,410,4", CellTexts(lConnector.ExtractDataTable("tbl-sales")))
        Finally
          QuabeTor.Server.Execution.TaskExecutionContext.Current = Nothing
        End Try
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub QlikSenseTransposedTableComesFromTheEngine()
    ' Its measure carries none of the extension's own options (myOptions), such as the indent level.
    Dim lApp = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "Sales.json")))
    CType(lApp.SelectToken("objects[0].cells"), Newtonsoft.Json.Linq.JArray).Add(Newtonsoft.Json.Linq.JObject.Parse("{""name"": ""tt-sales"", ""type"": ""TransposedTable"", ""col"": 12, ""row"": 6, ""colspan"": 12, ""rowspan"": 6}"))
    CType(lApp("objects"), Newtonsoft.Json.Linq.JArray).Add(Newtonsoft.Json.Linq.JObject.Parse("{""qInfo"": {""qId"": ""tt-sales"", ""qType"": ""TransposedTable""}, ""visualization"": ""TransposedTable"", ""qHyperCubeDef"": {""qMode"": ""S"", ""qDimensions"": [{""qDef"": {""qFieldDefs"": [""Region""], ""qFieldLabels"": [""Region""]}}], ""qMeasures"": [{""qDef"": {""qDef"": ""Sum(Quantity)"", ""qLabel"": ""Quantity""}}], ""qInitialDataFetch"": [{""qTop"": 0, ""qLeft"": 0, ""qWidth"": 2, ""qHeight"": 50}]}}"))
    Assert.Equal(",North,South,West|Quantity,33,47,10", QlikSenseTableOfApp(lApp, "tt-sales"))
  End Sub

  <Fact>
  Public Sub QlikSensePivotTableCollapsesEachTopNodeBelowTheExpansionLevel()
    ' The sample app with a pivot of Sales by Product (left) and Region, Country, Year (top).
    Dim lApp = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "Sales.json")))
    Dim lPivot = CType(CType(lApp("objects"), Newtonsoft.Json.Linq.JArray).Single(Function(o As Newtonsoft.Json.Linq.JToken) CStr(o("qInfo")("qId")) = "pvt-sales").DeepClone(), Newtonsoft.Json.Linq.JObject)
    lPivot("qInfo")("qId") = "pvt-top"
    lPivot("qHyperCubeDef")("qNoOfLeftDims") = 1
    lPivot("qHyperCubeDef")("qInterColumnSortOrder") = New Newtonsoft.Json.Linq.JArray(3, 0, 1, 2)
    CType(lPivot("qHyperCubeDef")("qDimensions"), Newtonsoft.Json.Linq.JArray).Add(Newtonsoft.Json.Linq.JObject.Parse("{""qDef"": {""qFieldDefs"": [""Product""], ""qSortCriterias"": [{""qSortByAscii"": 1}]}}"))
    CType(lPivot("qHyperCubeDef")("qMeasures"), Newtonsoft.Json.Linq.JArray).RemoveAt(1)
    CType(lApp("objects"), Newtonsoft.Json.Linq.JArray).Add(lPivot)
    CType(lApp("objects")(0)("cells"), Newtonsoft.Json.Linq.JArray).Add(Newtonsoft.Json.Linq.JObject.Parse("{""name"": ""pvt-top"", ""type"": ""pivot-table"", ""col"": 12, ""row"": 6, ""colspan"": 12, ""rowspan"": 6}"))
    Dim lParameters As New QuabeTor.Server.Data.NamedValueCollection From {
      QuabeTor.Server.Data.NamedValue.FromScalar("ExpandAllLeftDimensions", True), QuabeTor.Server.Data.NamedValue.FromScalar("ExpandAllTopDimensions", False),
      QuabeTor.Server.Data.NamedValue.FromScalar("TopDimensionExpansionLevel", 1)}
    ' Level 1 keeps the regions expanded and collapses every country, three of which span two years.
    Assert.Equal(",North,North,South,South,West|Region,Norway,Sweden,Italy,Spain,France|Apples,1200.5,1500,1100,2000,|Pears,800,,700,,640|Plums,,300,,950.25,410",
                 QlikSenseTableOfApp(lApp, "pvt-top", lParameters))
  End Sub

  ''' <summary>The cell texts of the object pObjectId of the app pApp, which the engine stand-in serves from a temporary file.</summary>
  Private Shared Function QlikSenseTableOfApp(pApp As Newtonsoft.Json.Linq.JObject, pObjectId As String, Optional pParameters As QuabeTor.Server.Data.NamedValueCollection = Nothing) As String
    Dim lAppPath = Path.Combine(Path.GetTempPath(), "quabetor-" & Guid.NewGuid().ToString("N") & ".json")
    File.WriteAllText(lAppPath, pApp.ToString())
    Try
      Using lEngine As New QlikEngine.StandIn.EngineHost(4848, {lAppPath})
        lEngine.Start()
        Dim lDatasource = Persisted(New QlikSenseDesktopAppDatasource With {.AppId = "Sales.qvf"})
        Using lConnector = lDatasource.CreateConnector(Nothing)
          QuabeTor.Server.Execution.TaskExecutionContext.Current = New QuabeTor.Server.Execution.TaskExecutionContext(New Task With {.Workspace = lDatasource.Workspace}, {})
          Try
            Return CellTexts(lConnector.ExtractDataTable(pObjectId, pParameters))
          Finally
            QuabeTor.Server.Execution.TaskExecutionContext.Current = Nothing
          End Try
        End Using
      End Using
    Finally
      File.Delete(lAppPath)
    End Try
  End Function

  ''' <summary>The rows of "tbl-sales" in a CSV report of a task that first filters Region to North and West, then runs the actions of pThen.</summary>
  Private Shared Function QlikSenseReportRowsAfterARegionFilter(pInvert As Boolean, Optional pThen As Func(Of Datasource, Action()) = Nothing) As String
    Using lEngine As New QlikEngine.StandIn.EngineHost(4848, {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "Sales.json")})
      lEngine.Start()
      Dim lDatasource = Persisted(New QlikSenseDesktopAppDatasource With {.AppId = "Sales.qvf"})
      Dim lFilter As New FilterDatasourceFieldAction With {.DatasourceField = New DatasourceFieldReference(lDatasource, "Region"), .InvertFilter = pInvert}
      lFilter.Values.Add(Expression.FromCode("{""North"", ""West""}"))
      Dim lReport As New CsvReport With {.Name = "Csv", .Separator = ","}
      lReport.Templates.Add(DocumentsFixture.Template("%%Table%%"))
      Dim lTable As New TableReportElement With {.Code = "Table", .DatasourceObject = New DatasourceObjectReference(lDatasource, "tbl-sales")}
      lTable.CellSettings.Add(TableReportElementDataTableCellSettings.FromDefaultFallbackSettings())
      lReport.Elements.Add(lTable)
      Dim lActions As New List(Of Action) From {lFilter}
      If pThen IsNot Nothing Then lActions.AddRange(pThen(lDatasource))
      lActions.Add(DocumentsFixture.CreateDocument("Csv", lReport, QuabeTor.Server.Io.FileType.CsvFile))
      lReport.Workspace = lDatasource.Workspace
      Return System.Text.Encoding.UTF8.GetString(DocumentsFixture.RunIn(lDatasource.Workspace, {lDatasource}, lActions.ToArray()).GetReportDocument("Csv").Content).Replace(Environment.NewLine, "|")
    End Using
  End Function

  <Fact>
  Public Sub QlikSenseFilterOfATaskLeavesTheReportOnlyTheSelectedRows()
    Assert.Equal("Region,Product,Sales,Quantity|Totals,,4850.5,43|North,Apples,2700.5,22|North,Pears,800,8|North,Plums,300,3|West,Pears,640,6|West,Plums,410,4|", QlikSenseReportRowsAfterARegionFilter(False))
  End Sub

  <Fact>
  Public Sub QlikSenseInvertedFilterOfATaskLeavesTheReportTheOtherRows()
    Assert.Equal("Region,Product,Sales,Quantity|Totals,,4750.25,47|South,Apples,3100,31|South,Pears,700,7|South,Plums,950.25,9|", QlikSenseReportRowsAfterARegionFilter(True))
  End Sub

  <Fact>
  Public Sub QlikSenseCycleRestoresARegionValueThatTheCountryFilterExcludes()
    ' Norway leaves West selected in Region but excluded, and the cycle's France does so to North.
    Assert.Equal("Region,Product,Sales,Quantity|Totals,,4850.5,43|North,Apples,2700.5,22|North,Pears,800,8|North,Plums,300,3|West,Pears,640,6|West,Plums,410,4|", QlikSenseReportRowsAfterARegionFilter(False,
      Function(pDatasource)
        Dim lCountry As New FilterDatasourceFieldAction With {.DatasourceField = New DatasourceFieldReference(pDatasource, "Country")}
        lCountry.Values.Add(Expression.FromCode("{""Norway""}"))
        Dim lCycle As New CycleAction With {.Source = CycleAction.CycleActionSource.Expression, .Values = Expression.FromCode("{""France""}"), .DatasourceField = lCountry.DatasourceField, .AutomaticallyFilterToCycleValue = True}
        Return {lCountry, lCycle, New RemoveDatasourceFieldFilterAction With {.DatasourceField = lCountry.DatasourceField}}
      End Function))
  End Sub

  <Fact>
  Public Sub QlikSenseFilterOnValuesThatTheRegionFilterExcludesEndsInTheFilterError()
    ' Spain lies in the South, which the locked Region filter leaves out.
    Dim lException = Assert.Throws(Of FilterDatasourceFieldAction.CouldNotSetDatasourceFieldFilterException)(Function() QlikSenseReportRowsAfterARegionFilter(False,
      Function(pDatasource)
        Dim lCountry As New FilterDatasourceFieldAction With {.DatasourceField = New DatasourceFieldReference(pDatasource, "Country")}
        lCountry.Values.Add(Expression.FromCode("{""Spain""}"))
        Return {lCountry}
      End Function))
    Assert.Contains("Country", lException.Message)
  End Sub

  <Fact>
  Public Sub QlikSensePictureAndTextInATaskComeFromTheObjectsPageInTheBrowser()
    Using lEngine As New QlikEngine.StandIn.EngineHost(4848, {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "Sales.json")})
      lEngine.Start()
      Dim lDatasource = Persisted(New QlikSenseDesktopAppDatasource With {.AppId = "Sales.qvf"})
      Dim lPicture As New ImageReport With {.Name = "Picture", .DatasourceObject = New DatasourceObjectReference(lDatasource, "mo-products"), .Width = 400, .Height = 200}
      Dim lText As New XmlReport With {.Name = "Text"}
      lText.Templates.Add(DocumentsFixture.Template("<Report>%%Note%%</Report>"))
      lText.Elements.Add(New ExpressionReportElement With {.Code = "Note", .Content = Expression.FromCode("QuabeTor.Server.Compilers.ExpressionCompilerCodeProvider.GetQlikSenseTextImageContent(""" & lDatasource.Name & """, ""txt-note"")"), .ExclusionSettings = New XmlReportVisualizationReportElementExclusionSettings})
      Dim lActions = {DocumentsFixture.CreateDocument("Picture", lPicture, QuabeTor.Server.Io.FileType.PngImage), DocumentsFixture.CreateDocument("Text", lText, QuabeTor.Server.Io.FileType.XmlFile)}
      lPicture.Workspace = lDatasource.Workspace
      lText.Workspace = lDatasource.Workspace
      Dim lContext = DocumentsFixture.RunIn(lDatasource.Workspace, {lDatasource}, lActions)
      ' The bars of "Sales by product" (Apples 5800.5, Pears 2140, Plums 1660.25) as the page draws them: 200 pixels for the largest.
      Using lImage As New Drawing.Bitmap(New MemoryStream(lContext.GetReportDocument("Picture").Content))
        Dim lBarWidths As New List(Of Integer)
        For lY = 0 To lImage.Height - 1
          Dim lRow = lY
          Dim lWidth = Enumerable.Range(0, lImage.Width).Count(Function(x) lImage.GetPixel(x, lRow).ToArgb() = Drawing.Color.FromArgb(&H44, &H77, &HAA).ToArgb())
          If lWidth > 0 AndAlso Not lBarWidths.Contains(lWidth) Then lBarWidths.Add(lWidth)
        Next
        Assert.Equal({200, 74, 57}, lBarWidths.ToArray())
      End Using
      Assert.Contains("<Report>Sales of all regions: 9600.75</Report>", System.Text.Encoding.UTF8.GetString(lContext.GetReportDocument("Text").Content))
    End Using
  End Sub

  <Fact>
  Public Sub QlikViewTableComesFromTheDocument()
    Dim lDatasource = Persisted(New QlikViewLocalDocumentDatasource With {.QvwPath = "C:" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "Sample.qvw").Replace("/", "\")})
    Using lConnector = lDatasource.CreateConnector(Nothing)
      Assert.Contains("CH01", lDatasource.GetCache().Objects.Select(Function(o) o.ObjectId))
      Assert.Equal({"East", "North", "South"}, lConnector.GetFieldValues("Region", DatasourceFieldValueSelector.All).Cast(Of String)().OrderBy(Function(v) v).ToArray())
      QuabeTor.Server.Execution.TaskExecutionContext.Current = New QuabeTor.Server.Execution.TaskExecutionContext(New Task With {.Workspace = lDatasource.Workspace}, {})
      Try
        Assert.Equal("Region,Total|Total,24.5|North,15|South,7|East,2.5", CellTexts(lConnector.ExtractDataTable("CH01")))
        lConnector.FilterField("Region", New QuabeTor.Server.Collections.ObjectList From {"North"}, False, False)
        Assert.Equal("Region,Total|Total,15|North,15", CellTexts(lConnector.ExtractDataTable("CH01")))
      Finally
        QuabeTor.Server.Execution.TaskExecutionContext.Current = Nothing
      End Try
    End Using
  End Sub

  <Fact>
  Public Sub QlikViewTableDumpInATaskHasItsTitle()
    Dim lDatasource = Persisted(New QlikViewLocalDocumentDatasource With {.QvwPath = "C:" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "Sample.qvw").Replace("/", "\")})
    Dim lDump As New CreateReportDocumentAction With {.ReportDocumentName = "Dump", .Specification = New CreateReportDocumentFromDatasourceObjectTableDumpSpecification With {
      .DatasourceObject = New DatasourceObjectReference(lDatasource, "CH01"), .ReportDocumentTitle = Expression.FromCode("""Sales by region"""), .FileType = QuabeTor.Server.Io.FileType.CsvFile}}
    Dim lDocument = DocumentsFixture.RunIn(lDatasource.Workspace, {lDatasource}, lDump).GetReportDocument("Dump")
    Assert.Equal("Sales by region", lDocument.Title)
    Assert.Contains("North", System.Text.Encoding.UTF8.GetString(lDocument.Content))
  End Sub

  <Fact>
  Public Sub QlikViewSaveIntoAMissingFolderLeavesTheDocumentSavable()
    Dim lDatasource = Persisted(New QlikViewLocalDocumentDatasource With {.QvwPath = "C:" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "Sample.qvw").Replace("/", "\")})
    Dim lCopyPath = Path.Combine(Path.GetTempPath(), "quabetor-" & Guid.NewGuid().ToString("N") & ".qvw")
    Using lConnector = lDatasource.CreateConnector(Nothing)
      Assert.ThrowsAny(Of IOException)(Sub() lConnector.SaveToFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "Copy.qvw")))
      ' The failed save has put the field locks and the dummy sheet back.
      lConnector.SaveToFile(lCopyPath)
    End Using
    Assert.True(File.Exists(lCopyPath))
    File.Delete(lCopyPath)
  End Sub

  <Fact>
  Public Sub PowerBiIsRefusedWithoutTheProvidersLicenceKey()
    Dim lDatasource = Persisted(New PowerBiDatasource With {
      .AuthenticationType = PowerBiDatasource.PowerBiAuthenticationType.AzureServicePrincipal, .TenantId = "tenant", .ClientId = "client",
      .ClientSecret = QuabeTor.Server.Data.EncryptedString.FromPlainText("secret"), .WorkspaceName = "Sales", .DatasetName = "Orders"}, False)
    ' The provider's licence (OEM) key is not in the project, so no connector is made and no
    ' query reaches a server.
    Assert.ThrowsAny(Of FormatException)(Sub() lDatasource.CreateConnector(Nothing))
  End Sub

  <Fact>
  Public Sub ConnectorsRaiseTheirErrorsOnAWrongHostOrCredentials()
    Dim lAccessDenied = Assert.Throws(Of MySqlConnector.MySqlException)(Sub() MySqlDatasource("127.0.0.1", "wrong").CreateConnector(Nothing))
    Assert.Contains("Access denied", lAccessDenied.Message)
    Assert.Throws(Of MySqlConnector.MySqlException)(Sub() MySqlDatasource("no-such-host.invalid", "quabetor").CreateConnector(Nothing))
    ' No Qlik Sense engine listens on this machine.
    Assert.ThrowsAny(Of Net.WebSockets.WebSocketException)(Sub() Call New QlikSenseDesktopAppDatasource With {.AppId = "Sales.qvf"}.CreateConnector(Nothing))
    Assert.Throws(Of Data.Odbc.OdbcException)(Sub() Call New OdbcDatasource With {.ConnectionString = QuabeTor.Server.Data.EncryptedString.FromPlainText("Driver=NoSuchDriver")}.CreateConnector(Nothing))
  End Sub

  ''' <summary>A password with a semicolon stays one value of the SQL Server connection string.</summary>
  <Fact>
  Public Sub SqlServerConnectionStringKeepsAPasswordWithASemicolon()
    Dim lConfiguration As New MicrosoftSqlServerDatabaseConnectionConfiguration With {.Host = "db01", .Database = "sales", .UseCredentials = True,
      .Credentials = New Credentials With {.Username = "ann", .Password = QuabeTor.Server.Data.EncryptedString.FromPlainText("se;cret")}}
    Assert.Equal("se;cret", New Data.SqlClient.SqlConnectionStringBuilder(lConfiguration.GetConnectionString()).Password)
  End Sub

  <Fact>
  Public Sub QlikSenseServerSignsInThroughTheProxysFormLogin()
    Using lEngine As New QlikEngine.StandIn.EngineHost(4849, {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "Sales.json")})
      lEngine.Users("ann") = "secret"
      lEngine.Start()
      Dim lCreateDatasource = Function(pPassword As String) New QlikSenseServerAppDatasource With {
        .Host = "localhost", .Port = 4849, .Protocol = QuabeTor.Server.Web.WebProtocol.Http, .AppId = "Sales.qvf",
        .AuthenticationType = QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType.CustomWindowsAccount,
        .Credentials = New Credentials With {.Username = "DOM\ann", .Password = QuabeTor.Server.Data.EncryptedString.FromPlainText(pPassword)}}
      Using lConnector = lCreateDatasource("secret").CreateConnector(Nothing)
        Assert.Equal({"North", "South", "West"}, lConnector.GetFieldValues("Region", DatasourceFieldValueSelector.All).Cast(Of String)().ToArray())
      End Using
      Dim lRefusal = Assert.ThrowsAny(Of Exception)(Sub() lCreateDatasource("wrong").CreateConnector(Nothing))
      Assert.StartsWith("Ticket authentication has failed.", lRefusal.Message)
    End Using
  End Sub

End Class
