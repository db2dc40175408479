Namespace Data

    ''' <summary>
    ''' Represents a collection of key-value pairs that are organized based on the key.
    ''' </summary>
    ''' <typeparam name="TKey">
    ''' The type of keys in the <see cref="KeyValueCollection(Of TKey, TValue)" />.
    ''' </typeparam>
    ''' <typeparam name="TValue">
    ''' The type of values in the <see cref="KeyValueCollection(Of TKey, TValue)" />.
    ''' </typeparam>
    Friend Class KeyValueCollection(Of TKey, TValue)
        Implements IKeyValueCollection

        ''' <summary>
        ''' Keys use the default equality comparer of TKey, and a null key is rejected by the
        ''' dictionary.
        ''' </summary>
        Private ReadOnly Property Dictionary As Dictionary(Of TKey, TValue)

        Friend Sub New()

            ' 10 is only the initial capacity, and the dictionary grows as needed.
            Me.Dictionary = New Dictionary(Of TKey, TValue)(10)

        End Sub

        ''' <summary>
        ''' Determines whether the specified key is used by the collection.
        ''' </summary>
        ''' <param name="pKey">
        ''' The specified key.
        ''' </param>
        Friend Function ContainsKey(pKey As TKey) As Boolean

            Return Me.Dictionary.ContainsKey(pKey)

        End Function

        ''' <summary>
        ''' The non-generic interface members cast with CType. A key or value of an incompatible
        ''' type throws InvalidCastException.
        ''' </summary>
        Private Function ContainsKey(pKey As Object) As Boolean Implements IKeyValueCollection.ContainsKey

            Return Me.ContainsKey(CType(pKey, TKey))

        End Function

        ''' <summary>
        ''' Adds a specified pair of key and value to the collection.
        ''' </summary>
        ''' <param name="pKey">
        ''' The specified key.
        ''' </param>
        ''' <param name="pValue">
        ''' The specified value.
        ''' </param>
        Friend Sub Add(pKey As TKey, pValue As TValue)

            ' Dictionary.Add throws ArgumentException on a duplicate key. Use AddOrReplace to
            ' overwrite an existing key.
            Me.Dictionary.Add(pKey, pValue)

        End Sub

        Private Sub Add(pKey As Object, pValue As Object) Implements IKeyValueCollection.Add

            Me.Add(CType(pKey, TKey), CType(pValue, TValue))

        End Sub

        ''' <summary>
        ''' Adds or replaces a specified pair of key and value to the collection.
        ''' </summary>
        ''' <param name="pKey">
        ''' The specified key.
        ''' </param>
        ''' <param name="pValue">
        ''' The specified value.
        ''' </param>
        Friend Sub AddOrReplace(pKey As TKey, pValue As TValue)

            ' The old entry must be removed first, otherwise Add throws for the existing key.
            If Me.ContainsKey(pKey) Then
                Me.Remove(pKey)

            End If

            Me.Add(pKey, pValue)

        End Sub

        Private Sub AddOrReplace(pKey As Object, pValue As Object) Implements IKeyValueCollection.AddOrReplace

            Me.AddOrReplace(CType(pKey, TKey), CType(pValue, TValue))

        End Sub

        ''' <summary>
        ''' Removes the value for the specified key.
        ''' </summary>
        ''' <param name="pKey">
        ''' The specified key.
        ''' </param>
        Friend Function Remove(pKey As TKey) As Boolean

            Return Me.Dictionary.Remove(pKey)

        End Function

        Private Function Remove(pKey As Object) As Boolean Implements IKeyValueCollection.Remove

            Return Me.Remove(CType(pKey, TKey))

        End Function

        ''' <summary>
        ''' Gets the value for the specified key. If the key does not exist, it returns the value type's default.
        ''' </summary>
        ''' <param name="pKey">
        ''' The specified key.
        ''' </param>
        ''' <param name="pDefaultValue">
        ''' The default value to return, in case a value for the specified key does not exist.
        ''' </param>
        Friend Function GetValue(pKey As TKey, Optional pDefaultValue As TValue = Nothing) As TValue

            ' A missing key returns pDefaultValue. A stored value equal to the default cannot be
            ' told apart from a missing key, so use ContainsKey when that difference matters.
            If Not Me.ContainsKey(pKey) Then
                Return pDefaultValue

            Else
                Return Me.Dictionary.Item(pKey)

            End If

        End Function

        ''' <summary>
        ''' When pDefaultValue is Nothing, it becomes the default of TValue.
        ''' </summary>
        Private Function GetValue(pKey As Object, Optional pDefaultValue As Object = Nothing) As Object Implements IKeyValueCollection.GetValue

            Return Me.GetValue(CType(pKey, TKey), CType(pDefaultValue, TValue))

        End Function

    End Class

End Namespace
