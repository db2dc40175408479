' Replays recorded engine RPC requests against an app and keeps their object handles consistent.
' Each action subclass wraps one stored JsonRpcRequest, plus a key such as a field or variable
' name. RpcReconnectActionManager holds the actions in an ordered list, and RegisterAction drops
' earlier entries that a new action supersedes before appending it. Execute replays the list in
' order. When a replayed creation request comes back with a different handle, the resulting
' RpcHandleChange is pushed into every later action's request and into the caller's pending
' request, so those are sent with the new handle.
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Rpc
    ''' <summary>
    ''' Base for one replayable request. Subclasses decide how the request is resent and whether the
    ''' replay yields a handle change.
    ''' </summary>
    Friend MustInherit Class RpcReconnectAction
        #Region "Events"
        #End Region

        #Region "Fields"
        ''' <summary>
        ''' Only replaced through the private setter, by the constructor or by ApplyHandleChange.
        ''' </summary>
        Private m_RpcRequest As JsonRpcRequest = Nothing
        #End Region

        #Region "Constructors / Destructors"
        Protected Sub New(pRpcRequest As JsonRpcRequest)
            Me.RpcRequest = pRpcRequest
        End Sub
        #End Region

        #Region "Properties"
        Friend Property RpcRequest As JsonRpcRequest
            Get
                Return Me.m_RpcRequest
            End Get
            Private Set(pValue As JsonRpcRequest)
                Me.m_RpcRequest = pValue
            End Set
        End Property
        #End Region

        #Region "Methods"
        ''' <summary>
        ''' Returns an RpcHandleChange when replay gave the target object a new handle, and Nothing
        ''' otherwise. Every subclass except CreateEngineObjectRpcReconnectAction always returns
        ''' Nothing.
        ''' </summary>
        Friend MustOverride Function Execute(pApp As Model.QsApp) As RpcHandleChange

        ''' <summary>
        ''' Builds a new request instead of altering the stored one, and only when the handle
        ''' matches. Example: a stored request on handle 5 with change 5→9 becomes a request on
        ''' handle 9 with the same method and parameters. A stored request on handle 7 is left as it
        ''' is.
        ''' </summary>
        Friend Sub ApplyHandleChange(pChange As RpcHandleChange)
            If (Me.RpcRequest.Handle = pChange.OldHandle) Then
                Me.RpcRequest = New JsonRpcRequest(pChange.NewHandle, Me.RpcRequest.Method, Me.RpcRequest.Parameters)
            End If
        End Sub
        #End Region

        #Region "Event-Invokation"
        #End Region

        #Region "Event-Handling"
        #End Region
    End Class

    ''' <summary>
    ''' Immutable pair describing a handle that was replaced by another during replay.
    ''' </summary>
    Friend Class RpcHandleChange
        #Region "Events"
        #End Region

        #Region "Fields"
        ''' <summary>
        ''' Integer.MinValue marks "not set"; the constructor always overwrites both fields.
        ''' </summary>
        Private _OldHandle As Integer = Integer.MinValue
        Private _NewHandle As Integer = Integer.MinValue
        #End Region

        #Region "Constructors / Destructors"
        Friend Sub New(pOldHandle As Integer, pNewHandle As Integer)
            Me._OldHandle = pOldHandle
            Me._NewHandle = pNewHandle
        End Sub
        #End Region

        #Region "Properties"
        Friend ReadOnly Property OldHandle As Integer
            Get
                Return Me._OldHandle
            End Get
        End Property

        Friend ReadOnly Property NewHandle As Integer
            Get
                Return Me._NewHandle
            End Get
        End Property
        #End Region

        #Region "Methods"
        #End Region

        #Region "Event-Invokation"
        #End Region

        #Region "Event-Handlings"
        #End Region
    End Class

    ''' <summary>
    ''' Owns the ordered replay list. List order is replay order, and handle changes flow only
    ''' forward through it.
    ''' </summary>
    Friend Class RpcReconnectActionManager
        #Region "Events"
        #End Region

        #Region "Fields"
        ''' <summary>
        ''' Shared by all methods; RegisterAction appends to it and Execute walks it by index.
        ''' </summary>
        Private _Actions As New List(Of RpcReconnectAction)()
        #End Region

        #Region "Constructors / Destructors"
        Public Sub New()
        End Sub
        #End Region

        #Region "Properties"
        Private ReadOnly Property Actions() As List(Of RpcReconnectAction)
            Get
                Return Me._Actions
            End Get
        End Property
        #End Region

        #Region "Methods"
        Friend Sub Clear()
            Me.Actions.Clear()
        End Sub


        ''' <summary>
        ''' TypeOf also matches subclasses of T, so derived actions are removed too. The list is
        ''' refilled in place, so the Actions instance is not replaced.
        ''' </summary>
        Friend Sub RemoveActions(Of T As RpcReconnectAction)()
            Dim lKeepActions As New List(Of RpcReconnectAction)()

            For Each lOldAction As RpcReconnectAction In Me.Actions
                If (TypeOf lOldAction IsNot T) Then
                    lKeepActions.Add(lOldAction)
                End If
            Next

            Me.Actions.Clear()
            Me.Actions.AddRange(lKeepActions)
        End Sub

        ''' <summary>
        ''' Each block below removes earlier actions that the new one overrides, then the new action
        ''' is appended. Each loop iterates over a ToList copy, because removing from the list while
        ''' enumerating it directly would throw.
        ''' </summary>
        Friend Sub RegisterAction(pAction As RpcReconnectAction)
            If (TypeOf pAction Is SetVariableValueRpcReconnectAction) Then
                For Each lOldAction As RpcReconnectAction In Me.Actions.ToList()
                    ' A new variable assignment replaces any earlier assignment to the same
                    ' VariableName.
                    If (TypeOf lOldAction Is SetVariableValueRpcReconnectAction) AndAlso (DirectCast(lOldAction, SetVariableValueRpcReconnectAction).VariableName = DirectCast(pAction, SetVariableValueRpcReconnectAction).VariableName) Then
                        Me.Actions.Remove(lOldAction)
                    End If
                Next
            End If

            ' Clearing a field supersedes earlier clears and filters on that same field name.
            If (TypeOf pAction Is ClearFieldRpcReconnectAction) Then
                For Each lOldAction As RpcReconnectAction In Me.Actions.ToList()
                    If (TypeOf lOldAction Is ClearFieldRpcReconnectAction) AndAlso (DirectCast(lOldAction, ClearFieldRpcReconnectAction).FieldName = DirectCast(pAction, ClearFieldRpcReconnectAction).FieldName) Then
                        Me.Actions.Remove(lOldAction)
                    ElseIf (TypeOf lOldAction Is FilterFieldRpcReconnectAction) AndAlso (DirectCast(lOldAction, FilterFieldRpcReconnectAction).FieldName = DirectCast(pAction, ClearFieldRpcReconnectAction).FieldName) Then
                        Me.Actions.Remove(lOldAction)
                    End If
                Next
            End If

            ' Clear-all removes every earlier clear-all, field clear and field filter, whatever
            ' the field. Example: [SetVariable x, Filter A, Lock A, ClearField B] plus ClearAll
            ' becomes [SetVariable x, Lock A, ClearAll].
            If (TypeOf pAction Is ClearAllRpcReconnectAction) Then
                For Each lOldAction In Me.Actions.ToList()
                    If (TypeOf lOldAction Is ClearAllRpcReconnectAction) OrElse (TypeOf lOldAction Is ClearFieldRpcReconnectAction) OrElse (TypeOf lOldAction Is FilterFieldRpcReconnectAction) Then
                        Me.Actions.Remove(lOldAction)
                    End If
                Next
            End If

            ' A filter on a field supersedes earlier clears and filters on the same field,
            ' mirroring the ClearField rule.
            If (TypeOf pAction Is FilterFieldRpcReconnectAction) Then
                For Each lOldAction As RpcReconnectAction In Me.Actions.ToList()
                    If (TypeOf lOldAction Is ClearFieldRpcReconnectAction) AndAlso (DirectCast(lOldAction, ClearFieldRpcReconnectAction).FieldName = DirectCast(pAction, FilterFieldRpcReconnectAction).FieldName) Then
                        Me.Actions.Remove(lOldAction)
                    ElseIf (TypeOf lOldAction Is FilterFieldRpcReconnectAction) AndAlso (DirectCast(lOldAction, FilterFieldRpcReconnectAction).FieldName = DirectCast(pAction, FilterFieldRpcReconnectAction).FieldName) Then
                        Me.Actions.Remove(lOldAction)
                    End If
                Next
            End If

            ' Lock and unlock on the same field cancel each other, so only the newest of the two
            ' stays.
            If (TypeOf pAction Is LockFieldRpcReconnectAction) Then
                For Each lOldAction As RpcReconnectAction In Me.Actions.ToList()
                    If (TypeOf lOldAction Is LockFieldRpcReconnectAction) AndAlso (DirectCast(lOldAction, LockFieldRpcReconnectAction).FieldName = DirectCast(pAction, LockFieldRpcReconnectAction).FieldName) Then
                        Me.Actions.Remove(lOldAction)
                    ElseIf (TypeOf lOldAction Is UnlockFieldRpcReconnectAction) AndAlso (DirectCast(lOldAction, UnlockFieldRpcReconnectAction).FieldName = DirectCast(pAction, LockFieldRpcReconnectAction).FieldName) Then
                        Me.Actions.Remove(lOldAction)
                    End If
                Next
            End If

            ' Same pairing as the lock rule above, seen from the unlock side.
            If (TypeOf pAction Is UnlockFieldRpcReconnectAction) Then
                For Each lOldAction In Me.Actions.ToList()
                    If (TypeOf lOldAction Is LockFieldRpcReconnectAction) AndAlso (DirectCast(lOldAction, LockFieldRpcReconnectAction).FieldName = DirectCast(pAction, UnlockFieldRpcReconnectAction).FieldName) Then
                        Me.Actions.Remove(lOldAction)
                    ElseIf (TypeOf lOldAction Is UnlockFieldRpcReconnectAction) AndAlso (DirectCast(lOldAction, UnlockFieldRpcReconnectAction).FieldName = DirectCast(pAction, UnlockFieldRpcReconnectAction).FieldName) Then
                        Me.Actions.Remove(lOldAction)
                    End If
                Next
            End If

            ' Only earlier property settings for the same field are replaced.
            If (TypeOf pAction Is SetFieldPropertiesRpcReconnectAction) Then
                For Each lOldAction In Me.Actions.ToList()
                    If (TypeOf lOldAction Is SetFieldPropertiesRpcReconnectAction) AndAlso (DirectCast(lOldAction, SetFieldPropertiesRpcReconnectAction).FieldName = DirectCast(pAction, SetFieldPropertiesRpcReconnectAction).FieldName) Then
                        Me.Actions.Remove(lOldAction)
                    End If
                Next
            End If

            ' A superseded action is re-added at the end, not at its old position.
            ' CreateEngineObjectRpcReconnectAction has no rule above, so each one is simply
            ' appended.
            Me.Actions.Add(pAction)
        End Sub

        ''' <summary>
        ''' Replays every action in list order. An exception from an action, such as a failed
        ''' re-creation, stops the loop and leaves the remaining actions unsent.
        ''' </summary>
        Friend Sub Execute(pApp As Model.QsApp, pRequest As JsonRpcRequest)
            Dim mHandleChange As RpcHandleChange = Nothing

            For lIndex = 0 To Me.Actions.Count - 1
                ' Example: [Create (handle 3), Filter on handle 3]. Create returns 3→8, and the
                ' filter's request is rebuilt with 8 before its own turn.
                mHandleChange = Me.Actions(lIndex).Execute(pApp)

                If (mHandleChange IsNot Nothing) Then
                    ' pRequest may be Nothing. It is only retargeted when it addresses the
                    ' replaced handle.
                    If (pRequest IsNot Nothing) AndAlso (pRequest.Handle = mHandleChange.OldHandle) Then
                        pRequest.Handle = mHandleChange.NewHandle
                    End If

                    ' Only actions after the current index are updated; earlier ones have already
                    ' been sent.
                    For lActionIndex = lIndex + 1 To Me.Actions.Count - 1
                        Me.Actions(lActionIndex).ApplyHandleChange(mHandleChange)
                    Next
                End If
            Next
        End Sub
        #End Region

        #Region "Event-Invokation"
        #End Region

        #Region "Event-Handling"
        #End Region
    End Class

    ''' <summary>
    ''' Keyed by VariableName for the deduplication in RegisterAction. Replay resends the stored
    ''' request and ignores the response.
    ''' </summary>
    Friend Class SetVariableValueRpcReconnectAction
        Inherits RpcReconnectAction

        #Region "Events"
        #End Region

        #Region "Fields"
        Private _VariableName As String = String.Empty
        #End Region

        #Region "Constructors / Destructors"
        Friend Sub New(pRpcRequest As JsonRpcRequest, pVariableName As String)
            MyBase.New(pRpcRequest)
            Me._VariableName = pVariableName
        End Sub
        #End Region

        #Region "Properties"
        Friend ReadOnly Property VariableName As String
            Get
                Return Me._VariableName
            End Get
        End Property
        #End Region

        #Region "Methods"
        Friend Overrides Function Execute(pApp As Model.QsApp) As RpcHandleChange
            pApp.SendRpcRequest(MyBase.RpcRequest)
            Return Nothing
        End Function
        #End Region

        #Region "Event-Invokation"
        #End Region

        #Region "Event-Handling"
        #End Region
    End Class

    ''' <summary>
    ''' Keyed by FieldName. It interacts with ClearField and ClearAll during registration. Replay
    ''' ignores the response and never reports a handle change.
    ''' </summary>
    Friend Class FilterFieldRpcReconnectAction
        Inherits RpcReconnectAction

        #Region "Events"
        #End Region

        #Region "Fields"
        Private _FieldName As String = String.Empty
        #End Region

        #Region "Constructors / Destructors"
        Friend Sub New(pRpcRequest As JsonRpcRequest, pFieldName As String)
            MyBase.New(pRpcRequest)
            Me._FieldName = pFieldName
        End Sub
        #End Region

        #Region "Properties"
        Friend ReadOnly Property FieldName As String
            Get
                Return Me._FieldName
            End Get
        End Property
        #End Region

        #Region "Methods"
        Friend Overrides Function Execute(pApp As Model.QsApp) As RpcHandleChange
            pApp.SendRpcRequest(MyBase.RpcRequest)
            Return Nothing
        End Function
        #End Region

        #Region "Event-Invokation"
        #End Region

        #Region "Event-Handling"
        #End Region
    End Class

    ''' <summary>
    ''' Keyed by FieldName. It interacts with FilterField and ClearAll during registration. Replay
    ''' only resends the stored request.
    ''' </summary>
    Friend Class ClearFieldRpcReconnectAction
        Inherits RpcReconnectAction

        #Region "Events"
        #End Region

        #Region "Fields"
        Private _FieldName As String = String.Empty
        #End Region

        #Region "Constructors / Destructors"
        Friend Sub New(pRpcRequest As JsonRpcRequest, pFieldName As String)
            MyBase.New(pRpcRequest)
            Me._FieldName = pFieldName
        End Sub
        #End Region

        #Region "Properties"
        Friend ReadOnly Property FieldName As String
            Get
                Return Me._FieldName
            End Get
        End Property
        #End Region

        #Region "Methods"
        Friend Overrides Function Execute(pApp As Model.QsApp) As RpcHandleChange
            pApp.SendRpcRequest(MyBase.RpcRequest)
            Return Nothing
        End Function
        #End Region

        #Region "Event-Invokation"
        #End Region

        #Region "Event-Handling"
        #End Region
    End Class

    ''' <summary>
    ''' Keyed by FieldName and paired with UnlockFieldRpcReconnectAction during registration. Replay
    ''' only resends the stored request.
    ''' </summary>
    Friend Class LockFieldRpcReconnectAction
        Inherits RpcReconnectAction

        #Region "Events"
        #End Region

        #Region "Fields"
        Private _FieldName As String = String.Empty
        #End Region

        #Region "Constructors / Destructors"
        Friend Sub New(pRpcRequest As JsonRpcRequest, pFieldName As String)
            MyBase.New(pRpcRequest)
            Me._FieldName = pFieldName
        End Sub
        #End Region

        #Region "Properties"
        Friend ReadOnly Property FieldName As String
            Get
                Return Me._FieldName
            End Get
        End Property
        #End Region

        #Region "Methods"
        Friend Overrides Function Execute(pApp As Model.QsApp) As RpcHandleChange
            pApp.SendRpcRequest(MyBase.RpcRequest)
            Return Nothing
        End Function
        #End Region

        #Region "Event-Invokation"
        #End Region

        #Region "Event-Handling"
        #End Region
    End Class

    ''' <summary>
    ''' Keyed by FieldName and paired with LockFieldRpcReconnectAction during registration. Replay
    ''' only resends the stored request.
    ''' </summary>
    Friend Class UnlockFieldRpcReconnectAction
        Inherits RpcReconnectAction

        #Region "Events"
        #End Region

        #Region "Fields"
        Private _FieldName As String = String.Empty
        #End Region

        #Region "Constructors / Destructors"
        Friend Sub New(pRpcRequest As JsonRpcRequest, pFieldName As String)
            MyBase.New(pRpcRequest)
            Me._FieldName = pFieldName
        End Sub
        #End Region

        #Region "Properties"
        Friend ReadOnly Property FieldName As String
            Get
                Return Me._FieldName
            End Get
        End Property
        #End Region

        #Region "Methods"
        Friend Overrides Function Execute(pApp As Model.QsApp) As RpcHandleChange
            pApp.SendRpcRequest(MyBase.RpcRequest)
            Return Nothing
        End Function
        #End Region

        #Region "Event-Invokation"
        #End Region

        #Region "Event-Handling"
        #End Region
    End Class

    ''' <summary>
    ''' Re-creates an engine object and moves the in-memory object to the handle the engine returns.
    ''' </summary>
    Friend Class CreateEngineObjectRpcReconnectAction
        Inherits RpcReconnectAction

        #Region "Events"
        #End Region

        #Region "Fields"
        ''' <summary>
        ''' The model object whose Handle is compared with, and updated from, the replay response.
        ''' </summary>
        Private _EngineObject As Model.QsEngineObject = Nothing
        #End Region

        #Region "Constructors / Destructors"
        Friend Sub New(pRpcRequest As JsonRpcRequest, pEngineObject As Model.QsEngineObject)
            MyBase.New(pRpcRequest)
            Me._EngineObject = pEngineObject
        End Sub
        #End Region

        #Region "Properties"
        Private ReadOnly Property EngineObject() As Model.QsEngineObject
            Get
                Return Me._EngineObject
            End Get
        End Property
        #End Region

        #Region "Methods"
        ''' <summary>
        ''' Reads qReturn/qType and qReturn/qHandle from the response. Example: the object held 4
        ''' and the response has qHandle 11, so the object is reassigned to 11 and (4, 11) is
        ''' returned. An equal handle returns Nothing, so no propagation happens.
        ''' </summary>
        Friend Overrides Function Execute(pApp As Model.QsApp) As RpcHandleChange
            Dim mResponse As JsonRpcResponse = Nothing
            Dim lOldHandle As Integer = Integer.MinValue
            Dim lNewHandle As Integer = Integer.MinValue

            mResponse = pApp.SendRpcRequest(MyBase.RpcRequest)

            ' A missing result, an empty qType, or a qHandle still at the Integer.MinValue default
            ' all count as failure, and the exception stops replay in the manager.
            If (mResponse.Result Is Nothing) OrElse (mResponse.Result.GetString("qReturn/qType", String.Empty) = String.Empty) OrElse (mResponse.Result.GetInt32("qReturn/qHandle", Integer.MinValue) = Integer.MinValue) Then
                Throw New Exception("The engine object of type '" & Me.EngineObject.GetType().Name & "' could not be re-created, because no valid type and handle have been returned.")
            End If

            ' The old handle must be read before AssignNewHandle changes it.
            lOldHandle = Me.EngineObject.Handle
            lNewHandle = mResponse.Result.GetInt32("qReturn/qHandle")

            If (lNewHandle <> lOldHandle) Then
                Me.EngineObject.AssignNewHandle(lNewHandle)
                Return New RpcHandleChange(lOldHandle, lNewHandle)
            Else
                Return Nothing
            End If
        End Function
        #End Region

        #Region "Event-Invokation"
        #End Region

        #Region "Event-Handling"
        #End Region
    End Class

    ''' <summary>
    ''' Keyed by FieldName; only a later properties action for the same field replaces it. Replay
    ''' only resends the stored request.
    ''' </summary>
    Friend Class SetFieldPropertiesRpcReconnectAction
        Inherits RpcReconnectAction

        #Region "Events"
        #End Region

        #Region "Fields"
        Private _FieldName As String = String.Empty
        #End Region

        #Region "Constructors / Destructors"
        Friend Sub New(pRpcRequest As JsonRpcRequest, pFieldName As String)
            MyBase.New(pRpcRequest)
            Me._FieldName = pFieldName
        End Sub
        #End Region

        #Region "Properties"
        Friend ReadOnly Property FieldName As String
            Get
                Return Me._FieldName
            End Get
        End Property
        #End Region

        #Region "Methods"
        Friend Overrides Function Execute(pApp As Model.QsApp) As RpcHandleChange
            pApp.SendRpcRequest(MyBase.RpcRequest)
            Return Nothing
        End Function
        #End Region

        #Region "Event-Invokation"
        #End Region

        #Region "Event-Handling"
        #End Region
    End Class
End Namespace
