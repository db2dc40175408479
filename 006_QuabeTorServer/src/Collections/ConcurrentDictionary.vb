' Wraps a private Dictionary so that every IDictionary member, apart from the ones that only
' delegate, runs inside a Using block on the disposable returned by CreateLock from the Lockable
' base. That object is disposed when the block exits, even when the inner call throws. Members
' that hand out contents (Keys, Values and enumeration) copy them into a new List inside that
' block. Callers therefore work on a snapshot that later writes do not change. Missing keys and
' duplicate adds fail the same way they do in Dictionary.
Imports System.Collections.Generic
Imports QuabeTor.Server.Threading

Namespace Collections
    Friend Class ConcurrentDictionary(Of TKey, TValue)
        Inherits Lockable
        Implements IDictionary(Of TKey, TValue)

#Region "Fields"

        ''' <summary>
        ''' The only store; it is reached only through the private Dictionary property, and no
        ''' member returns this instance.
        ''' </summary>
        Private _Dictionary As New Dictionary(Of TKey, TValue)

#End Region

#Region "Properties"
        Private ReadOnly Property Dictionary As Dictionary(Of TKey, TValue)
            Get
                Return _Dictionary
            End Get
        End Property

        Default Public Property Item(ByVal pKey As TKey) As TValue Implements IDictionary(Of TKey, TValue).Item
            Get
                ' A missing key throws KeyNotFoundException from Dictionary; TryGetValue tests for
                ' the key and reads it within one lock scope.
                Using CreateLock()
                    Return Dictionary.Item(pKey)
                End Using
            End Get
            Set(ByVal value As TValue)
                Using CreateLock()
                    ' Adds the key when it is absent and overwrites its value when it is present,
                    ' unlike Add, which throws on a duplicate.
                    Dictionary.Item(pKey) = value
                End Using
            End Set
        End Property

        Public ReadOnly Property Keys As ICollection(Of TKey) Implements IDictionary(Of TKey, TValue).Keys
            Get
                Using CreateLock()
                    ' The list is built while the lock scope is held, so it stays usable after the
                    ' scope ends, and removing from it leaves the dictionary unchanged.
                    Return New List(Of TKey)(Dictionary.Keys)
                End Using
            End Get
        End Property

        Public ReadOnly Property Values As ICollection(Of TValue) Implements IDictionary(Of TKey, TValue).Values
            Get
                Using CreateLock()
                    Return New List(Of TValue)(Dictionary.Values)
                End Using
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Count
            Get
                Using CreateLock()
                    Return Dictionary.Count
                End Using
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).IsReadOnly
            Get
                Return False
            End Get
        End Property

#End Region

#Region "Methods"

        Public Sub Add(ByVal pKey As TKey, ByVal pValue As TValue) Implements IDictionary(Of TKey, TValue).Add
            Using CreateLock()
                ' A duplicate key throws ArgumentException and leaves the dictionary unchanged.
                Dictionary.Add(pKey, pValue)
            End Using
        End Sub

        Public Sub Add(ByVal pItem As KeyValuePair(Of TKey, TValue)) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Add
            Using CreateLock()
                Dictionary.Add(pItem.Key, pItem.Value)
            End Using
        End Sub

        Public Sub Clear() Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Clear
            Using CreateLock()
                Dictionary.Clear()
            End Using
        End Sub

        Private Sub CopyTo(ByVal pArray() As KeyValuePair(Of TKey, TValue), ByVal pArrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).CopyTo
            Using CreateLock()
                ' Copies through an intermediate list; pArray must have room for Count entries
                ' starting at pArrayIndex, otherwise the copy throws.
                Dictionary.ToList.CopyTo(pArray, pArrayIndex)
            End Using
        End Sub

        Public Function ContainsKey(ByVal pKey As TKey) As Boolean Implements IDictionary(Of TKey, TValue).ContainsKey
            Using CreateLock()
                Return Dictionary.ContainsKey(pKey)
            End Using
        End Function

        Public Function Remove(ByVal pKey As TKey) As Boolean Implements IDictionary(Of TKey, TValue).Remove
            Using CreateLock()
                Return Dictionary.Remove(pKey)
            End Using
        End Function

        Private Function Remove(ByVal pItem As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Remove
            ' Gets its lock scope through Remove(pKey) rather than taking one here.
            Return Remove(pItem.Key)
        End Function

        Public Function TryGetValue(ByVal pKey As TKey, ByRef pValue As TValue) As Boolean Implements IDictionary(Of TKey, TValue).TryGetValue
            Using CreateLock()
                ' When the key is absent, pValue is set to the default of TValue and False is
                ' returned.
                Return Dictionary.TryGetValue(pKey, pValue)
            End Using
        End Function

        Public Function Contains(ByVal pItem As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Contains
            Using CreateLock()
                ' True only when the key exists and its value is equal to pItem.Value.
                Return Dictionary.Contains(pItem)
            End Using
        End Function

        Public Function GetEnumerator() As Generic.IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
            Using CreateLock()
                ' The enumerator walks a list copied inside the lock scope, so entries can be
                ' added or removed while enumerating without it throwing, and none of those
                ' changes show up in it.
                Return Dictionary.ToList.GetEnumerator
            End Using
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

#End Region

    End Class
End Namespace
