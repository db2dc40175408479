' Turns Qlik Sense generic-object JSON into model objects and caches each object's layout and
' effective properties. FromJsonObject reads the generic type, replaces "masterobject" with the
' type in the master object's "visualization" property, then walks the configured supported object
' types. A visualization match is built directly, another match is delegated through reflection to
' that type's own FromJsonObject, and no match yields a plain QsGenericObject. Layout and
' Properties are fetched over the app connection on first read and stay cached until Invalidate
' clears them.
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense.Model
    Friend Class QsGenericObject
        Inherits QsObject

#Region "Properties"

        Friend ReadOnly Property Id As String = String.Empty
        Friend Property Layout As Json.JsonObject
            Get
                ' The query uses the current Handle, so a read after Invalidate, for example
                ' following Reset or a patch, fetches fresh data for the new or updated handle.
                If (m_Layout Is Nothing) Then m_Layout = GetLayout(Me.App, Me.Handle)
                Return m_Layout
            End Get
            Private Set(value As Json.JsonObject)
                m_Layout = value
            End Set
        End Property
        Friend Property Properties As Json.JsonObject
            Get
                If (m_Properties Is Nothing) Then m_Properties = GetProperties(Me.App, Me.Handle)
                Return m_Properties
            End Get
            Set(value As Json.JsonObject)
                m_Properties = value
            End Set
        End Property
        Private m_Layout As Json.JsonObject = Nothing
        Private m_Properties As Json.JsonObject = Nothing

#End Region

#Region "Constructors"

        ''' <summary>
        ''' The base constructor also registers the new object with its app.
        ''' </summary>
        Protected Sub New(ByVal pApp As QsApp, ByVal pHandle As Integer, ByVal pId As String, ByVal pType As String, ByVal pInstantiationMessage As Rpc.RpcMessage)
            MyBase.New(pApp, pHandle, pType, pInstantiationMessage)
            Me.Id = pId
        End Sub

#End Region

#Region "Methods"

        Friend Shared Function FromJsonObject(ByVal pApp As QsApp, ByVal pInstantiationMessage As Rpc.RpcMessage, ByVal pObject As Json.JsonObject) As QsObject

            'Declarations
            Dim _Result As QsObject
            Dim _TypeName As String = String.Empty
            Dim _Type As Type = Nothing

            'Read the type
            _TypeName = QsGenericObject.ReadTypeFromJson(pObject)

            'In case of a master object, try to read the "visualization" property
            If (_TypeName = "masterobject") Then
                ' The properties are fetched through the raw handle before any instance exists.
                ' For example, "masterobject" with a visualization of "barchart" is then matched
                ' as "barchart"; a missing key leaves an empty name.
                _TypeName = QsGenericObject.GetProperties(pApp, QsObject.ReadHandleFromJson(pObject)).GetString("visualization", "")
            End If

            'Try to obtain a known (registered) type from the QlikSense configuration
            Dim _Configuration As QlikSenseConfiguration = QlikSenseConfiguration.Read()
            ' The first configured type that matches wins, so the order of SupportedObjectTypes
            ' decides between overlapping matches.
            For Each _ObjectType As QlikSenseDatasourceObjectType In _Configuration.SupportedObjectTypes
                If (_ObjectType.Matches(_TypeName)) Then
                    Select Case (_ObjectType.GenericObjectTypeName)

                        'Handle visualization type
                        Case NameOf(QsVisualization)
                            ' The stored type is the lower-cased resolved name, and the handle and
                            ' id come from "qHandle" and "qGenericId".
                            _Result = New QsVisualization(pApp,
                                                          QsObject.ReadHandleFromJson(pObject),
                                                          QsGenericObject.ReadIdFromJson(pObject),
                                                          _TypeName.ToLower(),
                                                          pInstantiationMessage)
                            Return _Result

                        'Handle other types
                        Case Else

                            'Obtain the type to instantiate
                            If Not (QsModel.TryGetType(_ObjectType.GenericObjectTypeName, _Type)) Then
                                Throw New Exception(String.Format("The QS visualization type '{0}' does not exist.", _ObjectType.GenericObjectTypeName))
                            Else
                                ' The target type gets the original JSON object, not the resolved
                                ' type name, and does its own parsing through its non-public
                                ' shared FromJsonObject.
                                _Result = _Type.GetMethod("FromJsonObject", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Static).Invoke(Nothing, New Object() {pApp, pInstantiationMessage, pObject})
                            End If
                            Return _Result

                    End Select
                End If
            Next
            _Configuration = Nothing

            'If no known (registered) type was found, instantiate a generic type
            _Result = New QsGenericObject(pApp,
                                          QsObject.ReadHandleFromJson(pObject),
                                          QsGenericObject.ReadIdFromJson(pObject),
                                          _TypeName.ToLower(),
                                          pInstantiationMessage)

            ' Unmatched types still get a usable object, with the same lower-cased type name.
            Return _Result
        End Function
        Protected Shared Function ReadIdFromJson(ByVal pObject As Json.JsonObject) As String
            ReadIdFromJson = pObject.GetString("qGenericId", "")
        End Function
        Protected Shared Function ReadTypeFromJson(ByVal pObject As Json.JsonObject) As String
            ReadTypeFromJson = pObject.GetString("qGenericType", "")
        End Function
        ''' <summary>
        ''' Both caches go through their setters back to Nothing, so the next read of either one
        ''' issues a new request.
        ''' </summary>
        Friend Overrides Sub Invalidate()
            Me.Layout = Nothing
            Me.Properties = Nothing
        End Sub
        ''' <summary>
        ''' Only the "qLayout" part of the GetLayout reply is kept.
        ''' </summary>
        Private Shared Function GetLayout(ByVal pApp As QsApp, ByVal pHandle As Integer) As Json.JsonObject
            'Send a GetLayout message
            Return pApp.Connection.Send(pHandle, "GetLayout").Item("qLayout")
        End Function
        ''' <summary>
        ''' Effective properties sit under "qProp" in the reply.
        ''' </summary>
        Private Shared Function GetProperties(ByVal pApp As QsApp, ByVal pHandle As Integer) As Json.JsonObject
            'Send a GetEffectiveProperties message
            Return pApp.Connection.Send(pHandle, "GetEffectiveProperties").Item("qProp")
        End Function

#End Region

    End Class
End Namespace
