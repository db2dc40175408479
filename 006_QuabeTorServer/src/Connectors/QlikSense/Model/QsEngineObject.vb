' Base class for objects the engine addresses by an integer handle. It keeps the owning app, the
' handle, the request that created the object, and a type name read from the creation response.
' Requests go out through the app. AssignNewHandle swaps the handle and then calls Invalidate,
' which derived classes can override to drop state tied to the old handle.
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
  Friend MustInherit Class QsEngineObject
    Implements IQsEngineObject

#Region "Instance Variables"

    Private m_Handle As Integer = Integer.MinValue
    Private _App As QsApp = Nothing
    Private _Handle As Integer
    Private _TypeIdentifier As String = String.Empty
    Private _InstantiationRequest As JsonRpcRequest = Nothing

#End Region

#Region "Instance Properties"

    Friend ReadOnly Property Handle As Integer
      Get
        Return _Handle
      End Get
    End Property

    Friend ReadOnly Property TypeIdentifier As String Implements IQsEngineObject.TypeIdentifier
      Get
        Return _TypeIdentifier
      End Get
    End Property

    Friend ReadOnly Property InstantiationRequest As JsonRpcRequest
      Get
        Return _InstantiationRequest
      End Get
    End Property

    Friend ReadOnly Property App As QsApp
      Get
        Return _App
      End Get
    End Property

#End Region

#Region "Constructors"

    Protected Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As JsonRpcRequest, pInstantiationResponse As JsonRpcResponse)

      _App = pApp
      _Handle = pHandle
      _InstantiationRequest = pInstantiationRequest
      ' Prefers qReturn/qGenericType and falls back to qReturn/qType only when that value is
      ' empty.
      _TypeIdentifier = pInstantiationResponse.Result.GetString("qReturn/qGenericType")
      If Me.TypeIdentifier = String.Empty Then
        _TypeIdentifier = pInstantiationResponse.Result.GetString("qReturn/qType")
      End If

    End Sub

#End Region

#Region "Instance Methods (Non-Public)"

    Friend Overridable Sub Invalidate() Implements IQsEngineObject.Invalidate
    End Sub

    ''' <summary>
    ''' The handle is replaced before Invalidate runs, so an override already sees the new handle.
    ''' </summary>
    Friend Sub AssignNewHandle(pHandle As Integer) Implements IQsEngineObject.AssignNewHandle
      _Handle = pHandle
      Me.Invalidate()
    End Sub

#End Region

#Region "Instance Methods (Protected, non-shared)"

    ''' <summary>
    ''' Every request goes through the owning app, which the constructor stores first.
    ''' </summary>
    Protected Function SendRpcRequest(pRequest As JsonRpcRequest) As JsonRpcResponse

      Return Me.App.SendRpcRequest(pRequest)

    End Function

#End Region

  End Class
End Namespace
