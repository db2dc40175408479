Imports System.Text

Namespace Json

   '/// <summary>
   '/// Represents a JSON array value.
   '/// </summary>
   Friend Class JsonArray
      Inherits JsonNode
      Implements IList(Of JsonNode)

#Region " Private Members "

      '/// <summary>
      '/// Stores the items of this <see cref="JsonArray"/> instance.
      '/// </summary>
      Private ReadOnly Property Items As New List(Of JsonNode)

#End Region

#Region " Implements IList(Of JsonNode) "

      '/// <summary>
      '/// Gets the number of elements in this <see cref="JsonArray"/> instance.
      '/// </summary>
      Friend ReadOnly Property Count As Integer Implements ICollection(Of JsonNode).Count
         Get
            Return Me.Items.Count
         End Get
      End Property

      '/// <summary>
      '/// Gets the item with the specified index.
      '/// </summary>
      Default Friend Overrides Property Item(pIndex As Integer) As JsonNode Implements IList(Of JsonNode).Item
         Get
            Return Me.Items(pIndex)
         End Get
         Set(value As JsonNode)
            Me.Items(pIndex) = value
         End Set
      End Property

      '/// <summary>
      '/// Gets a value indicating whether this collection is read-only.
      '/// </summary>
      Private ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of JsonNode).IsReadOnly
         Get
            Return False
         End Get
      End Property

#End Region

#Region " Create "

      '/// <summary>
      '/// Initializes a new instance of the <see cref="JsonArray"/> class.
      '/// </summary>
      '/// <param name="pNodes">The nodes.</param>
      Friend Sub New(ParamArray pNodes As JsonNode())
         ' Items are appended in argument order, and Nothing entries are kept as they are.
         For Each lNode In pNodes
            Me.Add(lNode)
         Next
      End Sub

      '/// <summary>
      '/// Creates a new <see cref="JsonArray"/> with the data from the specified Json string.
      '/// </summary>
      '/// <param name="pJson">The JSON string.</param>
      '/// <returns>The created <see cref="JsonArray"/> instance.</returns>
      Friend Shared Function FromJsonString(pJson As String) As JsonArray
         Dim lParser As New JsonParser(pJson)

         ' DirectCast throws InvalidCastException when the parsed root is not an array, for
         ' example when the text holds a JSON object.
         Return DirectCast(lParser.Parse(), JsonArray)
      End Function

      '/// <summary>
      '/// Create a JSON array from specified enumeration.
      '/// </summary>
      '/// <param name="pValues">The enumeration.</param>
      '/// <returns>The <see cref="JsonArray"/> instance.</returns>
      Friend Shared Function FromEnumerable(pValues As System.Collections.IEnumerable) As JsonArray
         ' Element order follows the enumeration order, and an empty sequence gives an empty
         ' array.
         Dim lArray As New JsonArray
         For Each lValue In pValues
            lArray.Add(FromValue(lValue))
         Next
         Return lArray
      End Function

      '/// <summary>
      '/// Appends the value of this instance to the specified builder using JSON formatting.
      '/// </summary>
      '/// <param name="pJson">The builder that receives the JSON string representation of this node.</param>
      Friend Overrides Sub ToJsonString(pJson As StringBuilder)
         ' The separator stays empty before the first element and is a comma afterwards, so three
         ' nodes give "[a,b,c]" and no nodes give "[]", with no whitespace.
         Dim lSeparator As String = String.Empty

         With pJson
            .Append("[")

            ' This enumerates the underlying list, so adding or removing items from inside a
            ' nested ToJsonString call throws InvalidOperationException.
            For Each lNode In Me
               .Append(lSeparator)
               ' The array may hold Nothing entries, and each one is written as the literal null.
               If lNode Is Nothing Then
                  .Append("null")
               Else
                  lNode.ToJsonString(pJson)
               End If
               lSeparator = ","
            Next

            .Append("]")
         End With
      End Sub

#End Region

