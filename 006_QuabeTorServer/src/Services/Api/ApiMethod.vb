' Provides the shared base for server API methods. Each instance wraps one HTTP request, and the
' request's parameter dictionary is the only state its subclasses work from. A subclass declares
' the HTTP verb it needs and implements Execute to return an interop result. Before reading
' parameters it can call ValidateParameters. When building entity queries it can call the filter
' helpers, which turn optional ID parameters into equality conditions added to a list the caller
' passes in.
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Runtime

Namespace Services.Api
	''' <summary>
	''' The base class for API methods.
	''' </summary>
	Friend MustInherit Class ApiMethod

		''' <summary>
		''' Enumerates the supported validation types for parameters.
		''' </summary>
		Protected Enum ParameterValidationType As Byte
			''' <summary>
			''' Every listed parameter must be present, and the check throws at the first missing
			''' name.
			''' </summary>
			All
			''' <summary>
			''' One present parameter is enough; validation throws only when none is present, and
			''' the message names all of them.
			''' </summary>
			AtLeastOne
		End Enum

#Region "Properties"
        '''<summary>Indicates the HTTP method to be used for a request to execute this API method, e.g. "GET" or "POST".</summary>
        Friend MustOverride ReadOnly Property RequiredHttpRequestMethod As String

        '''<summary>The request that was mapped to the API method.</summary>
        Private _Request As HTTP.HttpRequest = Nothing
		''' <summary>The request that was mapped to the API method.</summary>
		Protected ReadOnly Property Request() As HttpRequest
			Get
				Return Me._Request
			End Get
		End Property
#End Region

#Region "Creation"
        ''' <summary>
        ''' The request is kept for the object's whole life and is read through Request by Execute
        ''' and by the helpers below.
        ''' </summary>
        Friend Sub New(ByVal pRequest As HttpRequest)
            Me._Request = pRequest
        End Sub
#End Region

#Region "Execution"
        ''' <summary>
        ''' Runs the method against the stored request and returns the structure sent back to the
        ''' client; failures are raised as exceptions.
        ''' </summary>
        Friend MustOverride Function Execute() As QuabeTor.Interop.IInteropObject
#End Region

#Region "Validation"
        ''' <summary>
        ''' With an empty name list, All passes, while AtLeastOne throws with an empty list in its
        ''' message.
        ''' </summary>
        Protected Sub ValidateParameters(ByVal pType As ParameterValidationType, ByVal ParamArray pParameterNames() As String)
            Dim missingParameters As New List(Of String)
            Select Case pType
                Case ParameterValidationType.All
                    For Each parameterName As String In pParameterNames
                        If Me.Request.Parameters.ContainsKey(parameterName) = False Then Throw New Exception(String.Format("The API method '{0}' requires the parameter '{1}' to be supplied.", Me.GetType.Name, parameterName))
                    Next parameterName
                Case ParameterValidationType.AtLeastOne
                    For Each parameterName As String In pParameterNames
                        If Me.Request.Parameters.ContainsKey(parameterName) Then Exit Sub
                        ' Names are quoted as they are collected, so if both UserId and
                        ' WorkspaceId are missing the message reads 'UserId', 'WorkspaceId'.
                        missingParameters.Add(String.Format("'{0}'", parameterName))
                    Next parameterName
                    Throw New Exception(String.Format("The API method '{0}' requires at least one of the parameters {1} to be supplied.", Me.GetType.Name, String.Join(", ", missingParameters)))
            End Select
        End Sub

        ''' <summary>
        ''' Adds nothing when UserId is absent, so the filter is optional. When UserId is present it
        ''' must parse as a Guid, or New Guid throws, and it must name an existing user.
        ''' </summary>
        Protected Sub AddUserFilterCondition(ByVal pConditions As IList(Of Persistency.Querying.EntityQueryCondition), ByVal pPropertyName As String)
            Dim user As Persistency.Entities.User = Nothing
            If Me.Request.Parameters.ContainsKey("UserId") Then
                user = RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.User)(New Guid(Me.Request.Parameters("UserId")))
                If user Is Nothing Then Throw New Exception(String.Format("A user with ID '{0}' does not exist.", Me.Request.Parameters("UserId")))
                ' The condition compares the named property with the loaded user entity, not with
                ' the raw ID string.
                pConditions.Add(New Persistency.Querying.EntityPropertyQueryCondition(pPropertyName, Persistency.Querying.EntityPropertyQueryOperator.Equals, user))
            End If
        End Sub

        ''' <summary>
        ''' Follows the user filter's pattern, driven by the WorkspaceId parameter.
        ''' </summary>
        Protected Sub AddWorkspaceFilterCondition(ByVal pConditions As IList(Of Persistency.Querying.EntityQueryCondition), ByVal pPropertyName As String)
            Dim workspace As Persistency.Entities.Workspace = Nothing
            If Me.Request.Parameters.ContainsKey("WorkspaceId") Then
                workspace = RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.Workspace)(New Guid(Me.Request.Parameters("WorkspaceId")))
                If workspace Is Nothing Then Throw New Exception(String.Format("A workspace with ID '{0}' does not exist.", Me.Request.Parameters("WorkspaceId")))
                pConditions.Add(New Persistency.Querying.EntityPropertyQueryCondition(pPropertyName, Persistency.Querying.EntityPropertyQueryOperator.Equals, workspace))
            End If
        End Sub

        ''' <summary>
        ''' Follows the same pattern, driven by the DatasourceId parameter.
        ''' </summary>
        Protected Sub AddDatasourceFilterCondition(ByVal pConditions As IList(Of Persistency.Querying.EntityQueryCondition), ByVal pPropertyName As String)
            Dim datasource As Persistency.Entities.Datasource = Nothing
            If Me.Request.Parameters.ContainsKey("DatasourceId") Then
                datasource = RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.Datasource)(New Guid(Me.Request.Parameters("DatasourceId")))
                If datasource Is Nothing Then Throw New Exception(String.Format("A datasource with ID '{0}' does not exist.", Me.Request.Parameters("DatasourceId")))
                pConditions.Add(New Persistency.Querying.EntityPropertyQueryCondition(pPropertyName, Persistency.Querying.EntityPropertyQueryOperator.Equals, datasource))
            End If
        End Sub
#End Region
    End Class
End Namespace
