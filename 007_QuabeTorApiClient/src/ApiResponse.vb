Imports QuabeTor.Interop

''' <summary>
''' Represents a response from an API request.
''' </summary>
Public Class ApiResponse

#Region "Properties"

	''' <summary>
	''' The full request URL used to send the request.
	''' </summary>
	Public ReadOnly Property RequestUrl As String = String.Empty

	''' <summary>
	''' The name of the API method called.
	''' </summary>
	Public ReadOnly Property RequestApiMethod As String = String.Empty

	''' <summary>
	''' The HTTP method used to send the request.
	''' </summary>
	Public ReadOnly Property RequestHttpMethod As String = String.Empty

	''' <summary>
	''' The POST data included in the request (if any).
	''' </summary>
	Public ReadOnly Property RequestPOSTData As String = String.Empty

	''' <summary>
	''' The timestamp that the request started.
	''' </summary>
	Public ReadOnly Property RequestDateTimeUtc As Date = Date.MaxValue

	''' <summary>
	''' Success indicator.
	''' </summary>
	Public ReadOnly Property Success As Boolean = False

	''' <summary>
	''' The raw JSON data returned by the server.  This is mostly just for debugging, as the <see cref="Content"/> is typically used for actual response data.
	''' </summary>
	Public ReadOnly Property RawData As String = String.Empty

	''' <summary>
	''' The response object.  May be <see langword="Nothing"/> whether the request succeeds but no records are returned or the request fails;
	''' check <see cref="Success"/> and view the <see cref="Exception"/> if present.
	''' </summary>
	Public ReadOnly Property Content As IInteropObject = Nothing

	''' <summary>
	''' The exception data.  This should only be <see langword="Nothing"/> if the request was successful;
	''' otherwise, raise the <see cref="ApiException"/> object created with this response object.
	''' </summary>
	Public ReadOnly Property Exception As ExceptionStructure = Nothing

	''' <summary>
	''' The timestamp that the request ended.
	''' </summary>
	Public ReadOnly Property DateTimeUtc As Date = Date.MaxValue

#End Region

#Region "Constructors"

	''' <summary>
	''' Only code in this assembly can create a response. No argument is validated, and nothing
	''' checks that Success agrees with Exception.
	''' </summary>
	Friend Sub New(pSuccess As Boolean,
				   pRequestUrl As String,
				   pRequestApiMethod As String,
				   pRequestHttpMethod As String,
				   pRequestPOSTData As String,
				   pRequestDateTimeUtc As Date,
				   pRawData As String,
				   pContent As IInteropObject,
				   pException As ExceptionStructure,
				   pDateTimeUtc As Date)

		Me.Success = pSuccess
		Me.RequestUrl = pRequestUrl
		Me.RequestApiMethod = pRequestApiMethod
		Me.RequestHttpMethod = pRequestHttpMethod
		Me.RequestPOSTData = pRequestPOSTData
		' Both timestamps are always overwritten here, so the Date.MaxValue defaults never
		' survive construction.
		Me.RequestDateTimeUtc = pRequestDateTimeUtc
		Me.RawData = pRawData
		Me.Content = pContent
		Me.Exception = pException
		Me.DateTimeUtc = pDateTimeUtc
	End Sub

#End Region

#Region "Methods"

	''' <summary>
	''' Gets the content object with a specific modeled type.
	''' </summary>
	''' <typeparam name="T">The modeled type.</typeparam>
	''' <returns>The contenet object.</returns>
	Public Function GetContent(Of T As IInteropObject)() As T
		' This returns the default of T. Without the check, casting Nothing would fail when T
		' is a structure.
		If Me.Content Is Nothing Then
			Return Nothing
		Else
			' DirectCast does no conversion. It throws InvalidCastException when Content is
			' not actually a T.
			Return DirectCast(Me.Content, T)
		End If
	End Function

#End Region

End Class
