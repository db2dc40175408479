' Sends each designer request to the server over HTTP and turns the reply into interop structures
' or exceptions. Each Friend method names a request type, adds an optional structure to post and
' query parameters, passes them to GetServerResponse, and casts the result to the type it expects.
' GetServerResponse builds the URL from the root URL and sends the service token header. It
' retries failed attempts, deserializes the body through InteropContext, and converts server-side
' error structures into ServerException or ServerNotificationException. Every method except
' HasValidLicense adds the current WorkspaceId. Persist, Delete and CreatePreviewCreationDuty hold
' the DataContext lock for the whole round trip.
Imports System.Net
Imports System.Net.Http.Headers
Imports System.Threading
Imports QuabeTor.Designer.Logging
Imports QuabeTor.Designer.Ui
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Data
Imports System.Net.Http
Imports System.Threading.Tasks

Namespace Connectors

    Friend Class ServerConnector

#Region "Public types"

        ''' <summary>
        ''' A name/value pair for the query string. Both parts go into the URL exactly as given,
        ''' with no escaping.
        ''' </summary>
        Friend Class RequestParameter
            Friend Sub New(pName As String, pValue As String)
                Me.Name = pName
                Me.Value = pValue
            End Sub

            Friend Property Name As String = String.Empty
            Friend Property Value As String = String.Empty
        End Class

#End Region

