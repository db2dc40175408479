' Mirrors the properties of one field held by its QsField: the constructor loads them from the
' engine with GetNxProperties, and assigning OneAndOnlyOne pushes them back with SetNxProperties.
' The IsCurrentlyUpading flag separates the two directions so that values loaded from the engine
' are not immediately written back. Each write is also registered with the app's reconnect action
' manager, together with the field name.
Imports QuabeTor.Server.Connectors.QlikSense
Imports QuabeTor.Server.Connectors.QlikSense.Rpc

Namespace Connectors.QlikSense.Model
Friend Class QsFieldProperties

#Region "Instantiation"

  Friend Sub New(ByVal pField As QsField)
    _Field = pField
    ReadProperties()
  End Sub

  Private Sub ReadProperties()
    ' Raising the flag makes the OneAndOnlyOne setter skip WriteProperties while loading; the
    ' Finally lowers it even when the request fails.
    Me.IsCurrentlyUpading = True
    Try
      Dim lResponse = Me.Field.App.SendRpcRequest(New Json.Rpc.JsonRpcRequest(Me.Field.Handle,
                                                                              "GetNxProperties"))
      Me.OneAndOnlyOne = lResponse.Result.GetBoolean("qProperties/qOneAndOnlyOne", False)
    Finally
      Me.IsCurrentlyUpading = False
    End Try
  End Sub

  Private Sub WriteProperties()
    Dim lFieldProperties As New Json.JsonObject
    lFieldProperties("qOneAndOnlyOne") = Me.OneAndOnlyOne
    Dim lRequest = New Json.Rpc.JsonRpcRequest(Me.Field.Handle, "SetNxProperties",
                                               New Json.Rpc.JsonRpcParameter("qProperties", lFieldProperties))
    Me.Field.App.SendRpcRequest(lRequest)
    Me.Field.App.RpcReconnectActionManager.RegisterAction(New SetFieldPropertiesRpcReconnectAction(lRequest, Me.Field.Name))
  End Sub

#End Region

#Region "Field"

  Private _Field As QsField = Nothing
  Friend ReadOnly Property Field As QsField
    Get
      Return _Field
    End Get
  End Property

#End Region

#Region "OneAndOnlyOne"

  Private m_OneAndOnlyOne As Boolean = False
  Friend Property OneAndOnlyOne As Boolean
    Get
      Return m_OneAndOnlyOne
    End Get
    Set(pValue As Boolean)
      m_OneAndOnlyOne = pValue
      ' Every assignment outside loading sends a request, even when the value is unchanged.
      If Not Me.IsCurrentlyUpading Then WriteProperties()
    End Set
  End Property

#End Region

#Region "IsCurrentlyUpading"

  Private _IsCurrentlyUpading As Boolean = False
  Private Property IsCurrentlyUpading As Boolean
    Get
      Return _IsCurrentlyUpading
    End Get
    Set(pValue As Boolean)
      _IsCurrentlyUpading = pValue
    End Set
  End Property

#End Region

End Class
End Namespace
