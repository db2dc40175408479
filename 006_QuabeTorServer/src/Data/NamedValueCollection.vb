Imports QuabeTor.Server.Collections

Namespace Data

    ''' <summary>
    ''' Represents a collection of named values.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class NamedValueCollection
        Inherits List(Of NamedValue)

        ''' <summary>
        ''' Gets the value for the named value of the specified key. If the key does not exist, it returns the value type's default.
        ''' </summary>
        ''' <param name="pName">
        ''' The specified key.
        ''' </param>
        ''' <param name="pDefaultValue">
        ''' The default value to return, in case a value for the specified named value key does not exist.
        ''' </param>
        Friend Function GetValue(ByVal pName As String, Optional ByVal pDefaultValue As Object = Nothing) As Object

            ' Names are not kept unique in this list. The search is linear, and the first match
            ' wins.
            For Each lItem As NamedValue In Me
                If lItem.Name = pName Then
                    ' This returns the whole ObjectList, not its first element, even for a value
                    ' created from a scalar.
                    Return lItem.Value

                End If
            Next

            Return pDefaultValue

        End Function

        ''' <summary>
        ''' Gets the first common language runtime type (CLR type) value for the named value of the specified key. If the key does not exist, it returns the underlying type's default.
        ''' </summary>
        ''' <typeparam name="T">
        ''' The specified underlying type of the named value.
        ''' </typeparam>
        ''' <param name="pName">
        ''' The specified key.
        ''' </param>
        ''' <param name="pDefaultValue">
        ''' The default value to return, in case a value for the specified named value key does not exist.
        ''' </param>
        Friend Function GetFirstValueAs(Of T)(ByVal pName As String, Optional pDefaultValue As T = Nothing) As T

            For Each lItem As NamedValue In Me
                If lItem.Name = pName Then
                    ' Convert.ChangeType converts between compatible types; for example, the
                    ' string "42" becomes 42 when T is Integer. A value that cannot be converted
                    ' throws instead of falling back to pDefaultValue, which is used only when the
                    ' name is absent.
                    Return CType(Convert.ChangeType(lItem.Value.First, GetType(T)), T)

                End If
            Next

            Return pDefaultValue

        End Function

        ''' <summary>
        ''' Determines whether the collection contains the specified named value.
        ''' </summary>
        ''' <param name="pName">
        ''' The specified named value.
        ''' </param>
        Friend Function ContainsValue(ByVal pName As String) As Boolean

            ' This compares names, not values.
            For Each lNamedValue As NamedValue In Me
                If lNamedValue.Name = pName Then
                    Return True

                End If
            Next
            Return False

        End Function

    End Class

End Namespace
