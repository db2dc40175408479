Imports QuabeTor.Interop

''' <summary>
''' Represents an exception that occurs during an API call.
''' </summary>
Public Class ApiException
	Inherits Exception

#Region "Properties"

	''' <summary>
	''' The API response object containing exception information.
	''' </summary>
	Public ReadOnly Property Response As ApiResponse = Nothing

#End Region

#Region "Constructors"

	''' <summary>
	''' Creates a new instance of the <see cref="ApiException"/> class.
	''' </summary>
	''' <param name="pResponse">The API response object that indicates the failure condition.</param>
	Friend Sub New(pResponse As ApiResponse)
		' The message is always this fixed text. The failure details live only in Response, so
		' handlers must read that property.
		MyBase.New("An exception occurred when making an API call.")

		' The response is stored exactly as passed, with no check for Nothing.
		Me.Response = pResponse
	End Sub

#End Region

End Class
