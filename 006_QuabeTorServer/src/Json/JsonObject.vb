Imports System.Text

Namespace Json
  ''' <summary>
  ''' A JSON object keyed by property name. Paths given to its members are split on "/", so a name
  ''' containing a slash cannot be reached by path.
  ''' </summary>
  Friend Class JsonObject
    Inherits JsonNode

    #Region " 'Shared' declarations "

    ' Parse a JSON string in order to obtain its JsonObject representation
    Friend Shared Function FromJsonString(ByVal pJson As String) As JsonObject
      Dim lParser As JsonParser
      ' These checks give clearer errors than the parser would for input with no characters to
      ' read.
      If pJson Is Nothing Then Throw New Exception("Unable to parse null object as JSON")
      If pJson = String.Empty Then Throw New Exception("Unable to parse zero length string as JSON")
      If pJson.Trim = String.Empty Then Throw New Exception("Unable to parse empty string as JSON")
      lParser = New JsonParser(pJson)
      ' Parse also accepts an array root, but the conversion to JsonObject then throws
      ' InvalidCastException.
      Return lParser.Parse
    End Function

    #End Region

    #Region " Constructors/Destructors "

    ' Default constructor
    Public Sub New()

    End Sub

    #End Region

    #Region " Private properties "

    ''' <summary>
    ''' Keys use the default string comparer, so names are case-sensitive and unique per object.
    ''' </summary>
    Private _PropertiesByName As New Dictionary(Of String, JsonProperty)

    #Region " Array-like JSON property access methods "

    ' Array-like retrieval by path
    Default Friend Overrides Property Item(ByVal pPath As String) As JsonNode
      Get
        Dim lProperty As JsonProperty = Nothing
        ' Returns Nothing both for a missing path and for a property holding JSON null.
        If Not TryGetProperty(pPath, lProperty) Then Return Nothing
        Return lProperty.Value
      End Get
      Set(value As JsonNode)
        ' Setting creates any missing intermediate objects along the path.
        SetPropertyValue(pPath, value)
      End Set
    End Property

    #End Region

    #End Region

    #Region " Private methods "

    #End Region

    #Region " Friend properties "

    Private ReadOnly Property PropertiesByName() As Dictionary(Of String, JsonProperty)
      Get
        Return _PropertiesByName
      End Get
    End Property

    #End Region

    #Region " Friend methods "

    Friend Overrides Sub ToJsonString(ByVal pJson As StringBuilder)
      Dim lSeparator As String = String.Empty
      With pJson
        ' Emit opening brace
        .Append("{")
        ' Emit properties
        For Each lProperty As JsonProperty In GetProperties()
          ' The separator is empty before the first property and a comma afterwards, so no
          ' trailing comma is written.
          .Append(lSeparator)
          lProperty.ToJsonString(pJson)
          ' Change separator to comma
          lSeparator = ","
        Next
        ' Emit closing brace
        .Append("}")
      End With
    End Sub

    #End Region

    #Region " Property retrieval methods "

    Friend Function HasProperty(ByVal pName As String) As Boolean
      ' Checks direct names only; no path is followed.
      Return PropertiesByName.ContainsKey(pName)
    End Function

    ' Enumerates the JSON properties of the current JSON object
    Friend Function GetProperties() As IEnumerable(Of JsonProperty)
      Return PropertiesByName.Values
    End Function

    ' Retrieves a JsonProperty by following a path
    Friend Function GetProperty(ByVal pPath As String) As JsonProperty
      Dim lProperty As JsonProperty = Nothing
      If Not TryGetProperty(pPath, lProperty) Then Throw New Exception("A JSON propert at path '" & pPath & "' does not exist.")
      Return lProperty
    End Function

    ' Tries to retrieve a JsonProperty by following a path
    Friend Function TryGetProperty(ByVal pPath As String, ByRef pProperty As JsonProperty) As Boolean
      Dim lNode As JsonNode = Nothing
      Dim lParentPath As String = String.Empty
      Dim lPropertyName As String = String.Empty

      ' Example: "a/b/c" looks up "c" inside the object found at "a/b". A path without a slash
      ' uses this object.
      lPropertyName = pPath.Split("/"c).Last
      lParentPath = pPath

      ' Check if current path contains sub-nodes
      If lParentPath.Contains("/") Then lNode = GetNode(lParentPath.Substring(0, lParentPath.LastIndexOf("/"))) Else lNode = Me

      ' If path cannot be followed, return False
      If lNode Is Nothing Then Return False
      If Not TypeOf lNode Is JsonObject Then Return False

      ' Get properties from the last JSON object
      With lNode.AsObject
        If Not .HasProperty(lPropertyName) Then Return False
        pProperty = .PropertiesByName(lPropertyName)
      End With

      ' Return True
      Return True
    End Function

    #End Region

    #Region " Property set methods "

    ' Adds/updates a property
    Friend Sub SetProperty(ByVal pProperty As JsonProperty)
      ' The name goes through path handling here, so a slash in it creates nested objects.
      SetPropertyValue(pProperty.Name, pProperty.Value)
    End Sub
    Friend Sub SetPropertyByName(ByVal pProperty As JsonProperty)
      Dim lExistingProperty As JsonProperty = Nothing
      ' A repeated name, such as a duplicate key in parsed text, replaces the earlier value
      ' instead of adding an entry.
      If Not PropertiesByName.TryGetValue(pProperty.Name, lExistingProperty) Then
        ' A new wrapper is stored, but object and array values remain the same instances.
        PropertiesByName.Add(pProperty.Name, New JsonProperty(pProperty.Name, pProperty.Value))
      Else
        lExistingProperty.Value = pProperty.Value
      End If
    End Sub

    ' Adds/updates a property following its path
    Friend Sub SetPropertyValue(ByVal pPath As String, ByVal pValue As Object)
      Dim lPath As String = String.Empty
      Dim lName As String = String.Empty
      Dim lPartialPath As String = String.Empty
      Dim lPathElements() As String = Nothing
      Dim lJsonObject As JsonObject = Nothing
      Dim lJsonSubObject As JsonObject = Nothing
      Dim lParentProperty As JsonProperty = Nothing
      Dim lParentPathElements As New List(Of String)

      ' Get elements of the path
      lPathElements = pPath.Split("/"c)

      ' Get the name of the property and the path to the parent object
      lName = lPathElements.Last

      ' Try get the JSON object of the parent
      lJsonSubObject = Me
      ' Walks every segment but the last. Example: "a/b/c" on {} yields {"a":{"b":{"c":...}}},
      ' while on {"a":5} it throws naming "a".
      For lPathElementIndex As Integer = 0 To lPathElements.Length - 2
        lPartialPath = lPathElements(lPathElementIndex)
        lParentPathElements.Add(lPartialPath)
        ' A missing or null-valued segment is replaced by a new empty object.
        If Not lJsonSubObject.TryGetProperty(lPartialPath, lParentProperty) OrElse lParentProperty.Value Is Nothing Then
          lJsonObject = New JsonObject
          lJsonSubObject.SetPropertyValue(lPartialPath, lJsonObject)
          lJsonSubObject = lJsonObject
        Else
          ' If any element of the path does not resolve to a JSON object, throw exception
          If Not TypeOf lParentProperty.Value Is JsonObject Then Throw New Exception("The value of JSON property at '" & String.Join("/", lParentPathElements) & "' is not a JSON object.")
          lJsonSubObject = lParentProperty.Value.AsObject
        End If
      Next

      ' If the property does not exist, create it. Otherwise, modify its value
      If Not lJsonSubObject.TryGetProperty(lName, lParentProperty) Then
        lJsonSubObject.PropertiesByName.Add(lName, New JsonProperty(lName, pValue))
      Else
        ' Both branches convert the value through JsonNode.FromValue.
        lParentProperty.Value = JsonNode.FromValue(pValue)
      End If

    End Sub

    #End Region

    #Region " Property removal methods "

    Friend Sub RemoveProperty(ByVal pName As String)
      ' No path is followed, and removing an absent name does nothing.
      PropertiesByName.Remove(pName)
    End Sub

    #End Region

  End Class
End Namespace
