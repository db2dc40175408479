Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying

Namespace Services.Api.Methods

    ''' <summary>
    ''' Evaluates the given code through a connector of one datasource and returns the value as a
    ''' string or a number.
    ''' </summary>
    Friend Class EvaluateDatasourceExpression
        Inherits ApiMethod

        ''' <summary>
        ''' Represents the required HTTP request method.
        ''' </summary>
        Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String

        ''' <summary>
        ''' Creates a new API method instance.
        ''' </summary>
        ''' <param name="pRequest">The HTTP request.</param>
        Friend Sub New(pRequest As Http.HttpRequest)
            MyBase.New(pRequest)

            RequiredHttpRequestMethod = "GET"
        End Sub

        ''' <summary>
        ''' Executes the API method.
        ''' </summary>
        ''' <returns>Returns the execution result.</returns>
        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            Dim lResult As QuabeTor.Interop.IInteropObject
            Dim lValue As Object = Nothing

            '**************
            'Validate parameters
            '**************
            ValidateParameters(ApiMethod.ParameterValidationType.All, {"DatasourceId", "Code"})

            '**************
            'Query datasource(s)
            '**************
            Dim lDatasources As EntityList(Of Datasource) = Runtime.RuntimeContext.Repository.QueryEntities(Of Datasource)(New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, New Guid(Request.Parameters("DatasourceId")))) 'repository
            ' The query is by ID, so only an empty result is checked, and the first entry is used.
            If lDatasources.Count = 0 Then Throw New Exception("A datasource with ID '" & Request.Parameters("DatasourceId") & "' does not exist.")

            '**************
            'Evaluate code
            '**************
            lValue = lDatasources.First.CreateConnector(Nothing).EvaluateExpression(Request.Parameters("Code"))

            'Convert result
            If TypeOf lValue Is String Then
                'String
                lResult = New QuabeTor.Interop.StringStructure(lValue.ToString)
            Else
                'Number
                lResult = New QuabeTor.Interop.DoubleStructure(Convert.ToDouble(lValue))
            End If

            Return lResult
        End Function

    End Class

End Namespace
