Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms
Imports QuabeTor.Api.Sandbox.Data
Imports QuabeTor.Api.Sandbox.Ui
Imports QuabeTor.Interop
Imports Xunit

''' <summary>
''' Drives the sandbox's form as a user does. The server's part is played by a local listener
''' that records each request and answers with a given JSON body.
''' </summary>
Public Class MainFormTests
    Implements IDisposable

    Private ReadOnly PreviousDirectory As String = Environment.CurrentDirectory
    Private ReadOnly WorkDirectory As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        ' settings.cfg is read and written in the current directory.
        Directory.CreateDirectory(Me.WorkDirectory)
        Environment.CurrentDirectory = Me.WorkDirectory
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = Me.PreviousDirectory
        Directory.Delete(Me.WorkDirectory, True)
    End Sub

    <Fact>
    Public Sub SendRequest_BuildsTheRequestFromTheMethodAndListsThePrettyAnswer()
        ' The server's answer comes on one line, so the result box shows it pretty-printed.
        Using server As New AnswerServer(Newtonsoft.Json.Linq.JToken.Parse(New GuidStructure(Guid.NewGuid()).Serialize()).ToString(Newtonsoft.Json.Formatting.None))
            Using form As New MainForm()
                form.Show()
                form.CreateRequestGrp_ServiceUrlFld.Text = server.Url
                form.CreateRequestGrp_AccessKeyFld.Text = "key 1"
                SelectMethod(form, "GetAlerts")
                form.CreateRequestGrp_ParameterName1Fld.Text = "NamePattern"
                form.CreateRequestGrp_ParameterValue1Fld.Text = "a b"
                form.CreateRequestGrp_ParameterName3Fld.Text = "WorkspaceId"
                form.CreateRequestGrp_ParameterValue3Fld.Text = "w"

                form.CreateRequestGrp_SendRequestBtn.PerformClick()

                Assert.Equal("GET", server.HttpMethod)
                Assert.Equal("key 1", server.AccessKey)
                Assert.StartsWith("/?Method=GetAlerts&", server.RawUrl)
                Assert.Contains("&NamePattern=a+b", server.RawUrl)
                Assert.Contains("&WorkspaceId=w", server.RawUrl)

                Dim item As ListViewItem = form.RequestHistoryGrp_RequestsLvw.Items.Cast(Of ListViewItem).Single()
                Assert.Equal("GetAlerts", item.SubItems(1).Text)
                Assert.Equal("Image.016.Success", item.ImageKey)
                Assert.Equal(server.Url & server.RawUrl, form.RequestHistoryGrp_UrlFld.Text)
                Assert.Contains(vbLf, form.RequestHistoryGrp_ResultFld.Text)
                Assert.Equal(server.Answer, String.Concat(form.RequestHistoryGrp_ResultFld.Text.Where(Function(c) Not Char.IsWhiteSpace(c))))
                Assert.False(form.RequestHistoryGrp_POSTDataFld.Visible)
            End Using
        End Using

        ' The next start shows the URL and key of the last request.
        Using form As New MainForm()
            form.Show()
            Assert.Equal("key 1", form.CreateRequestGrp_AccessKeyFld.Text)
            Assert.StartsWith("http://localhost:", form.CreateRequestGrp_ServiceUrlFld.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SendRequest_ServerExceptionIsListedAsErrorWithItsPostData()
        Using server As New AnswerServer(New ExceptionStructure("System.Exception", "No such entity.", String.Empty).Serialize())
            Using form As New MainForm()
                form.Show()
                form.CreateRequestGrp_ServiceUrlFld.Text = server.Url
                SelectMethod(form, "Persist")
                form.CreateRequestGrp_POSTDataFld.Text = "{""a"":1}"

                form.CreateRequestGrp_SendRequestBtn.PerformClick()

                Assert.Equal("POST", server.HttpMethod)
                Assert.Equal("{""a"":1}", server.Body)
                Dim item As ListViewItem = form.RequestHistoryGrp_RequestsLvw.Items.Cast(Of ListViewItem).Single()
                Assert.Equal("Image.016.Error", item.ImageKey)
                Assert.True(form.RequestHistoryGrp_POSTDataFld.Visible)
                Assert.Equal("{""a"":1}", form.RequestHistoryGrp_POSTDataFld.Text)
                Assert.Contains("No such entity.", form.RequestHistoryGrp_ResultFld.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ChangingTheMethod_OffersItsParametersAndClearsNamesItLacks()
        Using form As New MainForm()
            form.Show()
            SelectMethod(form, "GetAlerts")
            form.CreateRequestGrp_ParameterName1Fld.Text = "NamePattern"
            form.CreateRequestGrp_ParameterName2Fld.Text = "UserId"

            SelectMethod(form, "GetWorkspaces")

            Assert.Equal("Gets workspaces.", form.CreateRequestGrp_DescriptionLbl.Text)
            Assert.Equal({"NamePattern"}, form.CreateRequestGrp_ParameterName2Fld.Items.Cast(Of String))
            Assert.Equal("NamePattern", form.CreateRequestGrp_ParameterName1Fld.Text)
            Assert.Equal(String.Empty, form.CreateRequestGrp_ParameterName2Fld.Text)
        End Using
    End Sub

    Private Shared Sub SelectMethod(pForm As MainForm, pName As String)
        pForm.CreateRequestGrp_MethodFld.SelectedItem = pForm.CreateRequestGrp_MethodFld.Items.Cast(Of ApiMethodInformation).Single(Function(m) m.Name = pName)
    End Sub

    ''' <summary>
    ''' Answers every request on a free localhost port with one JSON body and keeps the last
    ''' request's details.
    ''' </summary>
    Private Class AnswerServer
        Implements IDisposable

        Private ReadOnly Listener As New HttpListener()

        Friend ReadOnly Property Url As String
        Friend ReadOnly Property Answer As String
        Friend Property HttpMethod As String
        Friend Property RawUrl As String
        Friend Property AccessKey As String
        Friend Property Body As String

        Friend Sub New(pAnswer As String)
            Dim portListener As New TcpListener(IPAddress.Loopback, 0)
            portListener.Start()
            Me.Url = "http://localhost:" & DirectCast(portListener.LocalEndpoint, IPEndPoint).Port
            portListener.Stop()
            Me.Answer = pAnswer
            Me.Listener.Prefixes.Add(Me.Url & "/")
            Me.Listener.Start()
            Me.Listener.BeginGetContext(AddressOf Me.Respond, Nothing)
        End Sub

        Private Sub Respond(pResult As IAsyncResult)
            Dim context As HttpListenerContext = Nothing
            Try
                context = Me.Listener.EndGetContext(pResult)
            Catch ex As Exception
                Exit Sub
            End Try
            Me.HttpMethod = context.Request.HttpMethod
            Me.RawUrl = context.Request.RawUrl
            Me.AccessKey = context.Request.Headers("QuabeTorAccessKey")
            Using reader As New StreamReader(context.Request.InputStream)
                Me.Body = reader.ReadToEnd()
            End Using
            Dim answerBytes As Byte() = Encoding.UTF8.GetBytes(Me.Answer)
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(answerBytes, 0, answerBytes.Length)
            context.Response.Close()
            Me.Listener.BeginGetContext(AddressOf Me.Respond, Nothing)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Listener.Close()
        End Sub

    End Class

End Class
