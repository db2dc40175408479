' Layout of a field-list object that keeps, besides the raw layout JSON held by the base class,
' the qName of each entry under qFieldList/qItems, extracted once in the constructor and exposed
' as FieldNames.
Imports QuabeTor.Server.Connectors.QlikSense

Namespace Connectors.QlikSense.Model
Friend Class QsFieldListLayout
  Inherits QsGenericObjectLayout

#Region "Constructors"

  Friend Sub New(ByVal pFieldList As QsFieldList, ByVal pLayoutJsonObject As Json.JsonObject)
    MyBase.New(pFieldList, pLayoutJsonObject)
    _FieldNames = pLayoutJsonObject.GetArray("qFieldList/qItems", Nothing).ToArray(Of String)("qName")
  End Sub

#End Region

#Region "FieldNames"

  Private _FieldNames As String() = Nothing
  Friend ReadOnly Property FieldNames As String()
    Get
      Return _FieldNames
    End Get
  End Property

#End Region

End Class
End Namespace
