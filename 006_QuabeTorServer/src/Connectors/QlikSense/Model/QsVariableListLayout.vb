' A variable list's layout, which builds an array of the qName of each entry under
' qVariableList/qItems once, at construction.
Namespace Connectors.QlikSense.Model

  Friend Class QsVariableListLayout

    Inherits QsGenericObjectLayout

#Region "Properties"

    Friend ReadOnly Property VariableNames As String()
      Get
        Return m_VariableNames
      End Get
    End Property
    Private m_VariableNames As String() = Nothing

#End Region

#Region "Constructors"

    Friend Sub New(pVariableList As QsVariableList, pLayoutJsonObject As Json.JsonObject)
      MyBase.New(pVariableList, pLayoutJsonObject)
      m_VariableNames = pLayoutJsonObject.GetArray("qVariableList/qItems").ToArray(Of String)("qName")
    End Sub

#End Region

  End Class

End Namespace
