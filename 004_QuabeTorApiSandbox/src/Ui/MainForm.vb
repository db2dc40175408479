' Runs a desktop sandbox for sending API requests and keeping a session history of the responses.
' On load it fills the method list and restores the service URL and access key from a settings
' file. Picking a method rebuilds the choices in every parameter-name box. Sending a request saves
' the settings, builds a request from the form fields, and adds the response to a shared in-memory
' list. The history view is then rebuilt from that list, and selecting an entry shows its details.
Imports System.IO
Imports QuabeTor.Api.Client
Imports QuabeTor.Api.Sandbox.Data
Imports QuabeTor.Api.Sandbox.Web

Namespace Ui
    Partial Friend Class MainForm
        Inherits Form

        ''' <summary>
        ''' Holds every response returned by PerformRequest in this session. It is only added to in
        ''' the send handler and is never saved to disk.
        ''' </summary>
        Private ReadOnly Responses As List(Of ApiResponse)

        Public Sub New()
            MyBase.New()

            ' Created before InitializeComponent, so the list exists before any control or handler
            ' is set up.
            Me.Responses = New List(Of ApiResponse)()

            '     This call is required by the designer.
            InitializeComponent()

            '     Add any initialization after the InitializeComponent() call.

        End Sub

        '    <summary>
        '    This method is invoked whenever the Responses list has to be reloaded into the ListView control
        '    for the request history.
        '    </summary>
        Private Sub ReloadResponses()
            Dim requestListViewItem As ListViewItem = Nothing
            Dim listViewItems As ListView.ListViewItemCollection = Me.RequestHistoryGrp_RequestsLvw.Items

            'Clear existing request history list
            listViewItems.Clear()

            'Add all current requests
            For Each response As ApiResponse In (From qResponse As ApiResponse In Me.Responses Order By qResponse.RequestDateTimeUtc Descending)
                ' Each item's Tag holds its response, which is how the selection handler finds the
                ' response to show.
                requestListViewItem = New ListViewItem()
                requestListViewItem.Tag = response

                requestListViewItem.SubItems.Add(response.RequestApiMethod)
                requestListViewItem.SubItems.Add(response.RequestUrl)
                ' Shows the time between sending and receiving, rounded to whole milliseconds with
                ' group separators. For example, 1234.6 ms is shown as "1,235 ms" under a culture
                ' that uses commas.
                requestListViewItem.SubItems.Add(response.DateTimeUtc.Subtract(response.RequestDateTimeUtc).TotalMilliseconds.ToString("#,##0") & " ms")

                If response.Success Then
                    requestListViewItem.ImageKey = "Image.016.Success"
                Else
                    requestListViewItem.ImageKey = "Image.016.Error"
                End If

                listViewItems.Add(requestListViewItem)
            Next response

            'Select first request history item
            If (listViewItems.Count > 0) Then
                ' The list is sorted newest first, so this selects the latest response. The
                ' resulting SelectedIndexChanged event fills the detail fields.
                Me.RequestHistoryGrp_RequestsLvw.Items(0).Selected = True
            End If

        End Sub

        '    <summary>
        '    Gets the parameter name ComboBoxes.
        '    </summary>
        Private Function GetParameterNameFields() As IEnumerable(Of ComboBox)
            ' Returns a new list on each call, in the order of CreateRequestGrp.Controls. The send
            ' handler pairs these boxes with the value boxes by position.
            Dim parameterFields As New List(Of ComboBox)()

            'Gather all parameter name ComboBoxes
            For Each parameterControl As Control In Me.CreateRequestGrp.Controls
                If ((TypeOf parameterControl Is ComboBox) AndAlso parameterControl.Name.StartsWith("CreateRequestGrp_ParameterName")) Then
                    parameterFields.Add(DirectCast(parameterControl, ComboBox))
                End If
            Next parameterControl

            Return parameterFields
        End Function

        '    <summary>
        '    Gets the parameter value TextBoxes.
        '    </summary>
        Private Function GetParameterValueFields() As IEnumerable(Of TextBox)
            Dim parameterFields As New List(Of TextBox)()

            'Gather all parameter value TextBoxes
            For Each parameterControl As Control In Me.CreateRequestGrp.Controls
                ' Matches on both type and name prefix, so other TextBoxes in the group, such as
                ' the URL or POST data fields, are left out.
                If ((TypeOf parameterControl Is TextBox) AndAlso parameterControl.Name.StartsWith("CreateRequestGrp_ParameterValue")) Then
                    parameterFields.Add(DirectCast(parameterControl, TextBox))
                End If
            Next parameterControl

            Return parameterFields
        End Function

        Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            Dim serviceConfig() As String = Nothing

            'Add methods to "Method" ComboBox
            With Me.CreateRequestGrp_MethodFld.Items

                'Clear existing items
                .Clear()

                'Add API methods
                For Each apiMethod As ApiMethodInformation In (From qMethod As ApiMethodInformation In ApiMethodInformation.GetMethods Order By qMethod.Name)
                    ' The ComboBox stores the ApiMethodInformation objects themselves, and later
                    ' code casts SelectedItem back to that type.
                    .Add(apiMethod)
                Next apiMethod

            End With

            'Select default method
            Me.CreateRequestGrp_MethodFld.SelectedIndex = 0

            'Load last service config
            If File.Exists("settings.cfg") Then
                ' The file holds the URL and the access key joined by one separator character, in
                ' the same format written by the send handler.
                serviceConfig = File.ReadAllText("settings.cfg").Split("☼"c)
                Me.CreateRequestGrp_ServiceUrlFld.Text = serviceConfig(0)
                Me.CreateRequestGrp_AccessKeyFld.Text = serviceConfig(1)
            End If

        End Sub

        Private Sub CreateRequestGrp_MethodFld_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CreateRequestGrp_MethodFld.SelectedIndexChanged
            Dim methodInfo As ApiMethodInformation = DirectCast(Me.CreateRequestGrp_MethodFld.SelectedItem, ApiMethodInformation)

            'Set description
            Me.CreateRequestGrp_DescriptionLbl.Text = methodInfo.Description

            'Clear all parameter name ComboBoxes
            For Each parameterComboBox As ComboBox In Me.GetParameterNameFields()
                ' All choices are cleared first so that parameters from the previously selected
                ' method do not remain.
                parameterComboBox.Items.Clear()
            Next parameterComboBox

            'Add all method parameters to the parameter name ComboBoxes
            For Each parameterName As String In (From qParameterName As String In methodInfo.Parameters
                                                 Order By qParameterName)

                For Each parameterComboBox As ComboBox In Me.GetParameterNameFields()
                    ' Every name box receives the same sorted list, so any box can hold any of the
                    ' method's parameters.
                    parameterComboBox.Items.Add(parameterName)
                Next parameterComboBox

            Next parameterName

            'Make sure all selected parameter names are valid for the selected method
            For Each parameterComboBox As ComboBox In Me.GetParameterNameFields()
                ' Text the user already entered is kept only if it is still a parameter of the new
                ' method. Blank boxes are left alone.
                If ((parameterComboBox.Text <> String.Empty) AndAlso (Not methodInfo.Parameters.Contains(parameterComboBox.Text))) Then
                    parameterComboBox.Text = String.Empty
                End If
            Next parameterComboBox

        End Sub

        Private Sub CreateRequestGrp_SendRequestBtn_Click(sender As Object, e As EventArgs) Handles CreateRequestGrp_SendRequestBtn.Click
            Dim connector As ApiConnector = Nothing
            Dim request As ApiRequest = Nothing
            Dim response As ApiResponse = Nothing
            Dim methodInformation As ApiMethodInformation = Nothing
            Dim parameterNameFields As IEnumerable(Of ComboBox) = Me.GetParameterNameFields()
            Dim parameterValueFields As IEnumerable(Of TextBox) = Me.GetParameterValueFields()

            'Store service settings
            File.WriteAllText("settings.cfg", Me.CreateRequestGrp_ServiceUrlFld.Text & "☼" & Me.CreateRequestGrp_AccessKeyFld.Text)

            'Prepare ApiConnector and ApiRequest
            methodInformation = DirectCast(Me.CreateRequestGrp_MethodFld.SelectedItem, ApiMethodInformation)

            connector = New ApiConnector(Me.CreateRequestGrp_ServiceUrlFld.Text, Me.CreateRequestGrp_AccessKeyFld.Text)
            request = New ApiRequest(methodInformation.Name, methodInformation.HttpRequestMethod, Me.CreateRequestGrp_POSTDataFld.Text)

            'Add query parameters to ApiRequest
            For i As Integer = 0 To parameterNameFields.Count - 1
                ' A row with an empty name is skipped, and its value is ignored.
                If (parameterNameFields(i).Text <> String.Empty) Then
                    request.QueryParameters.Add(parameterNameFields(i).Text, parameterValueFields(i).Text)
                End If
            Next i

            Try
                response = connector.PerformRequest(request)
            Catch ae As AggregateException
                MessageBox.Show(String.Format("{0} exception(s) occurred. First is: ", ae.InnerExceptions.Count) & ae.InnerExceptions(0).Message, "Exception!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            Catch ex As Exception
                MessageBox.Show("An exeption occurred: " & ex.Message, "Exception!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ' A failed request exits here, so nothing is added to the history.
                Exit Sub
            End Try

            'Add response to responses list
            Me.Responses.Add(response)

            'Reload responses list
            Me.ReloadResponses()

        End Sub

        Private Sub RequestHistoryGrp_RequestsLvw_SelectedIndexChanged(sender As Object, e As EventArgs) Handles RequestHistoryGrp_RequestsLvw.SelectedIndexChanged
            Dim selectedResponse As ApiResponse = Nothing

            ' The event also fires when the selection is cleared, for example during
            ' listViewItems.Clear, so the code only acts when an item is selected.
            If (Me.RequestHistoryGrp_RequestsLvw.SelectedItems.Count <> 0) Then
                selectedResponse = DirectCast(Me.RequestHistoryGrp_RequestsLvw.SelectedItems(0).Tag, ApiResponse)
                Me.RequestHistoryGrp_UrlFld.Text = selectedResponse.RequestUrl
                Me.RequestHistoryGrp_POSTDataFld.Text = selectedResponse.RequestPOSTData
                Me.RequestHistoryGrp_ResultFld.Text = JsonSupporter.PrettifyJsonCode(selectedResponse.RawData)

                ' With no POST data, the POST area is hidden and the result box spans 23 to 783.
                ' Otherwise the result box starts at 408 with width 375, which also ends at 783.
                ' The result label stays 3 pixels left of the box in both layouts.
                If (selectedResponse.RequestPOSTData = String.Empty) Then
                    Me.RequestHistoryGrp_POSTDataLbl.Visible = False
                    Me.RequestHistoryGrp_POSTDataFld.Visible = False
                    Me.RequestHistoryGrp_ResultLbl.Left = 20
                    With Me.RequestHistoryGrp_ResultFld
                        .Left = 23
                        .Width = 760
                    End With
                Else
                    Me.RequestHistoryGrp_POSTDataLbl.Visible = True
                    Me.RequestHistoryGrp_POSTDataFld.Visible = True
                    Me.RequestHistoryGrp_ResultLbl.Left = 405
                    With Me.RequestHistoryGrp_ResultFld
                        .Left = 408
                        .Width = 375
                    End With
                End If
            End If
        End Sub

    End Class
End Namespace