#Region "Private fields"

        ''' <summary>
        ''' The root URL from the constructor. Each request appends "/?RequestType=" and the
        ''' parameters to it.
        ''' </summary>
        Private _RequestUrl As String = String.Empty
        Private ReadOnly Property RequestUrl As String
            Get
                Return _RequestUrl
            End Get
        End Property

        ''' <summary>
        ''' Sent in the QuabeTorServiceToken header of every request.
        ''' </summary>
        Private _ServiceToken As String = String.Empty
        Private ReadOnly Property ServiceToken As String
            Get
                Return _ServiceToken
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(pRootUrl As String, pServiceToken As String)

            _RequestUrl = pRootUrl
            _ServiceToken = pServiceToken

        End Sub

#End Region

#Region "Private methods"

        ''' <summary>
        ''' Overload for requests without a body, so the post carries an empty string.
        ''' </summary>
        Private Function GetServerResponse(pRequestType As String, ParamArray pParameters As RequestParameter()) As Object

            Return GetServerResponse(pRequestType, Nothing, pParameters)

        End Function

        ''' <summary>
        ''' Returns the deserialized reply object, or throws when the server answers with an error
        ''' structure. Parameters are joined first: for example, Id=abc and WorkspaceId=w1 with type
        ''' GetReport give "{root}/?RequestType=GetReport&amp;Id=abc&amp;WorkspaceId=w1".
        ''' </summary>
        Private Function GetServerResponse(pRequestType As String, pPostObject As IInteropObject, ParamArray pParameters As RequestParameter()) As Object
            Dim lRequestParameters As String = String.Empty
            For Each lParameter In pParameters
                lRequestParameters &= "&" & lParameter.Name & "=" & lParameter.Value
            Next

            Dim lHttpClientHandler As HttpClientHandler = Nothing
            Dim lResponseContent = String.Empty
            Dim lRequestUrl = String.Empty
            ' Nothing leaves the counter at 0. It counts failed attempts across passes of the
            ' loop.
            Dim lFailCounter As Integer = Nothing
            Dim lResponseObject As Object = Nothing

            ' Each pass is one attempt. Success leaves through Exit Do, and any exception reaches
            ' Continue Do and tries again.
            Do

                Try

                    ' A new handler is created for each attempt, because disposing the HttpClient
                    ' at the end of its Using also disposes the handler it was given.
                    lHttpClientHandler = New HttpClientHandler
                    lHttpClientHandler.UseDefaultCredentials = False

                    lRequestUrl = String.Format("{0}/?RequestType={1}{2}", RequestUrl, pRequestType, lRequestParameters)
                    Logger.WriteToLog(String.Format("{0} POST '{1}'", "GetServerResponse", lRequestUrl))

                    Using lHttpClient = New HttpClient(lHttpClientHandler)

                        lHttpClient.Timeout = TimeSpan.FromMinutes(30)
                        lHttpClient.DefaultRequestHeaders.Add("QuabeTorServiceToken", ServiceToken)

                        Dim lResponseTask As Task(Of HttpResponseMessage) = lHttpClient.PostAsync(lRequestUrl, New StringContent(If(pPostObject Is Nothing, String.Empty, pPostObject.Serialize())))
                        ' Blocks the calling thread until the reply arrives. A transport error or
                        ' timeout surfaces here as an AggregateException and is handled by the
                        ' Catch like any other failure.
                        lResponseTask.Wait()

                        With lResponseTask.Result

                            ' Any status other than 200, including other 2xx codes, counts as a
                            ' failed attempt.
                            If .StatusCode <> HttpStatusCode.OK Then Throw New Exception(String.Format("The server responded with HTTP code '{0}'.", .StatusCode.ToString()))

                            lResponseContent = .Content.ReadAsStringAsync().Result

                        End With

                    End Using

                Catch ex As Exception

                    lFailCounter += 1
                    ' The first two failures retry at once with no delay. Only the third is
                    ' logged, together with its exception.
                    If lFailCounter = 3 Then

                        Logger.WriteToLog(String.Format("{0} POST '{1}' failed", "GetServerResponse", lRequestUrl), ex)

                        ' On the main thread the failure becomes a warning notification followed
                        ' by application shutdown. On any other thread the exception is rethrown
                        ' to the caller.
                        If Thread.CurrentThread.ManagedThreadId = RuntimeContext.MainThreadId Then

                            DisplayServerConnectionExceptionNotification(ex)

                        Else

                            Throw

                        End If


                    End If

                    Continue Do

                End Try

                Exit Do

            Loop

            ' The server can report errors inside a 200 body, so the type of the payload decides
            ' the outcome below.
            lResponseObject = InteropContext.Deserialize(lResponseContent)

            ' An ExceptionStructure that carries a Notification becomes a
            ' ServerNotificationException with that notification, and one without becomes a
            ' ServerException. A bare LocalizedNotificationStructure also becomes a
            ' ServerNotificationException.
            If TypeOf lResponseObject Is ExceptionStructure Then

                Dim lExceptionStructure = DirectCast(lResponseObject, ExceptionStructure)

                If lExceptionStructure.Notification Is Nothing Then Throw New ServerException(DirectCast(lResponseObject, ExceptionStructure))

                Throw New ServerNotificationException(lExceptionStructure.Notification)

            ElseIf TypeOf lResponseObject Is LocalizedNotificationStructure Then

                Throw New ServerNotificationException(DirectCast(lResponseObject, LocalizedNotificationStructure))

            Else

                ' Returned uncast. Callers DirectCast it, so an unexpected type fails there with
                ' an InvalidCastException.
                Return lResponseObject

            End If

        End Function

#End Region

#Region "Friend methods"

        ''' <summary>
        ''' Shared, so it can be called without a connector instance. Builds a localized
        ''' connection-error warning with the exception's message and stack trace and shows it. It
        ''' then shuts down the main form, or ends the process with exit code 1 when no main form
        ''' exists.
        ''' </summary>
        Friend Shared Sub DisplayServerConnectionExceptionNotification(pException As Exception)

            Dim lNotificationStructure = New LocalizedNotificationStructure

            lNotificationStructure.Type = NotificationType.Warning
            lNotificationStructure.Title = RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.ConnectionError.Title@]")
            lNotificationStructure.Message = RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.ConnectionError.Text@]")
            lNotificationStructure.AdditionalInformation = pException.Message
            lNotificationStructure.StackTrace = ExceptionStructure.GetStackTrace(pException)

            'We need to force this as it may happen that the mainform is not set to shutdown (Example when startup connection failed.
            RuntimeContext.ForceSetApplicationStatusReady()

            NotificationForm.Show(lNotificationStructure)

            If RuntimeContext.MainForm IsNot Nothing Then
                RuntimeContext.MainForm.Shutdown()
            Else
                Environment.Exit(1)
            End If

        End Sub

        ''' <summary>
        ''' Holds the DataContext lock while the structure is serialized and sent. The GuidStructure
        ''' the server returns becomes the structure's new Version.
        ''' </summary>
        Friend Sub Persist(pStructure As RootEntityStructure)

            Using DataContext.CreateLock()

                Dim lGuidStructure = DirectCast(GetServerResponse("Persist", pStructure, New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), GuidStructure)
                pStructure.Version = lGuidStructure.Value
                lGuidStructure = Nothing

            End Using

        End Sub

        Friend Sub Delete(pStructure As RootEntityStructure)

            Using DataContext.CreateLock()

                GetServerResponse("Delete", pStructure, New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString()))

            End Using

        End Sub

        Friend Function GetReport(pId As Guid) As ReportStructure

            Return DirectCast(GetServerResponse("GetReport", New RequestParameter("Id", pId.ToString()), New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), ReportStructure)

        End Function

        ''' <summary>
        ''' Returns nothing. A failed validation appears only as an exception raised from the
        ''' server's error reply.
        ''' </summary>
        Friend Sub ValidateReport(pReport As ReportStructure)

            GetServerResponse("ValidateReport", pReport, New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString()))

        End Sub

        Friend Function GetConnections() As InteropStructureCollection(Of ConnectionStructure)

            Return DirectCast(GetServerResponse("GetConnections", New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), InteropStructureCollection(Of ConnectionStructure))

        End Function

        Friend Function GetDatasources() As InteropStructureCollection(Of DatasourceStructure)

            Return DirectCast(GetServerResponse("GetDatasources", New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), InteropStructureCollection(Of DatasourceStructure))

        End Function

        Friend Function GetDatasourceCaches() As InteropStructureCollection(Of DatasourceCacheStructure)

            Return DirectCast(GetServerResponse("GetDatasourceCaches", New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), InteropStructureCollection(Of DatasourceCacheStructure))

        End Function

        Friend Function GetDatasourceFieldValues(pDatasourceField As DatasourceFieldReferenceStructure) As InteropStructureCollection(Of InteropStructure)

            Return DirectCast(GetServerResponse("GetDatasourceFieldValues", pDatasourceField, New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), InteropStructureCollection(Of InteropStructure))

        End Function

        ''' <summary>
        ''' Wraps the id and field name in a DatasourceFieldReferenceStructure and posts it through
        ''' the overload above.
        ''' </summary>
        Friend Function GetDatasourceFieldValues(pDatasourceId As Guid, pFieldName As String) As InteropStructureCollection(Of InteropStructure)

            Return GetDatasourceFieldValues(New DatasourceFieldReferenceStructure(pDatasourceId, pFieldName))

        End Function

        Friend Function GetGlobalModules() As InteropStructureCollection(Of GlobalModuleStructure)

            Return DirectCast(GetServerResponse("GetGlobalModules", New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), InteropStructureCollection(Of GlobalModuleStructure))

        End Function

        Friend Function GetGlobalStyles() As InteropStructureCollection(Of GlobalStyleStructure)

            Return DirectCast(GetServerResponse("GetGlobalStyles", New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), InteropStructureCollection(Of GlobalStyleStructure))

        End Function

        Friend Function GetGlobalVariables() As InteropStructureCollection(Of GlobalVariableStructure)

            Return DirectCast(GetServerResponse("GetGlobalVariables", New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), InteropStructureCollection(Of GlobalVariableStructure))

        End Function

        Friend Function GetValueTables() As InteropStructureCollection(Of ValueTableStructure)

            Return DirectCast(GetServerResponse("GetValueTables", New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), InteropStructureCollection(Of ValueTableStructure))

        End Function

        ''' <summary>
        ''' Returns the id of the preview duty on the server, which is later passed to
        ''' GetPreviewCreationDutyStatus and AbortPreviewCreationDuty. The lock covers both the
        ''' cloning and the request.
        ''' </summary>
        Friend Function CreatePreviewCreationDuty(pFileType As FileType, pApplySingleTemplateName As Boolean, pSingleTemplateName As String) As Guid

            Dim lReportStructure As ReportStructure = Nothing

            Using DataContext.CreateLock()

                ' Works on a clone, so the template-name override below never changes
                ' DataContext.Report itself.
                lReportStructure = DirectCast(DataContext.Report.GetClone(), ReportStructure)

                If pApplySingleTemplateName Then

                    ' Wraps the name in double quotes to make a string literal expression: for
                    ' example, Main becomes the expression text "Main", quotes included.
                    lReportStructure.CastAs(Of TemplateBasedReportStructure).TemplateNames = New ExpressionStructure("""" & pSingleTemplateName & """")

                End If


                ' FileType is sent as its numeric byte value in invariant culture: for example, an
                ' enum value of 2 becomes FileType=2.
                Return DirectCast(GetServerResponse("CreatePreviewCreationDuty", lReportStructure, New RequestParameter("FileType", Convert.ToByte(pFileType).ToString(System.Globalization.CultureInfo.InvariantCulture)), New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), GuidStructure).Value

            End Using

        End Function

        Friend Function GetPreviewCreationDutyStatus(pId As Guid) As InteropStructure

            Dim lWorkspaceId = String.Empty

            ' Only the read of the workspace id happens under the lock. The request itself runs
            ' without holding it.
            Using DataContext.CreateLock()

                lWorkspaceId = RuntimeContext.WorkspaceId.ToString()

            End Using

            Return DirectCast(GetServerResponse("GetPreviewCreationDutyStatus", New RequestParameter("Id", pId.ToString()), New RequestParameter("WorkspaceId", lWorkspaceId)), InteropStructure)

        End Function

        Friend Sub AbortPreviewCreationDuty(pId As Guid)

            GetServerResponse("AbortPreviewCreationDuty", New RequestParameter("Id", pId.ToString()), New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString()))

        End Sub

        Friend Function GetUserThemeContent() As StringStructure

            Return DirectCast(GetServerResponse("GetUserThemeContent", New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), StringStructure)

        End Function

        ''' <summary>
        ''' The only request sent without a WorkspaceId parameter.
        ''' </summary>
        Friend Function HasValidLicense() As Boolean

            Return DirectCast(GetServerResponse("HasValidLicense"), BooleanStructure).Value

        End Function

        Friend Function PerformExpressionSyntaxValidation(pRequest As ExpressionSyntaxValidationRequest) As ExpressionSyntaxValidationResponse

            Return DirectCast(GetServerResponse("PerformExpressionSyntaxValidation", pRequest, New RequestParameter("WorkspaceId", RuntimeContext.WorkspaceId.ToString())), ExpressionSyntaxValidationResponse)

        End Function

#End Region

    End Class

End Namespace