#Region " Implements IList "

      '/// <summary>
      '/// Removes all items from this <see cref="JsonArray"/> instance.
      '/// </summary>
      Friend Sub Clear() Implements ICollection(Of JsonNode).Clear
         Me.Items.Clear()
      End Sub

      '/// <summary>
      '/// Adds the specified item to this <see cref="JsonArray"/> instance.
      '/// </summary>
      Friend Sub Add(pNode As JsonNode) Implements ICollection(Of JsonNode).Add
         Me.Items.Add(pNode)
      End Sub

      '/// <summary>
      '/// Adds the specified items to this <see cref="JsonArray"/> instance.
      '/// </summary>
      Friend Sub AddRange(pNodes As IEnumerable(Of JsonNode))
         Me.Items.AddRange(pNodes)
      End Sub

      '/// <summary>
      '/// Inserts the specified item into this <see cref="JsonArray"/> at the specified index.
      '/// </summary>
      Friend Sub Insert(pIndex As Integer, pNode As JsonNode) Implements IList(Of JsonNode).Insert
         Me.Items.Insert(pIndex, pNode)
      End Sub

      '/// <summary>
      '/// Removes the specified item from this <see cref="JsonArray"/> instance.
      '/// </summary>
      Friend Function Remove(pNode As JsonNode) As Boolean Implements ICollection(Of JsonNode).Remove
         Return Me.Items.Remove(pNode)
      End Function

      '/// <summary>
      '/// Removes the item of this <see cref="JsonArray"/> instance at the specified index.
      '/// </summary>
      Friend Sub RemoveAt(pIndex As Integer) Implements IList(Of JsonNode).RemoveAt
         Me.Items.RemoveAt(pIndex)
      End Sub

      '/// <summary>
      '/// Determines the index of the specified item of this <see cref="JsonArray"/> instance.
      '/// </summary>
      '/// <param name="pNode">The node.</param>
      '/// <returns>The index of the item.</returns>
      Friend Function IndexOf(pNode As JsonNode) As Integer Implements IList(Of JsonNode).IndexOf
         Return Me.Items.IndexOf(pNode)
      End Function

      '/// <summary>
      '/// Determines whether this <see cref="JsonArray"/> instance contains the specified item.
      '/// </summary>
      Friend Function Contains(pNode As JsonNode) As Boolean Implements ICollection(Of JsonNode).Contains
         Return Me.Items.Contains(pNode)
      End Function

      '/// <summary>
      '/// Copies the items of this <see cref="JsonArray" /> instance to a one-dimensional <see cref="JsonNode" /> array, starting at the specified array index.
      '/// </summary>
      '/// <param name="pArray">The one-dimensional <see cref="JsonNode" /> array that is the destination of the elements copied from this <see cref="JsonArray"/> instance.</param>
      '/// <param name="pArrayIndex">The zero-based index in <paramref name="pArray" /> at which copying begins.</param>
      Friend Sub CopyTo(pArray() As JsonNode, pArrayIndex As Integer) Implements ICollection(Of JsonNode).CopyTo
         Me.Items.CopyTo(pArray, pArrayIndex)
      End Sub

      '/// <summary>
      '/// Converts this <see cref="JsonArray"/> instance to an array of <see cref="T:Type"/>.
      '/// </summary>
      '/// <typeparam name="T">The element type of the resulting array.</typeparam>
      '/// <returns>The array.</returns>
      Friend Function ToArray(Of T)() As T()
         Dim lList As New List(Of T)
         ' OfType drops Nothing entries and every node that is not a JsonValue, so [1, {}, null,
         ' 2] yields only two elements.
         For Each lValue As JsonValue In Me.OfType(Of JsonValue)()
            If lValue Is Nothing Then
               lList.Add(Nothing)
            Else
               ' Convert.ChangeType throws when the stored value cannot be converted to T.
               lList.Add(CType(Convert.ChangeType(lValue.GetValue(), GetType(T)), T))
            End If
         Next
         Return lList.ToArray()
      End Function

      '/// <summary>
      '/// Converts this <see cref="JsonArray"/> instance to an array of <see cref="T:Type"/>.
      '/// </summary>
      '/// <typeparam name="T">The element type of the resulting array.</typeparam>
      '/// <param name="pPropertyPath">The property path.</param>
      '/// <returns>The array.</returns>
      Friend Function ToArray(Of T)(pPropertyPath As String) As T()
         ' The result holds one element per object that has the property, so non-object items and
         ' objects without the property are skipped.
         Dim lList As New List(Of T)
         ' TryGetProperty overwrites this variable on each pass, and it is read only after a
         ' successful lookup.
         Dim lProperty As JsonProperty = Nothing
         For Each lObject As JsonObject In Me.OfType(Of JsonObject)()
            If lObject IsNot Nothing AndAlso lObject.TryGetProperty(pPropertyPath, lProperty) Then
               If lProperty.Value Is Nothing Then
                  lList.Add(CType(CObj(lProperty.Value), T))
               ElseIf TypeOf lProperty.Value Is JsonValue Then
                  ' This overload casts with CType instead of Convert.ChangeType, so conversions
                  ' that work with the parameterless overload may not work here.
                  lList.Add(CType(lProperty.Value.AsValue().GetValue(), T))
               Else
                  ' Objects and arrays are cast to T as nodes, so T must be a node type compatible
                  ' with the stored value.
                  lList.Add(CType(CObj(lProperty.Value), T))
               End If
            End If
         Next
         Return lList.ToArray()
      End Function

      '/// <summary>
      '/// Returns an enumerator that iterates through the collection.
      '/// </summary>
      '/// <returns>
      '/// An enumerator that can be used to iterate through the collection.
      '/// </returns>
      Private Function GetEnumerator() As IEnumerator(Of JsonNode) Implements IEnumerable(Of JsonNode).GetEnumerator
         Return Me.Items.GetEnumerator()
      End Function

      '/// <summary>
      '/// Returns an enumerator that iterates through a collection.
      '/// </summary>
      '/// <returns>
      '/// An <see cref="System.Collections.IEnumerator"/> object that can be used to iterate through the collection.
      '/// </returns>
      Private Function System_Collections_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
         Return Me.GetEnumerator()
      End Function

#End Region

   End Class

End Namespace
