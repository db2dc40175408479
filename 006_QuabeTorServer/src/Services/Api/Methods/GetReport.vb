' Returns a single report by ID over GET. Execute requires the Id parameter, queries reports whose
' Id equals the parsed GUID, and converts the first one to an interop structure. If no report
' matches, it throws an exception that quotes the ID.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Runtime.RuntimeContext
Imports QuabeTor.Interop
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

    ''' <summary>
    ''' Represents the "GetReport" API method. This method is used to query a report.
    ''' </summary>
    Friend Class GetReport

        Inherits ApiMethod

        '*************************************************************************************************************************
        '* Main
        '*************************************************************************************************************************

#Region "Main"

        ''' <see cref="ApiMethod.RequiredHttpRequestMethod" />
        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        ''' <param name="pRequest">HTTP request.</param>
        Friend Sub New(pRequest As HttpRequest)

            ' The base class takes the request, and Execute reads its parameters from there.
            MyBase.New(pRequest)

        End Sub

#End Region

        '*************************************************************************************************************************
        '* API Method members
        '*************************************************************************************************************************

#Region "API Method members"

        ''' <see cref="ApiMethod.Execute" />
        Friend Overrides Function Execute() As IInteropObject

            ' Id is mandatory, and malformed text later fails in New Guid with a FormatException
            ' before any query runs.
            Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "Id")

            Dim Reports As EntityList(Of Report) = RuntimeContext.Repository.QueryEntities(Of Report) _
                (New EntityPropertyQueryCondition(NameOf(Report.Id), EntityPropertyQueryOperator.Equals, New Guid(Request.Parameters("Id"))))

            ' An unknown ID ends the call with an exception whose message repeats the ID exactly
            ' as it was sent.
            If (Reports.Count = 0) Then Throw New Exception($"A report with ID '{Request.Parameters("Id")}' does not exist.")

            ' After the count check the list is non-empty, so First returns a report.
            Return InteropConverter.ConvertToInteropStructure(Reports.First)

        End Function

#End Region

    End Class

End Namespace
