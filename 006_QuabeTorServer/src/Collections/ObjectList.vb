Imports System.Collections.Generic
Imports QuabeTor.Server.Data

Namespace Collections
    Public Class ObjectList
        Inherits List(Of Object)

#Region "Constructors"

        Friend Sub New(ByVal ParamArray pValues() As Object)
            Me.AddRange(pValues)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Convert the current list to a typed one. One or more values in the list might be of type string and can then be of the target type too, since the target type supports a one-parameter Parse function (e.g. Integer, Date...).
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function ToList(Of T)() As List(Of T)
            Dim mTypedList As New List(Of T)

            For Each mItem As Object In Me
                ' Strings are parsed with the current culture. Nothing throws for a value-type T
                ' and stays Nothing for a reference type.
                mTypedList.Add(CType(Convert.ChangeType(mItem, GetType(T)), T))
            Next

            Return mTypedList
        End Function

        ''' <summary>
        ''' Sort the current list in place.
        ''' </summary>
        ''' <param name="pSortOrder"></param>
        ''' <remarks></remarks>
        Friend Sub Order(ByVal pSortOrder As SortOrder)
            ' The sorted copy is built before Clear, so if sorting throws the list is left
            ' unchanged.
            Dim mOrderedList As New List(Of Object)

            Select Case pSortOrder
                Case SortOrder.None
                    mOrderedList.AddRange(Me)

                Case SortOrder.Ascending
                    mOrderedList.AddRange(From qItem In Me Order By qItem)

                Case SortOrder.Descending
                    mOrderedList.AddRange(From qItem In Me Order By qItem Descending)
            End Select

            Me.Clear()
            Me.AddRange(mOrderedList)
        End Sub

        ''' <summary>
        ''' Check whether all items are equal.
        ''' </summary>
        ''' <param name="pList"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function AreItemsEqualTo(ByVal pList As ObjectList) As Boolean
            ' Each item here needs an equal item somewhere in pList, and matches are not used up,
            ' so only the equal Count limits duplicates. Order is ignored, and two empty lists are
            ' equal.
            Dim mItemInListFound As Boolean = False

            If Me.Count = pList.Count Then
                For Each mItem In Me
                    mItemInListFound = False

                    For Each mListItem In pList
                        If DataSupporter.AreEqual(mItem, mListItem) Then
                            mItemInListFound = True
                            Exit For
                        End If
                    Next

                    If mItemInListFound = False Then Return False ' item not in list
                Next

                Return True
            Else
                Return False
            End If
        End Function

#End Region

    End Class
End Namespace
