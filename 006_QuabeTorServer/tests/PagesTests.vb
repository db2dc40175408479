Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The management and hub pages of the started server, over HTTP as the page's client script talks
''' to them: a page load, then events with the view state of their sheet.
''' </summary>
<Collection("Server")>
Public Class PagesTests

  ''' <summary>The server program on a fresh root folder, with the default theme the pages read.</summary>
  Private NotInheritable Class PagesServer
    Implements IDisposable

    Private ReadOnly _Process As Process
    Private ReadOnly _Started As New Threading.ManualResetEventSlim(False)
    Friend ReadOnly Property Root As String = Path.Combine(Path.GetTempPath(), "quabetor-pages-" & Guid.NewGuid().ToString("N"))

    Friend Sub New()
      Dim lProgramDirectory = AppDomain.CurrentDomain.BaseDirectory
      Directory.CreateDirectory(Path.Combine(Root, "Data", "Ui", "Themes"))
      File.Copy(Path.Combine(lProgramDirectory, "Data", "Ui", "Themes", "Default.xml"), Path.Combine(Root, "Data", "Ui", "Themes", "Default.xml"))
      Dim lInfo As New ProcessStartInfo("mono", """" & Path.Combine(lProgramDirectory, "QuabeTor.Server.exe") & """ """ & Root & """") With {
        .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = lProgramDirectory}
      lInfo.EnvironmentVariables("MONO_IOMAP") = "all"
      _Process = Process.Start(lInfo)
      AddHandler _Process.OutputDataReceived, Sub(pSender, pArgs) If pArgs.Data IsNot Nothing AndAlso pArgs.Data.StartsWith("The server runs on") Then _Started.Set()
      _Process.BeginOutputReadLine()
      If Not _Started.Wait(TimeSpan.FromMinutes(3)) Then
        Dispose()
        Throw New Exception("The server did not start.")
      End If
    End Sub

    ''' <summary>The setup's administrator: the file holds the username, then the password.</summary>
    Friend ReadOnly Property AdministratorPassword As String
      Get
        Return File.ReadAllLines(Path.Combine(Root, "Data", "AdministratorPassword.txt"))(1).Trim()
      End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
      If Not _Process.HasExited Then _Process.StandardInput.WriteLine("stop")
      If Not _Process.WaitForExit(60000) Then _Process.Kill()
      _Process.Dispose()
      Directory.Delete(Root, True)
    End Sub
  End Class

  ''' <summary>One browser session of a page: its id, and the HTML of the page as the answers change it.</summary>
  Private NotInheritable Class PageSession
    Private ReadOnly _Url As String
    Private ReadOnly _Authorization As String
    Private ReadOnly _SessionId As String
    Friend Property Html As String

    Friend Sub New(pUrl As String, pUsername As String, pPassword As String)
      _Url = pUrl
      _Authorization = "Basic " & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(pUsername & ":" & pPassword))
      Using lClient As New WebClient
        lClient.Headers(HttpRequestHeader.Authorization) = _Authorization
        Html = lClient.DownloadString(pUrl)
      End Using
      _SessionId = Regex.Match(Html, "var SessionId = ""(\w+)""").Groups(1).Value
    End Sub

    ''' <summary>Finds the clickable element by its caption or tooltip (the first after pAfter): its id, sender and view state context.</summary>
    Friend Function FindButton(pText As String, Optional pAfter As String = Nothing) As Match
      Dim lText = Regex.Escape(WebUtility.HtmlEncode(pText).Replace("'", "&#39;"))
      Dim lHtml = If(pAfter Is Nothing, Html, Html.Substring(Html.IndexOf(pAfter)))
      Dim lMatch = Regex.Match(lHtml, "Tooltip_Show\(this, &#39;" & lText & "&#39;\)""[^>]*RequestEventHandling\(&#39;([0-9a-f-]{36})&#39;, &#39;Clicked&#39;,&#39;([\w-]*)&#39;,&#39;&#39;,&#39;([0-9a-f-]*)&#39;")
      If lMatch.Success Then Return lMatch
      lMatch = Regex.Match(lHtml, "RequestEventHandling\(&#39;([0-9a-f-]{36})&#39;, &#39;Clicked&#39;,&#39;([\w-]*)&#39;,&#39;&#39;,&#39;([0-9a-f-]*)&#39;,true\);""><div[^>]*>[^<]*</div>(?:<div[^>]*></div>)?<div[^>]*>" & lText & "</div>")
      Assert.True(lMatch.Success, "No button '" & pText & "' on the page.")
      Return lMatch
    End Function

    ''' <summary>Clicks a button, sending the given input values as the view state, and applies the answer.</summary>
    Friend Function Click(pText As String, Optional pInputValues As Dictionary(Of String, String) = Nothing, Optional pAfter As String = Nothing) As String
      Return Send(FindButton(pText, pAfter), "Clicked", pInputValues)
    End Function

    ''' <summary>Clicks the table row that shows the text (an item of a browser window).</summary>
    Friend Function ClickRow(pText As String) As String
      Dim lRow = Html.LastIndexOf("&#39;RowClicked&#39;", Html.IndexOf(">" & WebUtility.HtmlEncode(pText) & "<"))
      Return Send(Regex.Match(Html.Substring(lRow - 100), "RequestEventHandling\(&#39;([0-9a-f-]{36})&#39;, &#39;RowClicked&#39;,&#39;([\w-]*)&#39;,&#39;&#39;,&#39;([0-9a-f-]*)&#39;"), "RowClicked", Nothing)
    End Function

    ''' <summary>Clicks the cell of a tile grid whose key is pSender.</summary>
    Friend Function ClickTile(pSender As String) As String
      Return Send(Regex.Match(Html, "RequestEventHandling\(&#39;([0-9a-f-]{36})&#39;, &#39;CellClicked&#39;,&#39;(" & pSender & ")&#39;,&#39;&#39;,&#39;([0-9a-f-]*)&#39;"), "CellClicked", Nothing)
    End Function

    ''' <summary>Clicks the first button of the notification dialog (Yes of a question).</summary>
    Friend Function ClickFirstDialogButton() As String
      Return Send(Regex.Match(Html.Substring(Html.IndexOf("Base_NotificationDialog_Footer")), "RequestEventHandling\(&#39;([0-9a-f-]{36})&#39;, &#39;Clicked&#39;,&#39;(\w*)&#39;,&#39;&#39;,&#39;([0-9a-f-]*)&#39;"), "Clicked", Nothing)
    End Function

    ''' <summary>Drops the action pOriginId before or after (pEventName) the row of pTargetId in the action editor, as its script does.</summary>
    Friend Function Drop(pEventName As String, pTargetId As String, pOriginId As String) As String
      Return Send(Regex.Match(Html, "id='([0-9a-f-]{36})'\s+data-controltype='ActionHierarchyEditor'").Groups(1).Value, pEventName, pTargetId & ";normal", pOriginId, Nothing)
    End Function

    Private Function Send(pButton As Match, pEventName As String, pInputValues As Dictionary(Of String, String)) As String
      Return Send(pButton.Groups(1).Value, pEventName, pButton.Groups(2).Value, String.Empty, pInputValues)
    End Function

    Private Function Send(pComponentId As String, pEventName As String, pSender As String, pParameter As String, pInputValues As Dictionary(Of String, String)) As String
      Dim lViewState As New Text.StringBuilder("<ViewState>")
      For Each lInput In If(pInputValues, New Dictionary(Of String, String))
        lViewState.Append("<ViewStateProperty ComponentId=""" & lInput.Key & """ Value=""" & WebUtility.HtmlEncode(lInput.Value) & """ SelectionStartIndex=""0"" SelectionEndIndex=""0"" />")
      Next
      lViewState.Append("</ViewState>")
      Using lClient As New WebClient
        lClient.Headers(HttpRequestHeader.Authorization) = _Authorization
        lClient.Headers("SessionId") = _SessionId
        lClient.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
        Dim lAnswer = lClient.UploadString(_Url, "RequestType=HandleEvent&ComponentId=" & pComponentId & "&EventName=" & pEventName & "&EventSender=" & pSender & "&EventParameter=" & pParameter & "&IsBlockingEvent=true&RequestData=" &
                                           Uri.EscapeDataString(WebUtility.HtmlEncode(lViewState.ToString())))
        Dim lDocument = XDocument.Parse(lAnswer)
        ' The answer replaces components; their new HTML is searched next.
        Html = String.Join("", lDocument.Root.Elements("ClientInstruction").Where(Function(e) CStr(e.Attribute("Type")) = "SetComponentContent").Select(Function(e) CStr(e.Attribute("ContentHtmlCode")))) & Html
        Return lAnswer
      End Using
    End Function

    ''' <summary>Chooses the option of the first drop-down after pAfter, as the browser's change event sends it.</summary>
    Friend Function SelectOption(pAfter As String, pValue As String) As String
      Dim lSelect = Regex.Match(Html.Substring(Html.IndexOf(pAfter)), "<select id='([0-9a-f-]{36})'[^>]*RequestEventHandling\(&#39;[0-9a-f-]{36}&#39;, &#39;SelectionChanged&#39;,&#39;()&#39;,&#39;&#39;,&#39;([0-9a-f-]*)&#39;")
      Return Send(lSelect, "SelectionChanged", New Dictionary(Of String, String) From {{lSelect.Groups(1).Value, pValue}})
    End Function

    ''' <summary>The id of the first input or drop-down after pAfter.</summary>
    Friend Function FindInput(pAfter As String) As String
      Return Regex.Match(Html.Substring(Html.IndexOf(pAfter)), "<(?:input|select) id='([0-9a-f-]{36})'").Groups(1).Value
    End Function

    ''' <summary>The id of the first text input in the window on top.</summary>
    Friend Function FindFirstWindowTextInput() As String
      Dim lWindow = Html.IndexOf("Base_Page_WindowContainer'")
      Return Regex.Match(Html.Substring(lWindow), "<input id='([0-9a-f-]{36})'\s+name='[^']*'\s+class='Base_TextInput'").Groups(1).Value
    End Function
  End Class

  <Fact>
  Public Sub TheManagementPageIsServedAndEventRoundTripsCreateAndDeleteWorkspaces()
    Using lServer As New PagesServer
      Dim lPage As New PageSession("http://localhost:14999/Management/", "admin", lServer.AdministratorPassword)
      Assert.Contains("data-componenttype='ServicePage'", lPage.Html)
      ' Without a licence the page opens with its notice.
      Assert.Contains("No valid license", lPage.Html)

      lPage.Click("Workspaces")
      lPage.Click("Create")
      Dim lNameInput = lPage.FindFirstWindowTextInput()
      lPage.Click("Save And Close", New Dictionary(Of String, String) From {{lNameInput, "Sales & Marketing"}})

      ' A new session lists the workspace from the repository.
      Dim lNewPage As New PageSession("http://localhost:14999/Management/", "admin", lServer.AdministratorPassword)
      lNewPage.Click("Workspaces")
      Assert.Contains(">Sales &amp; Marketing</div>", lNewPage.Html)

      ' Deleted after the question is answered with yes: the first row is the workspace Default.
      lNewPage.Click("Delete")
      lNewPage.ClickFirstDialogButton()
      lNewPage = New PageSession("http://localhost:14999/Management/", "admin", lServer.AdministratorPassword)
      lNewPage.Click("Workspaces")
      Assert.DoesNotContain(">Default</div>", lNewPage.Html)
      Assert.Contains(">Sales &amp; Marketing</div>", lNewPage.Html)
    End Using
  End Sub

  <Fact>
  Public Sub AnEmptyRequiredFieldShowsItsValidationMessage()
    Using lServer As New PagesServer
      Dim lPage As New PageSession("http://localhost:14999/Management/", "admin", lServer.AdministratorPassword)
      lPage.Click("Workspaces")
      lPage.Click("Create")
      Dim lAnswer = lPage.Click("Save", New Dictionary(Of String, String) From {{lPage.FindFirstWindowTextInput(), ""}})
      Assert.Contains("Entity validation failed", lAnswer)
      Assert.Contains("Name Cannot Be Empty", lAnswer)
    End Using
  End Sub

  <Fact>
  Public Sub TheServerConfigurationOpensWithoutALicence()
    Using lServer As New PagesServer
      Dim lPage As New PageSession("http://localhost:14999/Management/", "admin", lServer.AdministratorPassword)
      lPage.Click("Settings")
      ' The sheet bounds the parallel executions by the licence, which is missing here.
      Dim lAnswer = lPage.ClickTile("Server")
      Assert.Contains("Server Configuration", lAnswer)
      Assert.Contains("Http Port", lAnswer)
    End Using
  End Sub

  <Fact>
  Public Sub TheDataExchangeTargetIsChosenFromEveryTypeOnAnOnPremiseServer()
    Using lServer As New PagesServer
      Dim lPage As New PageSession("http://localhost:14999/Management/", "admin", lServer.AdministratorPassword)
      lPage.Click("Settings")
      lPage.ClickTile("DataExchange")
      Dim lTypes = Regex.Match(lPage.Html, "Database Type.*?</select>", RegexOptions.Singleline).Value
      Assert.Equal({"0", "1", "2", "3", "4", "5"}, Regex.Matches(lTypes, "<option value='(\d+)'").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
      ' MySQL shows its connection fields, and is saved with them.
      Assert.Contains("data-controltype='MySqlDatabaseConnectionConfigurationEditor'   style='display:inline", lPage.SelectOption("Database Type", "3"))
      Dim lEditor = lPage.Html.Substring(lPage.Html.IndexOf("data-controltype='MySqlDatabaseConnectionConfigurationEditor'"))
      Dim lInputs = Regex.Matches(lEditor.Substring(0, lEditor.IndexOf("Test Connection")), "<input id='([0-9a-f-]{36})'\s+name='[^']*'\s+class='Base_TextInput'")
      lPage.Click("Save And Close", New Dictionary(Of String, String) From {{lInputs(0).Groups(1).Value, "db.example.test"}, {lInputs(lInputs.Count - 1).Groups(1).Value, "exchange"}})

      lPage = New PageSession("http://localhost:14999/Management/", "admin", lServer.AdministratorPassword)
      lPage.Click("Settings")
      lPage.ClickTile("DataExchange")
      Assert.Matches("<option value='3'[^>]*selected", lPage.Html)
      Assert.Contains("db.example.test", lPage.Html)
    End Using
  End Sub

  <Fact>
  Public Sub TheHubOffersReportsAndTasksOnlyWhereTheUserHoldsTheirAuthorization()
    Using lServer As New PagesServer
      Dim lHub As New PageSession("http://localhost:14999/Hub/", "admin", lServer.AdministratorPassword)
      Assert.Contains(">Default</div>", lHub.Html)
      lHub.Click("Activate")
      ' The workspace is active: its library is offered, but no report or task grants a permission yet.
      Assert.Equal("inline-flex", MenuItemDisplay(lHub.Html, "Library"))
      Assert.Equal("none", MenuItemDisplay(lHub.Html, "Reports"))
      Assert.Equal("none", MenuItemDisplay(lHub.Html, "Tasks"))

      ' A report created on the management page: the administrator holds every permission on it.
      Dim lManagement As New PageSession("http://localhost:14999/Management/", "admin", lServer.AdministratorPassword)
      lManagement.Click("Reports")
      lManagement.Click("HTML Report")
      lManagement.Click("Save And Close", New Dictionary(Of String, String) From {{lManagement.FindFirstWindowTextInput(), "Monthly"}})
      ' A task as well: its row in the refreshed list has a column for each of its buttons.
      lManagement.Click("Tasks")
      lManagement.Click("Create")
      lManagement.Click("Save And Close", New Dictionary(Of String, String) From {{lManagement.FindFirstWindowTextInput(), "Nightly"}})

      lHub = New PageSession("http://localhost:14999/Hub/", "admin", lServer.AdministratorPassword)
      lHub.Click("Activate")
      Assert.Equal("inline-flex", MenuItemDisplay(lHub.Html, "Reports"))
      Assert.Equal("inline-flex", MenuItemDisplay(lHub.Html, "Tasks"))
      lHub.Click("Reports")
      Assert.Contains("Monthly", lHub.Html)
    End Using
  End Sub

  Private Shared Function MenuItemDisplay(pHtml As String, pCaption As String) As String
    Return Regex.Match(pHtml, "data-controltype='MainMenuItem'\s+style='display:([\w-]+);(?:(?!MainMenuItem).)*?>" & pCaption & "</div>").Groups(1).Value
  End Function

  <Fact>
  Public Sub AnActionIsMovedInItsTaskButAGroupNotIntoItself()
    Using lServer As New PagesServer
      Dim lPage As New PageSession("http://localhost:14999/Management/", "admin", lServer.AdministratorPassword)
      lPage.Click("Tasks")
      lPage.Click("Create")
      lPage.Click("Save And Close", New Dictionary(Of String, String) From {{lPage.FindFirstWindowTextInput(), "Nightly"}})
      lPage.Click("Edit")
      lPage.Click("Actions")
      lPage.Click("Create", pAfter:="data-controltype='ActionHierarchyEditor'")
      lPage.ClickRow("Group Action")
      lPage.Click("Save And Close", New Dictionary(Of String, String) From {{lPage.FindInput("New Group Action"), "Steps"}}, "New Group Action")
      lPage.Click("Create Child Action")
      lPage.ClickRow("Stop Task Execution Action")
      ' The rows: the group, its action, the group's end.
      Dim lRows = ActionRows(lPage.Html)
      Dim lGroup = lRows(0), lAction = lRows(1)
      ' The group dropped after its own action stays; the action dropped before the group leaves it.
      lPage.Drop("ActionDroppedAfter", lAction, lGroup)
      lPage.Drop("ActionDroppedBefore", lGroup, lAction)
      Assert.Equal({lAction, lGroup, lGroup}, ActionRows(lPage.Html))
    End Using
  End Sub

  ''' <summary>The action ids of the first three rows of the newest content of the action editor.</summary>
  Private Shared Function ActionRows(pHtml As String) As String()
    Return Regex.Matches(pHtml, "data-actionhierarchyeditor_actionid=""([0-9a-f-]{36})""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).Take(3).ToArray()
  End Function

  <Fact>
  Public Sub WrongCredentialsAndUnknownSessionsAreRefused()
    Using lServer As New PagesServer
      Dim lRequest = DirectCast(WebRequest.Create("http://localhost:14999/Management/"), HttpWebRequest)
      lRequest.Credentials = New NetworkCredential("admin", "wrong")
      Dim lException = Assert.Throws(Of WebException)(Sub() lRequest.GetResponse().Dispose())
      Assert.Equal(HttpStatusCode.Unauthorized, DirectCast(lException.Response, HttpWebResponse).StatusCode)

      ' An event of a session the server does not know asks the page to reload (498).
      Using lClient As New WebClient
        lClient.Headers(HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("admin:" & lServer.AdministratorPassword))
        lClient.Headers("SessionId") = "unknown"
        lException = Assert.Throws(Of WebException)(Sub() lClient.UploadString("http://localhost:14999/Management/", "RequestType=HandleEvent"))
        Assert.Equal(498, CInt(DirectCast(lException.Response, HttpWebResponse).StatusCode))
      End Using
    End Using
  End Sub

End Class
