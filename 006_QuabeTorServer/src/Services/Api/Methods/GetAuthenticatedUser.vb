' Returns the user bound to the current service request, converted to its interop structure; it
' takes no parameters and answers GET.
Imports QuabeTor.Interop
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

	''' <ignore />
	Friend Class GetAuthenticatedUser
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		Friend Overrides Function Execute() As IInteropObject
			Return InteropConverter.ConvertToInteropStructure(ServiceRequestContext.User)
		End Function

		Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String
			Get
				Return "GET"
			End Get
		End Property

	End Class

End Namespace
