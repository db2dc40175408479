' Base for generic-object layouts: it holds the owning object and the layout JSON returned by the
' engine and gives path-based read and write access to that JSON. Derived layouts such as
' QsFieldListLayout receive both through the protected constructor and add typed properties over
' it.
Namespace Connectors.QlikSense.Model
Friend MustInherit Class QsGenericObjectLayout
  Implements IQsGenericObjectLayout


#Region "Instantiation"

  Protected Sub New(ByVal pGenericObject As IQsGenericObject, ByVal pLayoutJsonObject As Json.JsonObject)
    _GenericObject = pGenericObject
    _LayoutObject = pLayoutJsonObject
  End Sub

#End Region

#Region "GenericObject"

  Private _GenericObject As IQsGenericObject = Nothing
  Protected ReadOnly Property GenericObject As IQsGenericObject
    Get
      Return _GenericObject
    End Get
  End Property

#End Region

#Region "LayoutObject"

  Private _LayoutObject As Json.JsonObject = Nothing
  Private ReadOnly Property LayoutObject As Json.JsonObject
    Get
      Return _LayoutObject
    End Get
  End Property

  ''' <summary>
  ''' Reads and writes go straight to the JSON object passed to the constructor, so a set changes
  ''' the data held here, and it is gone once the owning object invalidates its cached layout.
  ''' </summary>
  Default Friend Overridable Property Item(pPath As String) As Json.JsonNode
    Get
      Return LayoutObject(pPath)
    End Get
    Set(pValue As Json.JsonNode)
      LayoutObject(pPath) = pValue
    End Set
  End Property

#End Region

#Region "Value Getter"

  Friend Function HasProperty(ByVal pName As String) As Boolean
    Return Me.LayoutObject.HasProperty(pName)
  End Function

  ''' <summary>
  ''' A value at the path that is not a JsonArray makes the DirectCast throw InvalidCastException;
  ''' the same holds for GetObject with JsonObject.
  ''' </summary>
  Friend Function GetArray(ByVal pPath As String, Optional ByVal pDefaultValue As Json.JsonArray = Nothing) As Json.JsonArray
    Return DirectCast(Me.LayoutObject.GetValue(pPath, pDefaultValue), Json.JsonArray)
  End Function

  Friend Function GetObject(ByVal pPath As String, Optional ByVal pDefaultValue As Json.JsonObject = Nothing) As Json.JsonObject
    Return DirectCast(Me.LayoutObject.GetValue(pPath, pDefaultValue), Json.JsonObject)
  End Function

  Friend Function GetBoolean(ByVal pPath As String, Optional ByVal pDefaultValue As Boolean = False) As Boolean
    Return Me.LayoutObject.GetBoolean(pPath, pDefaultValue)
  End Function

  ''' <summary>
  ''' For the numeric getters a default of Nothing is 0.
  ''' </summary>
  Friend Function GetByte(ByVal pPath As String, Optional ByVal pDefaultValue As Byte = Nothing) As Byte
    Return Me.LayoutObject.GetByte(pPath, pDefaultValue)
  End Function

  Friend Function GetInt32(ByVal pPath As String, Optional ByVal pDefaultValue As Integer = Nothing) As Integer
    Return Me.LayoutObject.GetInt32(pPath, pDefaultValue)
  End Function

  Friend Function GetDouble(ByVal pPath As String, Optional ByVal pDefaultValue As Double = Nothing) As Double
    Return Me.LayoutObject.GetDouble(pPath, pDefaultValue)
  End Function

  Friend Function GetString(ByVal pPath As String, Optional ByVal pDefaultValue As String = "") As String
    Return Me.LayoutObject.GetString(pPath, pDefaultValue)
  End Function

#End Region

End Class
End Namespace
