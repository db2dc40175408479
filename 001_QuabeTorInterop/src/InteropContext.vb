' Maps structure type names to types found by reflection, and creates or deserializes interop
' structures and collections. A shared name map is filled lazily on the first lookup by scanning
' the executing assembly for every type assignable to InteropStructure, and a lock guards it.
' Creation by name goes through that lookup and then Activator. Deserialization defers to
' JsonSerializer and converts the result.
Imports System.Threading

Public Class InteropContext

    ''' <summary>
    ''' Keyed by Type.Name without the namespace, so Add requires those simple names to be unique
    ''' across the assembly.
    ''' </summary>
    Private Shared ReadOnly Property InteropStructureTypesByName As New Dictionary(Of String, Type)
    Private Shared ReadOnly Property Lock As New ReaderWriterLockSlim

        Public Shared Function GetInteropStructureType(pName As String) As Type

            ' A write lock is taken even for plain lookups because any call may be the one that
            ' fills the map, so all callers are serialized.
            Lock.EnterWriteLock()

            Try

                ' An empty map means it has not been filled yet, so the assembly scan runs on the
                ' first call only.
                If (InteropStructureTypesByName.Count = 0) Then

                    For Each currentType As Type In Reflection.Assembly.GetExecutingAssembly.GetTypes

                        If InteropContext.IsValidInteropStructureType(currentType) Then

                            InteropStructureTypesByName.Add(currentType.Name, currentType)

                        End If

                    Next

                End If

                ' An unknown name throws a general Exception, and the Finally block still releases
                ' the lock.
                If Not InteropStructureTypesByName.ContainsKey(pName) Then

                    Throw New Exception($"The interop structure type '{pName}' does not exist within this context.")

                End If

                Return InteropStructureTypesByName(pName)

            Finally

                Lock.ExitWriteLock()

            End Try

        End Function

        Private Shared Function IsValidInteropStructureType(pType As Type) As Boolean

            ' This also matches InteropStructure itself and abstract subclasses, so they enter the
            ' map, but Activator cannot instantiate them.
            If GetType(InteropStructure).IsAssignableFrom(pType) Then

                Return True

            Else

                Return False

            End If

        End Function

        Public Shared Function CreateInteropStructureTypeInstance(pName As String) As InteropStructure

            Return InteropContext.CreateInteropStructureTypeInstance(InteropContext.GetInteropStructureType(pName))

        End Function

        Public Shared Function CreateInteropStructureTypeInstance(pType As Type) As InteropStructure

            If Not GetType(InteropStructure).IsAssignableFrom(pType) Then

                Throw New Exception($"The type '{pType.Name}' is not an interop structure type.")

            End If

            ' Activator needs a public parameterless constructor, which the wrappers here with
            ' one-argument constructors also declare.
            Return Activator.CreateInstance(pType)

        End Function

        Public Shared Function CreateInteropStructureCollectionInstance(pItemType As Type) As IInteropStructureCollection

            ' Closes the open generic over pItemType; for example, ExpressionStructure yields
            ' InteropStructureCollection(Of ExpressionStructure).
            Return Activator.CreateInstance(GetType(InteropStructureCollection(Of)).MakeGenericType(pItemType))

        End Function

        Public Shared Function Deserialize(pJson As String) As IInteropObject

            Return JsonSerializer.DeserializeFromJson(pJson)

        End Function

        Public Shared Function DeserializeStructure(pContent As String) As InteropStructure

            Return InteropContext.Deserialize(pContent)

        End Function

        ''' <summary>
        ''' The deserialized object is converted to T, so an object of another type raises an
        ''' invalid cast exception.
        ''' </summary>
        Public Shared Function DeserializeStructure(Of T As InteropStructure)(pContent As String) As T

            Return InteropContext.Deserialize(pContent)

        End Function

        Public Shared Function DeserializeCollection(pContent As String) As IInteropStructureCollection

            Return InteropContext.Deserialize(pContent)

        End Function

    End Class
