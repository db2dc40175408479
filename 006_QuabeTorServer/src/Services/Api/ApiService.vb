' Maps API method names to ApiMethod classes found by reflection and dispatches each request to
' one of them. Initialize fills a name-to-type map from the executing assembly and, if present,
' the plugin assembly. It must run before GetResponse, since an empty map makes every method name
' fail the lookup. GetResponse reads the "Method" parameter and constructs the matching class with
' the request. It checks the HTTP verb, runs Execute and converts the result. Any failure becomes
' an exception structure in the response, and the current workspace is cleared on every path.
Imports QuabeTor.Server.Services.Api.Methods

Namespace Services.Api

    ''' <summary>
    ''' Service exposing the <strong>Mail &amp; Deploy</strong> API.
    ''' </summary>
    <Service("API Service", False, {Http.HttpAuthenticationMethod.AccessKey})>
    Friend Class ApiService
        Inherits Service

        '' ******************************************************************************************************************************
        '' FIELDS
        '' ******************************************************************************************************************************

        Private _AllowsCors As Boolean = True


        '' ******************************************************************************************************************************
        '' PROPERTIES
        '' ******************************************************************************************************************************

        '''<exclude/>
        Friend Overrides ReadOnly Property AllowsCors As Boolean
            Get
                Return _AllowsCors
            End Get
        End Property

        ''' <summary>
        ''' Map between API method names and object types.
        ''' </summary>
        Private ReadOnly Property MethodTypesByName As New Collections.ConcurrentDictionary(Of String, Type)


        '' ******************************************************************************************************************************
        '' FUNCTIONS
        '' ******************************************************************************************************************************

        ''' <exclude/>
        Friend Overrides Sub Initialize()
            ' Only these two assemblies are scanned, so an ApiMethod subclass in any other
            ' assembly never becomes callable.
            Dim lAssemblies As New List(Of System.Reflection.Assembly)

            ' Collect the executing assembly and the plugin assembly, if any.
            lAssemblies.Add(System.Reflection.Assembly.GetExecutingAssembly)
            If (Runtime.RuntimeContext.HasPluginAssembly) Then lAssemblies.Add(Runtime.RuntimeContext.PluginAssembly)

            ' Build method map.
            Using MethodTypesByName.CreateLock
                ' The map is filled under the lock returned by CreateLock, so no reader sees it
                ' half built.
                For Each lAssembly As System.Reflection.Assembly In lAssemblies
                    For Each lType As Type In lAssembly.GetTypes
                        ' IsAssignableFrom also matches ApiMethod itself and any intermediate base
                        ' class; the IsAbstract test keeps those out and leaves only classes that
                        ' can be instantiated.
                        If (Not lType.IsAbstract AndAlso GetType(Services.Api.ApiMethod).IsAssignableFrom(lType)) Then
                            ' The key is the plain class name without its namespace, and the
                            ' dictionary uses the default case-sensitive comparer. A request with
                            ' Method=Delete finds the Delete class, but Method=delete does not.
                            MethodTypesByName.Add(lType.Name, lType)
                        End If
                    Next
                Next
            End Using
        End Sub

        ''' <exclude/>
        Friend Overrides Function PerformAuthorization(pUser As Persistency.Entities.User) As Boolean
            ' Relies on the ordering of the UserType values: ApiUser and every type ranked above
            ' it pass, and every type ranked below it is refused.
            Return (pUser.Type >= Security.UserType.ApiUser)
        End Function

        ''' <exclude/>
        Friend Overrides Function GetResponse(pRequest As Http.HttpRequest) As Http.HttpResponse
            Dim lApiMethod As ApiMethod = Nothing

            Try
                ' Check parameter.
                If (Not pRequest.Parameters.ContainsKey("Method")) Then Throw New Exception("The request is missing the parameter 'Method'.")
                ' The second check turns an unknown name into a readable message before Activator
                ' is called with a missing type.
                If (Not MethodTypesByName.ContainsKey(pRequest.Parameters("Method"))) Then Throw New Exception($"The method '{pRequest.Parameters("Method")}' does not exist.")

                ' Get method object.
                lApiMethod = Activator.CreateInstance(MethodTypesByName(pRequest.Parameters("Method")), System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance, Nothing, {pRequest}, Nothing)
                ' The verb is checked only after construction, so the constructor of the chosen
                ' class runs even for a request with the wrong HTTP method.
                If (pRequest.Method <> lApiMethod.RequiredHttpRequestMethod) Then Throw New Exception($"The API method '{pRequest.Parameters("Method")}' requires HTTP method '{lApiMethod.RequiredHttpRequestMethod}'.")

                ' Return response.
                Return Http.HttpResponse.FromInteropObject(lApiMethod.Execute)

            Catch ex As Exception
                ' Catches missing or unknown methods, wrong verbs, bad GUIDs and failures inside
                ' Execute. Exceptions thrown by a constructor reach here wrapped in a
                ' TargetInvocationException from Activator.
                Return Http.HttpResponse.FromInteropObject(New QuabeTor.Interop.ExceptionStructure(ex))
            Finally
                ' Clear current workspace.
                Persistency.Entities.Workspace.Current = Nothing
            End Try
        End Function

    End Class
End Namespace
