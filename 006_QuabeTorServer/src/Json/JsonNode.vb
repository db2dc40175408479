' Abstract base of the JSON tree. It turns .NET values into nodes, writes a whole tree into one
' shared StringBuilder, walks slash-separated paths through nested objects, and reads leaf values
' back as typed results with defaults. Every path reader goes through GetNode and then GetValue,
' and the typed readers convert the raw leaf value with Convert or parsing. FromValue and the
' widening operators let plain values be stored wherever a node is expected. The base value
' getters and indexers throw, so only node types that override them can return values or hold
' children.
Imports System.Text

Namespace Json
  Friend MustInherit Class JsonNode

    #Region " 'Shared' declarations "

    ' This factory method creates a JSON node from any .NET value
    Friend Shared Function FromValue(ByVal pValue As Object) As JsonNode
      ' A Nothing input gives no node at all rather than a node holding null.
      If pValue Is Nothing Then
        Return Nothing
      ElseIf TypeOf pValue Is JsonArray Then
        ' Existing arrays and objects are returned as the same instance, so a subtree set into two
        ' places is shared by both.
        Return DirectCast(pValue, JsonArray)
      ElseIf TypeOf pValue Is JsonObject Then
        Return DirectCast(pValue, JsonObject)
      ElseIf TypeOf pValue Is JsonValue Then
        ' A JsonValue is not reused; a node is rebuilt from its raw Value through
        ' JsonValue.FromValue.
        Return JsonValue.FromValue(DirectCast(pValue, JsonValue).Value)
      ElseIf Not TypeOf pValue Is String AndAlso TypeOf pValue Is IEnumerable Then
        Return JsonArray.FromEnumerable(DirectCast(pValue, IEnumerable))
      Else
        Return JsonValue.FromValue(pValue)
      End If
    End Function

    #End Region

    #Region " Constructors/Destructors "

    #End Region

    #Region " Private properties "


    #End Region

    #Region " Private methods "

    #End Region

    #Region " Friend methods "

    Friend MustOverride Sub ToJsonString(ByVal pJson As StringBuilder)

    ' This converts a JSON node (any ancestor derived from this class) to a JSON string
    Friend Function ToJsonString() As String
      Dim lTemp As New StringBuilder
      ' Derived ToJsonString overloads append into the builder they are given (JsonObject passes
      ' it on to each property), so a whole tree is written with one buffer.
      ToJsonString(lTemp)
      Return lTemp.ToString
    End Function

    #End Region

    #Region " Helper methods to get properties by path "

    ' <summary>Concrete members to get typed JSON nodes (all these help to return
    ' the correct object without having to cast manually</summary>
    Friend Function AsObject() As JsonObject
      ' Relies on an implicit narrowing conversion, so calling it on a node of another kind throws
      ' InvalidCastException instead of returning Nothing.
      Return Me
    End Function
    Friend Function AsArray() As JsonArray
      Return Me
    End Function
    Friend Function AsValue() As JsonValue
      Return Me
    End Function

    ' <summary>Gets a JSON node from an indicated JSON path (supported syntax: slash separated
    ' property names, e.g. "prop1/prop2/value")</summary>
    Friend Function GetNode(ByVal pPath As String) As JsonNode
      Dim lCurrentNode As JsonNode = Me

      ' Navigate through the specified path
      For Each lPathSegment As String In pPath.Split("/"c)
        ' A path can only descend through objects, so reaching an array or value before the last
        ' segment yields Nothing. For example, "a/b" on {"a":{"b":1}} returns the node 1, but on
        ' {"a":[1]} it returns Nothing.
        If Not TypeOf lCurrentNode Is JsonObject Then Return Nothing
        ' Each segment is an exact property name, so "a//b" looks up a property named by the empty
        ' text.
        lCurrentNode = lCurrentNode.AsObject()(lPathSegment)
        If lCurrentNode Is Nothing Then Return Nothing
      Next

      ' Return the target node
      Return lCurrentNode
    End Function
    ' <summary>Tries to get a JSON node from an indicated JSON path </summary>
    Friend Function TryGetNode(ByVal pPath As String, ByRef pNode As JsonNode) As Boolean
      ' pNode is always assigned, and it is Nothing when the result is False.
      pNode = GetNode(pPath)
      If pNode Is Nothing Then Return False
      Return True
    End Function

    #End Region

    #Region " Enhanced retrieval methods "

    ' <summary>Value retrieval facilities for nodes that are leaves
    ' (normally value nodes</summary>
    Friend Overridable Function GetValue() As Object
      ' Base version for nodes without a single value; only overriding node types return anything.
      Throw New Exception("JSON nodes of type '" & Me.GetType.Name & "' do not have a value.")
    End Function

    Friend Function GetValue(ByVal pPath As String,
                             Optional ByVal pDefaultValue As Object = Nothing) As Object
      ' A missing path returns the default unchanged, so the typed getters below convert their own
      ' default back to their type.
      Dim lNode As JsonNode = GetNode(pPath)
      If lNode Is Nothing Then Return pDefaultValue
      ' Leaves are unwrapped to their raw .NET value, while object and array nodes are returned as
      ' nodes.
      If TypeOf lNode Is JsonValue Then Return lNode.AsValue.GetValue
      Return lNode
    End Function

    Friend Overridable Function GetBoolean() As Boolean
      Throw New Exception("JSON nodes of type '" & Me.GetType.Name & "' do not have a value.")
    End Function
    Friend Function GetBoolean(ByVal pPath As String,
                               Optional ByVal pDefaultValue As Boolean = False) As Boolean
      ' If the path ends on an object or array node, Convert throws because nodes are not
      ' convertible.
      Return Convert.ToBoolean(GetValue(pPath, pDefaultValue))
    End Function

    Friend Overridable Function GetByte() As Byte
      Throw New Exception("JSON nodes of type '" & Me.GetType.Name & "' do not have a value.")
    End Function
    Friend Function GetByte(ByVal pPath As String,
                            Optional ByVal pDefaultValue As Byte = Nothing) As Byte
      ' Convert.ToByte throws OverflowException when the stored number lies outside 0 to 255.
      Return Convert.ToByte(GetValue(pPath, pDefaultValue))
    End Function

    Friend Overridable Function GetInt16() As Int16
      Throw New Exception("JSON nodes of type '" & Me.GetType.Name & "' do not have a value.")
    End Function
    Friend Function GetInt16(ByVal pPath As String,
                             Optional ByVal pDefaultValue As Int16 = Nothing) As Int16
      Return Convert.ToInt16(GetValue(pPath, pDefaultValue))
    End Function

    Friend Overridable Function GetInt32() As Int32
      Throw New Exception("JSON nodes of type '" & Me.GetType.Name & "' do not have a value.")
    End Function
    Friend Function GetInt32(ByVal pPath As String,
                             Optional ByVal pDefaultValue As Int32 = Nothing) As Int32
      ' JsonParser stores numbers as Decimal, so Convert rounds them to even. For example, 2.5
      ' gives 2, 3.5 gives 4, and 1e10 throws OverflowException.
      Return Convert.ToInt32(GetValue(pPath, pDefaultValue))
    End Function

    Friend Overridable Function GetInt64() As Int64
      Throw New Exception("JSON nodes of type '" & Me.GetType.Name & "' do not have a value.")
    End Function
    Friend Function GetInt64(ByVal pPath As String,
                             Optional ByVal pDefaultValue As Int64 = Nothing) As Int64
      Return Convert.ToInt64(GetValue(pPath, pDefaultValue))
    End Function

    Friend Overridable Function GetSingle() As Single
      Throw New Exception("JSON nodes of type '" & Me.GetType.Name & "' do not have a value.")
    End Function
    Friend Function GetSingle(ByVal pPath As String,
                              Optional ByVal pDefaultValue As Single = Nothing) As Single
      Return Convert.ToSingle(GetValue(pPath, pDefaultValue))
    End Function

    Friend Overridable Function GetDouble() As Double
      Throw New Exception("JSON nodes of type '" & Me.GetType.Name & "' do not have a value.")
    End Function
    Friend Function GetDouble(ByVal pPath As String,
                              Optional ByVal pDefaultValue As Double = Nothing) As Double
      ' A missing path returns the boxed Double default, which the Double check below returns
      ' directly.
      Dim lValue As Object = GetValue(pPath, pDefaultValue)
      Dim lResult As Double = Double.MinValue
      ' The text "NaN" in any letter case maps to Double.NaN, because Double.TryParse would
      ' otherwise depend on the culture's symbol.
      If TypeOf lValue Is String AndAlso lValue.ToString.ToLower = "nan" Then Return Double.NaN
      If TypeOf lValue Is Double Then Return CDbl(lValue)
      ' Other values go through text in the current culture. For example, a parsed Decimal 1.5
      ' becomes "1.5" and then 1.5, while "abc" fails to parse and returns pDefaultValue.
      If Not Double.TryParse(CStr(lValue), lResult) Then Return pDefaultValue Else Return lResult
    End Function

    Friend Overridable Function GetDecimal() As Decimal
      Throw New Exception("JSON nodes of type '" & Me.GetType.Name & "' do not have a value.")
    End Function
    Friend Function GetDecimal(ByVal pPath As String,
                               Optional ByVal pDefaultValue As Decimal = Nothing) As Decimal
      Return Convert.ToDecimal(GetValue(pPath, pDefaultValue))
    End Function

    Friend Overridable Function GetString() As String
      Throw New Exception("JSON nodes of type '" & Me.GetType.Name & "' do not have a value.")
    End Function
    Friend Function GetString(ByVal pPath As String,
                              Optional ByVal pDefaultValue As String = "") As String
      ' The default is "" rather than Nothing, so a missing path yields empty text.
      Return Convert.ToString(GetValue(pPath, pDefaultValue))
    End Function

    Friend Overridable Function GetEnum(Of T As {Structure})() As T
      Throw New Exception("JSON nodes of type '" & Me.GetType.Name & "' do not have a value.")
    End Function
    Friend Function GetEnum(Of T As {Structure})(ByVal pPath As String,
                                                 Optional ByVal pDefaultValue As T = Nothing) As T
      Dim lValue As Object = String.Empty
      Dim lStringValue As String = String.Empty
      ' The Structure constraint still admits non-enum types, so this is checked at run time.
      If Not GetType(T).IsEnum Then Throw New Exception("Type '" & GetType(T).Name & "' is not an enum type.")
      ' Matching is by member name, ignoring case, so numeric text never matches. A missing path
      ' returns the supplied default.
      If GetValue(pPath) Is Nothing Then Return pDefaultValue
      ' The path is walked a second time here, and the value is read as text for comparison
      ' against the member names.
      lStringValue = GetString(pPath)
      For Each lValue In [Enum].GetValues(GetType(T))
        ' Names are compared in lower case, so "RED", "red" and "Red" all match a member named
        ' Red.
        If [Enum].GetName(GetType(T), lValue).ToLower = lStringValue.ToLower Then Return CType(lValue, T)
      Next
      ' Text that is present but matches no member throws instead of returning the default.
      Throw New Exception("Enum '" & GetType(T).Name & "' does not contain value '" & lStringValue & "'.")
    End Function

    Friend Overridable Function GetGuid() As Guid
      Throw New Exception("JSON nodes of type '" & Me.GetType.Name & "' do not have a value.")
    End Function

    Friend Function GetGuid(pPath As String) As Guid
      Dim lStringValue As String
      ' A missing path falls back to the text of Guid.Empty and so returns Guid.Empty; text that
      ' is not in a Guid format makes the constructor throw FormatException.
      lStringValue = GetString(pPath, Guid.Empty.ToString)
      Return New Guid(lStringValue)
    End Function

    ' Specialized retrieval methods for JSON objects
    Friend Function GetNode(ByVal pPath As String,
                            Optional ByVal pDefaultValue As JsonNode = Nothing) As JsonNode
      ' Goes through GetValue, so a found object or array node is returned as is and a missing
      ' path returns pDefaultValue.
      Return DirectCast(GetValue(pPath, pDefaultValue), JsonNode)
    End Function
    Friend Function GetObject(ByVal pPath As String,
                              Optional ByVal pDefaultValue As JsonObject = Nothing) As JsonObject
      ' A path that ends on a node of the other kind throws InvalidCastException instead of
      ' returning the default.
      Return DirectCast(GetValue(pPath, pDefaultValue), JsonObject)
    End Function
    Friend Function GetArray(ByVal pPath As String,
                              Optional ByVal pDefaultValue As JsonArray = Nothing) As JsonArray
      Return DirectCast(GetValue(pPath, pDefaultValue), JsonArray)
    End Function

    #End Region

    #Region " Overload operators "

    ' Overloaded conversion operators to accept .NET 'native' values as property values when
    ' setting the Value of the JsonProperty
    Public Shared Widening Operator CType(ByVal pValue As Boolean) As JsonNode
      ' These conversions let native values be assigned directly, for example obj("a/b") = 5,
      ' which JsonObject's string indexer passes on to SetPropertyValue.
      Return JsonValue.FromValue(pValue)
    End Operator
    Public Shared Widening Operator CType(ByVal pValue As Byte) As JsonNode
      Return JsonValue.FromValue(pValue)
    End Operator
    Public Shared Widening Operator CType(ByVal pValue As Int16) As JsonNode
      Return JsonValue.FromValue(pValue)
    End Operator
    Public Shared Widening Operator CType(ByVal pValue As Int32) As JsonNode
      Return JsonValue.FromValue(pValue)
    End Operator
    Public Shared Widening Operator CType(ByVal pValue As Int64) As JsonNode
      Return JsonValue.FromValue(pValue)
    End Operator
    Public Shared Widening Operator CType(ByVal pValue As Single) As JsonNode
      Return JsonValue.FromValue(pValue)
    End Operator
    Public Shared Widening Operator CType(ByVal pValue As Double) As JsonNode
      Return JsonValue.FromValue(pValue)
    End Operator
    Public Shared Widening Operator CType(ByVal pValue As Decimal) As JsonNode
      Return JsonValue.FromValue(pValue)
    End Operator
    Public Shared Widening Operator CType(ByVal pValue As String) As JsonNode
      Return JsonValue.FromValue(pValue)
    End Operator
    Public Shared Widening Operator CType(ByVal pValue As Guid) As JsonNode
      Return JsonValue.FromValue(pValue)
    End Operator

    ' Overloaded array-like accessors (for JSON arrays and objects)
    Default Friend Overridable Overloads Property Item(ByVal pIndex As Integer) As JsonNode
      Get
        ' Base accessor for nodes that have no indexed children; a node type must override it to
        ' support access by index.
        Throw New Exception("A JSON node cannot be get or set in JSON nodes of type '" & Me.GetType.Name & "'.")
      End Get
      Set(value As JsonNode)
        Throw New Exception("A JSON node cannot be get or set in JSON nodes of type '" & Me.GetType.Name & "'.")
      End Set
    End Property
    Default Friend Overridable Overloads Property Item(ByVal pPath As String) As JsonNode
      Get
        ' JsonObject overrides this with path lookup, so any node type that does not override it
        ' throws on both read and write.
        Throw New Exception("A JSON property cannot be get or set in JSON nodes of type '" & Me.GetType.Name & "'.")
      End Get
      Set(value As JsonNode)
        Throw New Exception("A JSON property cannot be get or set in JSON nodes of type '" & Me.GetType.Name & "'.")
      End Set
    End Property

    #End Region

  End Class
End Namespace
