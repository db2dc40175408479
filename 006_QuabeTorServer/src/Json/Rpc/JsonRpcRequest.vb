' Represents a JSON-RPC call made against a numeric handle. Requests created in code get a fresh
' id from CreateId. Requests parsed by FromJsonObject keep the id found in the JSON, so replies
' can be matched. Parameters are kept in order as name/value pairs and written out as a "params"
' object.
Namespace Json.Rpc
    Friend Class JsonRpcRequest
        Inherits JsonRpcMessage

#Region "Properties"

        ''' <summary>
        ''' Settable after construction, unlike Method and Parameters.
        ''' </summary>
        Friend Property Handle As Integer = Integer.MinValue
        Friend ReadOnly Property Method As String = String.Empty
        Friend ReadOnly Property Parameters As JsonRpcParameter() = Nothing

#End Region

#Region "Constructors"

        ''' <summary>
        ''' ParamArray lets callers pass no parameters; the array is then empty and serialises as an
        ''' empty "params" object.
        ''' </summary>
        Friend Sub New(pHandle As Integer, pMethod As String, ParamArray pParameters As JsonRpcParameter())
            MyClass.New(JsonRpcMessage.CreateId(), pHandle, pMethod, pParameters)
        End Sub

        Private Sub New(pId As Integer, pHandle As Integer, pMethod As String, ParamArray pParameters As JsonRpcParameter())
            MyBase.New(pId)
            Handle = pHandle
            _Method = pMethod
            _Parameters = pParameters
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' https://lib.qlik.com/Subjects/Qlik_Deployment_Framework/Content/Sense_QRSClient/DeployAPI/Use_DeployAPI_with_individual_apps.htm
        ''' </summary>
        Friend Shared Function FromJsonObject(pObject As JsonObject) As JsonRpcRequest
            Dim lParameters As New List(Of JsonRpcParameter)

            ' A missing "params" property is read as an empty object, which yields no parameters.
            ' Scalar values are unwrapped to their raw value, while objects and arrays stay as
            ' JSON nodes.
            For Each lParameterJsonProperty In pObject.GetObject("params", New JsonObject()).GetProperties()
                If TypeOf lParameterJsonProperty.Value Is JsonValue Then
                    lParameters.Add(New JsonRpcParameter(lParameterJsonProperty.Name, lParameterJsonProperty.Value.AsValue().Value))
                Else
                    lParameters.Add(New JsonRpcParameter(lParameterJsonProperty.Name, lParameterJsonProperty.Value))
                End If
            Next

            ' A missing id or handle becomes 0, and a missing method becomes an empty string.
            Return New JsonRpcRequest(pObject.GetInt32("id", 0), pObject.GetInt32("handle", 0), pObject.GetString("method", ""), lParameters.ToArray())
        End Function

        Protected Overrides Sub ToJsonObject(pObject As JsonObject)
            pObject("handle") = Handle
            pObject("method") = Method

            pObject("params") = New JsonObject
            For Each lParameter In Parameters
                pObject("params")(lParameter.Name) = JsonNode.FromValue(lParameter.Value)
            Next
        End Sub

        ''' <summary>
        ''' Matches the first parameter whose name is exactly equal, case-sensitive.
        ''' </summary>
        Friend Function TryGetParameter(pName As String, ByRef pParameter As JsonRpcParameter) As Boolean
            For Each lParameter In Parameters
                If lParameter.Name = pName Then
                    pParameter = lParameter
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' The default is returned only when the name is absent. A present value that cannot become
        ''' T makes Convert.ChangeType throw; a stored Decimal 3 read as Integer gives 3.
        ''' </summary>
        Friend Function GetParameterValue(Of T)(pName As String, pDefaultValue As T) As T
            Dim lParameter As JsonRpcParameter = Nothing

            If TryGetParameter(pName, lParameter) Then
                Return CType(Convert.ChangeType(lParameter.Value, GetType(T)), T)
            Else
                Return pDefaultValue
            End If
        End Function

#End Region

    End Class

End Namespace
