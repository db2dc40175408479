' A variable's layout, which captures its dual value at construction from qNum and qText. These
' default to 0 and an empty string when absent.
Namespace Connectors.QlikSense.Model

  Friend Class QsVariableLayout

    Inherits QsGenericObjectLayout

#Region "Properties"

    Friend ReadOnly Property Value As QsDual
      Get
        Return m_Value
      End Get
    End Property
    Private m_Value As QsDual = Nothing

#End Region

#Region "Constructors"

    Friend Sub New(pVariable As QsVariable, pLayoutJsonObject As Json.JsonObject)
      MyBase.New(pVariable, pLayoutJsonObject)
      m_Value = New QsDual(pLayoutJsonObject.GetDouble("qNum", 0), pLayoutJsonObject.GetString("qText", ""))
    End Sub

#End Region

  End Class

End Namespace
