Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying

Namespace Services.Api.Methods

    ''' <summary>
    ''' Returns the expressions of one value table, matched by case-insensitive name within the
    ''' workspace filter. When a user is given by ID or match code, only the expressions the table
    ''' returns for that user are included.
    ''' </summary>
    Friend Class QueryValueTable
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
            Dim lUser As User = Nothing
            Dim lValueTable As Persistency.Entities.ValueTable = Nothing
            Dim lQueryConditions As New List(Of EntityQueryCondition)
            Dim lExpressions As QuabeTor.Interop.InteropStructureCollection(Of QuabeTor.Interop.ExpressionStructure) = New QuabeTor.Interop.InteropStructureCollection(Of QuabeTor.Interop.ExpressionStructure)

            '**************
            'Validate parameters
            '**************
            ValidateParameters(ApiMethod.ParameterValidationType.All, {"ValueTableName"})

            '**************
            'Add workspace filter condition
            '**************
            AddWorkspaceFilterCondition(lQueryConditions, "Workspace")

            '**************
            'Add value table query condition
            '**************
            lQueryConditions.Add(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.EqualsCaseInsensitive, Request.Parameters("ValueTableName")))

            '**************
            'Query the value table
            '**************
            Dim lValueTables As EntityList(Of Persistency.Entities.ValueTable) = Runtime.RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.ValueTable)(lQueryConditions.ToArray()) 'repository

            ' The name must identify exactly one table. Zero or several matches fail rather than
            ' picking one.
            If lValueTables.Count = 0 Then Throw New Exception("No value table matches the given criteria")
            If lValueTables.Count > 1 Then Throw New Exception("More than one value table match the given criteria.")

            'Get value table
            lValueTable = lValueTables.First()

            '**************
            'Get user, if requested
            '**************
            If Request.Parameters.ContainsKey("UserId") Then
                'Query the user
                lUser = Runtime.RuntimeContext.Repository.QueryEntity(Of User)(New Guid(Request.Parameters("UserId"))) 'repository

                'Check if the query has been successful
                If lUser Is Nothing Then Throw New Exception("A user with the given ID does not exist.")
            End If

            ' This lookup runs after the UserId lookup, so if both parameters are given, the match
            ' code user replaces the user found by ID. Both must exist. If several users share the
            ' match code, the first one returned is used.
            If Request.Parameters.ContainsKey("UserMatchCode") Then
                'Query the user
                lUser = (From User In Runtime.RuntimeContext.Repository.QueryEntities(Of User)(New EntityPropertyQueryCondition("MatchCode", EntityPropertyQueryOperator.EqualsCaseInsensitive, Request.Parameters("UserMatchCode"))) 'repository
                         Select User).FirstOrDefault

                'Check if the query has been successful
                If lUser Is Nothing Then Throw New Exception("A user with the given match code does not exist.")
            End If

            '**************
            'Convert expression structures
            '**************
            If lUser Is Nothing Then
                'No user given
                For Each lExpressionKVP In lValueTable.GetEntries()
                    ' Without a user, every entry of the table is returned. Only the entry values
                    ' are converted, and the keys are dropped.
                    lExpressions.Add(Interop.InteropConverter.ConvertToInteropStructure(lExpressionKVP.Value))
                Next
            Else
                'User given
                For Each lExpression In lValueTable.Query(lUser)
                    ' With a user, only the expressions returned by Query for that user are
                    ' converted.
                    lExpressions.Add(Interop.InteropConverter.ConvertToInteropStructure(lExpression))
                Next
            End If

            Return lExpressions
        End Function

    End Class

End Namespace
