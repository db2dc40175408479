' An ordered JSON array node that keeps its child nodes in a private List(Of JsonNode) and exposes
' them through IList(Of JsonNode), with every list member delegating to that list. Arrays can be
' built from node arguments, from parsed JSON text via JsonParser, or from any enumerable whose
' elements are each converted by FromValue. ToJsonString writes the children in list order between
' brackets, and the two ToArray overloads pull typed values back out of JsonValue children or out
' of a named property of JsonObject children.
Imports System.Text
Imports System.Linq
Imports System.Collections.Generic

Namespace Json
Friend Class JsonArray
  Inherits JsonNode
  Implements IList(Of JsonNode)

#Region "Construction"
  ''' <summary>
  ''' With no arguments the array starts empty; otherwise the nodes are appended through Add in
  ''' argument order.
  ''' </summary>
  Friend Sub New(ParamArray pNodes() As JsonNode)
    For Each lNode In pNodes
      Call Add(lNode)
    Next
  End Sub

  ''' <summary>
  ''' All parsing is left to JsonParser; this method adds no handling of its own.
  ''' </summary>
  Friend Shared Function FromJsonString(pJson As String) As JsonArray
    Dim lParser = New JsonParser(pJson)
    Return lParser.Parse()
  End Function

  ''' <summary>
  ''' The input is non-generic, so each element arrives as Object and is appended in enumeration
  ''' order after FromValue converts it.
  ''' </summary>
  Friend Shared Function FromEnumerable(pValues As IEnumerable) As JsonArray
    Dim lJson = New JsonArray()
    For Each lValue In pValues
      lJson.Add(FromValue(lValue))
    Next

    Return lJson
  End Function
#End Region

#Region "Json Conversion"

  ''' <summary>
  ''' The separator is empty before the first item and a comma after it. For items 1, Nothing, 2 the
  ''' output is "[", "1", ",null", ",2", "]", and an empty array gives "[]".
  ''' </summary>
  Friend Overrides Sub ToJsonString(pJson As StringBuilder)
    Dim lArrayItemSeparator As String = String.Empty
    With pJson
      .Append("[")
      For Each lItem In Me
        .Append(lArrayItemSeparator)
        ' Add does not reject Nothing, so empty slots are written as the JSON literal null.
        If (lItem Is Nothing) Then
          .Append("null")
        Else
          lItem.ToJsonString(pJson)
        End If

        lArrayItemSeparator = ","
      Next
      .Append("]")
    End With
  End Sub
#End Region

#Region "IList <JsonNode>"

#Region "Array Items"
  ''' <summary>
  ''' The only storage for the array's children, so index range checks and exceptions come from
  ''' List(Of T).
  ''' </summary>
  Private ReadOnly Property Items As New List(Of JsonNode)

  ''' <summary>
  ''' The setter replaces an existing slot and does not append; the index must be from 0 to Count -
  ''' 1.
  ''' </summary>
  Default Friend Overrides Property Item(pIndex As Integer) As JsonNode Implements IList(Of JsonNode).Item
    Get
      Return Items(pIndex)
    End Get

    Set(value As JsonNode)
      Items(pIndex) = value
    End Set
  End Property
#End Region

#Region "Modify Collection"
  ''' <summary>
  ''' Because this is Private, it can only be read through an ICollection(Of JsonNode) reference.
  ''' </summary>
  Private ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of JsonNode).IsReadOnly
    Get
      Return False
    End Get
  End Property

  Friend Sub Clear() Implements ICollection(Of JsonNode).Clear
    Items.Clear()
  End Sub

  Friend Sub Add(pNode As JsonNode) Implements ICollection(Of JsonNode).Add
    Items.Add(pNode)
  End Sub

  Friend Sub AddRange(pNodes As IEnumerable(Of JsonNode))
    Items.AddRange(pNodes)
  End Sub

  Friend Sub Insert(pIndex As Integer, pNode As JsonNode) Implements IList(Of JsonNode).Insert
    Items.Insert(pIndex, pNode)
  End Sub

  ''' <summary>
  ''' Only the first matching entry is removed, and False is returned when there is no match.
  ''' </summary>
  Friend Function Remove(pNode As JsonNode) As Boolean Implements ICollection(Of JsonNode).Remove
    Return Items.Remove(pNode)
  End Function

  Friend Sub RemoveAt(pIndex As Integer) Implements IList(Of JsonNode).RemoveAt
    Items.RemoveAt(pIndex)
  End Sub
#End Region

#Region "Query Collection"
  Friend Function IndexOf(pNode As JsonNode) As Integer Implements IList(Of JsonNode).IndexOf
    Return Items.IndexOf(pNode)
  End Function

  Friend Function Contains(pNode As JsonNode) As Boolean Implements ICollection(Of JsonNode).Contains
    Return Items.Contains(pNode)
  End Function

  Friend ReadOnly Property Count As Integer Implements ICollection(Of JsonNode).Count
    Get
      Return Items.Count
    End Get
  End Property
#End Region

#Region "Copy"
  Friend Sub CopyTo(pArray() As JsonNode, pArrayIndex As Integer) Implements ICollection(Of JsonNode).CopyTo
    Call Items.CopyTo(pArray, pArrayIndex)
  End Sub

  ''' <summary>
  ''' Only JsonValue children are used, and other node kinds are skipped. Each value goes through
  ''' Convert.ChangeType, so a stored integer 3 with T = String yields "3", and a value that cannot
  ''' be converted throws.
  ''' </summary>
  Friend Function ToArray(Of T)() As T()
    Dim lList = New List(Of T)
    For Each lValueNode In OfType(Of JsonValue)()
      If (lValueNode Is Nothing) Then
        lList.Add(Nothing)
      Else
        lList.Add(CType(Convert.ChangeType(lValueNode.GetValue(), GetType(T)), T))
      End If
    Next

    Return lList.ToArray()
  End Function

  ''' <summary>
  ''' Only JsonObject children that have the property are used. A JsonValue property is unwrapped
  ''' with GetValue, and any other node is cast to T as it stands.
  ''' </summary>
  Friend Function ToArray(Of T)(pPropertyPath As String) As T()
    Dim lList = New List(Of T)
    ' This one variable is reused as the out target, and each TryGetProperty call overwrites it.
    Dim lProperty As JsonProperty = Nothing
    For Each lObject In OfType(Of JsonObject)()
      If (lObject Is Nothing) OrElse (lObject.TryGetProperty(pPropertyPath, lProperty) = False) Then Continue For

      If (lProperty.Value Is Nothing) Then
        lList.Add(CType(CObj(lProperty.Value), T))
      ElseIf (TypeOf (lProperty.Value) Is JsonValue) Then
        lList.Add(CType(lProperty.Value.AsValue.GetValue, T))
      Else
        lList.Add(CType(CObj(lProperty.Value), T))
      End If
    Next

    Return lList.ToArray()
  End Function
#End Region

#Region "Enumeration"
  ''' <summary>
  ''' This returns the backing list's own enumerator, so changing the array while a For Each runs
  ''' makes List(Of T) throw InvalidOperationException.
  ''' </summary>
  Private Function GetEnumerator() As IEnumerator(Of JsonNode) Implements IEnumerable(Of JsonNode).GetEnumerator
    Return Items.GetEnumerator
  End Function

  Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
    Return GetEnumerator()
  End Function
#End Region

#End Region

End Class
End Namespace
