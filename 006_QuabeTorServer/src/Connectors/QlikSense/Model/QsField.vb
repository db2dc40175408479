' Wraps one engine field, known by its handle and name. It reads values through a list object
' created on first use, and changes the selection with Clear, Filter, Lock and Unlock. Each change
' sends its request and then registers a matching reconnect action with the app, passing the same
' request and the field name. As a result, the app's reconnect action manager receives every
' selection change this field has sent.
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
  Friend Class QsField
    Inherits QsEngineObject

#Region "Instance Variables"

    Private m_Properties As QsFieldProperties = Nothing
    Private m_ListObject As QsListObject = Nothing

#End Region

#Region "Instance Properties"

    Private _Name As String = String.Empty
    Friend ReadOnly Property Name As String
      Get
        Return _Name
      End Get
    End Property

    ''' <summary>
    ''' Created on first read and reused afterwards; the field passes itself so the properties
    ''' object belongs to this field.
    ''' </summary>
    Friend ReadOnly Property Properties As QsFieldProperties
      Get
        If Me.m_Properties Is Nothing Then
          Me.m_Properties = New QsFieldProperties(Me)
        End If
        Return Me.m_Properties
      End Get
    End Property

    ''' <summary>
    ''' A session object built from a list definition for this field's name. It is created on the
    ''' first read and then cached, so later reads make no creation call.
    ''' </summary>
    Private ReadOnly Property ListObject As QsListObject
      Get
        If Me.m_ListObject Is Nothing Then
          Me.m_ListObject = Me.App.CreateSessionObject(Of QsListObject)(QsListObject.BuildDefinition(Me.Name))
        End If
        Return Me.m_ListObject
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(ByVal pApp As QsApp,
                   ByVal pHandle As Integer,
                   ByVal pInstantiationRequest As JsonRpcRequest,
                   ByVal pInstantiationResponse As JsonRpcResponse,
                   ByVal pName As String)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)

      _Name = pName

    End Sub

#End Region

#Region "Instance Methods"

    Friend Function GetValues(pSelector As DatasourceFieldValueSelector) As IEnumerable(Of QsFieldValue)

      Dim tValues As New List(Of QsFieldValue)
      ' Null cells are skipped, so the result can be shorter than the list object's data; each
      ' kept cell becomes a dual of its number and text.
      For Each tCell As QsNxCell In Me.ListObject.GetData(pSelector)
        If tCell.IsNull Then Continue For
        tValues.Add(New QsFieldValue(New QsDual(tCell.Number, tCell.Text)))
      Next tCell

      ' Returned read-only so callers cannot add or remove values.
      Return New List(Of QsFieldValue)(tValues).AsReadOnly

    End Function

    Friend Sub Clear()

      Dim tClearRequest As JsonRpcRequest = Nothing

      tClearRequest = New JsonRpcRequest(Me.Handle,
                                         "Clear")

      ' The request is sent before the action is registered, so an exception from SendRpcRequest
      ' skips the registration and no action is recorded for a request that failed.
      Me.SendRpcRequest(tClearRequest)

      Me.App.RpcReconnectActionManager.RegisterAction(New Rpc.ClearFieldRpcReconnectAction(tClearRequest, Me.Name))

    End Sub

    Friend Sub Filter(pMatch As String)

      Dim tFilterRequest As JsonRpcRequest = Nothing

      ' Sends ToggleSelect with the match text and qSoftLock False, and registers the same
      ' reconnect action type as the overload that takes a value list.
      tFilterRequest = New JsonRpcRequest(Me.Handle,
                                          "ToggleSelect",
                                          New JsonRpcParameter("qMatch", pMatch),
                                          New JsonRpcParameter("qSoftLock", False))

      Me.SendRpcRequest(tFilterRequest)

      Me.App.RpcReconnectActionManager.RegisterAction(New Rpc.FilterFieldRpcReconnectAction(tFilterRequest, Me.Name))

    End Sub

    Friend Sub Filter(ByVal pValues As QsDual())

      Dim tFilterRequest As JsonRpcRequest = Nothing

      Dim tValues As New Json.JsonArray
      ' Each dual becomes one JSON object through QsFieldValue.ToJsonObject; an empty input sends
      ' an empty qFieldValues array.
      For Each tValue As QsDual In pValues
        tValues.AsArray.Add(New QsFieldValue(tValue).ToJsonObject)
      Next tValue

      tFilterRequest = New JsonRpcRequest(Me.Handle,
                                          "SelectValues",
                                          New JsonRpcParameter("qFieldValues", tValues),
                                          New JsonRpcParameter("qSoftLock", False))

      Me.SendRpcRequest(tFilterRequest)

      Me.App.RpcReconnectActionManager.RegisterAction(New Rpc.FilterFieldRpcReconnectAction(tFilterRequest, Me.Name))

    End Sub

    Friend Sub Lock()

      Dim tLockRequest As JsonRpcRequest = Nothing

      ' Lock and Unlock send no parameters besides the handle, and each registers its own action
      ' type.
      tLockRequest = New JsonRpcRequest(Me.Handle, "Lock")

      Me.SendRpcRequest(tLockRequest)

      Me.App.RpcReconnectActionManager.RegisterAction(New Rpc.LockFieldRpcReconnectAction(tLockRequest, Me.Name))

    End Sub

    Friend Sub Unlock()

      Dim tUnlockRequest As JsonRpcRequest = Nothing

      tUnlockRequest = New JsonRpcRequest(Me.Handle, "Unlock")

      Me.SendRpcRequest(tUnlockRequest)

      Me.App.RpcReconnectActionManager.RegisterAction(New Rpc.UnlockFieldRpcReconnectAction(tUnlockRequest, Me.Name))

    End Sub

#End Region

  End Class
End Namespace
