' Holds one name/value pair of a JsonObject and writes it as "name":value. The constructor passes
' the value through JsonNode.FromValue, so any .NET value may be given; the name is fixed once
' built, while Value can be replaced.
Imports System.Text

Namespace Json
  Friend Class JsonProperty

    #Region " 'Shared' declarations "

    #End Region

    #Region " Constructors/Destructors "

    Friend Sub New(ByVal pName As String, ByVal pValue As Object)
      MyBase.New()
      _Name = pName
      Me.Value = JsonNode.FromValue(pValue)
    End Sub

    #End Region

    #Region " Private properties "

    #End Region

    #Region " Private methods "

    #End Region

    #Region " Friend properties "

    Private _Name As String = String.Empty
    Friend ReadOnly Property Name As String
      Get
        Return _Name
      End Get
    End Property

    Private _Value As JsonNode = Nothing
    Friend Property Value() As JsonNode
      Get
        Return _Value
      End Get
      Set
        ' The setter stores the node as given, without FromValue; Nothing is allowed and is
        ' written as null.
        _Value = Value
      End Set
    End Property


    #End Region

    #Region " Friend methods "

    Friend Sub ToJsonString(ByVal pJson As StringBuilder)
      With pJson
        .Append(JsonSupporter.GetStringLiteral(Name))
        .Append(":")
        ' If Value is nothing, null value is emitted
        If Value Is Nothing Then .Append("null") Else Value.ToJsonString(pJson)
      End With
    End Sub

    #End Region

  End Class
End Namespace
