''' <summary>
''' Represents an API request to be sent to the server.
''' </summary>
Public Class ApiRequest

#Region "Properties"

	Public ReadOnly Property ApiMethod As String = String.Empty
	Public ReadOnly Property HttpMethod As String = String.Empty
	Public ReadOnly Property POSTData As String = String.Empty
	''' <summary>
	''' Only the reference is read-only. Callers fill the dictionary after construction, because
	''' the constructor never adds entries.
	''' </summary>
	Public ReadOnly Property QueryParameters As New Dictionary(Of String, String)

#End Region

#Region "Constructors"

	''' <summary>
	''' Arguments are stored as given, so Nothing replaces the String.Empty defaults.
	''' </summary>
	Public Sub New(pApiMethod As String,
				   pHttpMethod As String,
				   pPOSTData As String)

		Me.ApiMethod = pApiMethod
		Me.HttpMethod = pHttpMethod
		Me.POSTData = pPOSTData
	End Sub

#End Region

End Class
