' Wraps a generic List so that each list operation runs inside a Using block over CreateLock
' inherited from Lockable. The lock spans one call only, so index-based sequences such as reading
' Count and then Item are separate locked steps. Enumeration hands out a copy taken under the
' lock, while CopyTo copies the live list while still holding the lock.
Imports System.Collections.Generic
Imports QuabeTor.Server.Threading

Namespace Collections
    Friend Class ConcurrentList(Of T)
        Inherits Lockable
        Implements IList(Of T)

#Region "Fields"

        ''' <summary>
        ''' Sole storage; every member reaches it only through the List property.
        ''' </summary>
        Private _List As New List(Of T)

#End Region

#Region "Properties"
        Private ReadOnly Property List As List(Of T)
            Get
                Return _List
            End Get
        End Property

        Default Public Property Item(ByVal pIndex As Integer) As T Implements IList(Of T).Item
            Get
                Using CreateLock()
                    ' Throws ArgumentOutOfRangeException when pIndex is below zero or not below
                    ' Count.
                    Return List.Item(pIndex)
                End Using
            End Get
            Set(ByVal value As T)
                Using CreateLock()
                    List.Item(pIndex) = value
                End Using
            End Set
        End Property

        Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count
            Get
                Using CreateLock()
                    Return List.Count
                End Using
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
            Get
                Return False
            End Get
        End Property

#End Region

#Region "Methods"

        Public Function IndexOf(ByVal pItem As T) As Integer Implements IList(Of T).IndexOf
            Using CreateLock()
                Return List.IndexOf(pItem)
            End Using
        End Function

        Public Sub Insert(ByVal pIndex As Integer, ByVal pItem As T) Implements IList(Of T).Insert
            Using CreateLock()
                ' pIndex may equal Count, which appends; anything larger throws
                ' ArgumentOutOfRangeException.
                List.Insert(pIndex, pItem)
            End Using
        End Sub

        Public Sub RemoveAt(ByVal pIndex As Integer) Implements IList(Of T).RemoveAt
            Using CreateLock()
                List.RemoveAt(pIndex)
            End Using
        End Sub

        Public Sub Add(ByVal pItem As T) Implements ICollection(Of T).Add
            Using CreateLock()
                List.Add(pItem)
            End Using
        End Sub

        Public Sub Clear() Implements ICollection(Of T).Clear
            Using CreateLock()
                List.Clear()
            End Using
        End Sub

        Public Function Contains(ByVal pItem As T) As Boolean Implements ICollection(Of T).Contains
            Using CreateLock()
                Return List.Contains(pItem)
            End Using
        End Function

        Public Function Remove(ByVal pItem As T) As Boolean Implements ICollection(Of T).Remove
            Using CreateLock()
                ' Removes only the first equal item and returns False when none is found.
                Return List.Remove(pItem)
            End Using
        End Function

        Public Sub CopyTo(ByVal pArray() As T, ByVal pArrayIndex As Integer) Implements ICollection(Of T).CopyTo
            Using CreateLock()
                ' pArray must have room for Count items from pArrayIndex onward, otherwise
                ' List.CopyTo throws.
                List.CopyTo(pArray, pArrayIndex)
            End Using
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Using CreateLock()
                ' ToList copies the items under the lock, so iteration runs over a snapshot that
                ' is unaffected by concurrent changes.
                Return List.ToList.GetEnumerator
            End Using
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

#End Region

    End Class
End Namespace
