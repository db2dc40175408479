Namespace Connectors.QlikSense.Model
    ''' <summary>
    ''' Base for engine objects. Each instance registers with its App when built and unregisters on
    ''' its first Dispose.
    ''' </summary>
    Friend MustInherit Class QsObject
        Implements IDisposable

#Region "Properties"

        ''' <summary>
        ''' The <see cref="QsApp"/> which contains the current object.
        ''' </summary>
        Friend ReadOnly Property App As QsApp = Nothing

        ''' <summary>
        ''' The object handle used to call methods and function in Qlik Sense.
        ''' </summary>
        Friend Property Handle As Integer
            Get
                Return Me.m_Handle
            End Get
            Private Set(value As Integer)
                Me.m_Handle = value
            End Set
        End Property
        ''' <summary>
        ''' Holds Integer.MinValue until the constructor assigns the engine handle.
        ''' </summary>
        Private m_Handle As Integer = Integer.MinValue

        ''' <summary>
        ''' The object type.
        ''' </summary>
        Friend ReadOnly Property Type As String = String.Empty

        ''' <summary>
        ''' Indicates the original instantiation message of the current object.
        ''' </summary>
        Private ReadOnly Property InstantiationMessage As Rpc.RpcMessage = Nothing

        ''' <summary>
        ''' Indiciates if the current <see cref="QsObject"/> was disposed.
        ''' </summary>
        Private Property IsDisposed As Boolean = False

#End Region

#Region "Contructors and terminators"

        Protected Sub New(ByVal pApp As QsApp, ByVal pHandle As Integer, ByVal pType As String, ByVal pInstantiationMessage As Rpc.RpcMessage)
            Me.App = pApp
            Me.Handle = pHandle
            Me.Type = pType
            Me.InstantiationMessage = pInstantiationMessage
            ' Registration happens here, so every instance is tracked, including ones built
            ' through FromJsonObject.
            Me.App.RegisterCreatedObject(Me)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' The message is returned ByRef so the caller can pass it to the constructor, where Reset
        ''' resends it.
        ''' </summary>
        Protected Shared Function CreateAsSessionObject(ByVal pApp As QsApp, ByVal pDefinition As Json.JsonObject, ByRef pInstantiationMessage As Rpc.RpcMessage) As Json.JsonObject
            pInstantiationMessage = New Rpc.RpcMessage(pApp.Handle, "CreateSessionObject", New Rpc.RpcParameter("qProp", pDefinition))
            Return pApp.Connection.Send(pInstantiationMessage)
        End Function
        Protected Shared Function ReadHandleFromJson(ByVal pObject As Json.JsonObject) As Integer
            ' A missing qHandle yields 0.
            ReadHandleFromJson = pObject.GetInt32("qHandle", 0)
        End Function
        ''' <summary>
        ''' Resends the original instantiation message and takes the handle from qReturn/qHandle, or
        ''' 0 if absent. Invalidate runs after the swap so cached data is refetched from the new
        ''' handle.
        ''' </summary>
        Friend Overridable Function Reset() As Integer

            'Re-instantiate
            Me.Handle = Me.App.Connection.Send(Me.InstantiationMessage).GetInt32("qReturn/qHandle", 0)

            'Invalidate data held in this instance
            Me.Invalidate()

            'Return the new handle
            Return Me.Handle

        End Function
        ''' <summary>
        ''' Does nothing here; subclasses drop their cached data.
        ''' </summary>
        Friend Overridable Sub Invalidate()
        End Sub
        ''' <summary>
        ''' Sends the patches, then invalidates, then records the message with the App. An empty
        ''' call still sends an empty qPatches array.
        ''' </summary>
        Friend Sub ApplyPatches(ParamArray pPatches() As QsNxPatch)

            'Declarations
            Dim _Patches As Json.JsonArray = Nothing
            Dim _Message As Rpc.RpcMessage = Nothing

            'Convert patches to a JSON array
            _Patches = New Json.JsonArray()
            For Each _Patch In pPatches
                _Patches.Add(_Patch.ToJsonObject())
            Next

            'Perform the ApplyPatches action
            _Message = New Rpc.RpcMessage(Me.Handle, "ApplyPatches", New Rpc.RpcParameter("qPatches", _Patches))
            Me.App.Connection.Send(_Message)

            'Invalidate this object so that the updates will be reloaded when needed
            Me.Invalidate()

            'Indicate that patches were applied
            Me.App.RegisterAppliedPatches(Me, _Message)

        End Sub
        ''' <summary>
        ''' Same as ApplyPatches but with qSoftPatch set to True, and the message is recorded
        ''' through RegisterAppliedSoftPatches instead.
        ''' </summary>
        Friend Sub ApplySoftPatches(ParamArray pPatches() As QsNxPatch)

            'Declarations
            Dim _Patches As Json.JsonArray = Nothing
            Dim _Message As Rpc.RpcMessage = Nothing

            'Convert patches to a JSON array
            _Patches = New Json.JsonArray()
            For Each _Patch In pPatches
                _Patches.Add(_Patch.ToJsonObject())
            Next

            'Perform the ApplyPatches action
            _Message = New Rpc.RpcMessage(Me.Handle, "ApplyPatches", New Rpc.RpcParameter("qPatches", _Patches), New Rpc.RpcParameter("qSoftPatch", True))
            Me.App.Connection.Send(_Message)

            'Invalidate this object so that the updates will be reloaded when needed
            Me.Invalidate()

            'Indicate that patches were applied
            Me.App.RegisterAppliedSoftPatches(Me, _Message)

        End Sub
        Friend Sub Dispose() Implements IDisposable.Dispose
            ' The flag makes repeated Dispose calls unregister from the App only once.
            If Not (Me.IsDisposed) Then
                Me.IsDisposed = True
                Me.PerformDispose()
            End If
            GC.SuppressFinalize(Me)
        End Sub
        Protected Overridable Sub PerformDispose()
            Me.App.RegisterDestroyedObject(Me)
        End Sub

#End Region

    End Class
End Namespace
