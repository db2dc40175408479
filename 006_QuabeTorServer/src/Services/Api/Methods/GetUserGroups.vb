' Lists user groups over GET, optionally narrowed by a regular expression on the group name.
' Execute adds a name condition only when NamePattern is supplied and queries the repository once.
' Each group is converted to an interop structure, and unlike the task listings no workspace
' condition is added.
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
    ''' Represents the "GetUserGroups" API method. This method is used to query user groups.
    ''' </summary>
    Friend Class GetUserGroups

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

            ' The request is kept by the base class, and Execute checks it for NamePattern.
            MyBase.New(pRequest)

        End Sub

#End Region

        '*************************************************************************************************************************
        '* API Method members
        '*************************************************************************************************************************

#Region "API Method members"

        ''' <see cref="ApiMethod.Execute" />
        Friend Overrides Function Execute() As IInteropObject

            ' The list stays empty unless NamePattern is supplied.
            Dim Conditions As New List(Of EntityQueryCondition)
            Dim UserGroups As New InteropStructureCollection(Of UserGroupStructure)

            ' NamePattern is optional, so this checks for it instead of requiring it through
            ' ValidateParameters.
            If (Request.Parameters.ContainsKey("NamePattern")) Then

                ' The pattern is matched as a regular expression, for example "^Admin" keeps
                ' groups whose names start with Admin.
                Conditions.Add(New EntityPropertyQueryCondition(NameOf(UserGroup.Name), EntityPropertyQueryOperator.MatchRegularExpressionPattern, Request.Parameters("NamePattern")))

            End If

            ' Without a pattern the condition array passed here is empty.
            For Each UserGroup In RuntimeContext.Repository.QueryEntities(Of UserGroup)(Conditions.ToArray())

                UserGroups.Add(InteropConverter.ConvertToInteropStructure(UserGroup))

            Next

            ' No matching groups give an empty collection rather than an error.
            Return UserGroups

        End Function

#End Region

    End Class

End Namespace
