' Pulls out, in the order the engine lists them, the names of the fields that currently have
' selections. The names are kept as an array once the base layout has been built from the same
' JSON.
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model


  Friend Class QsCurrentSelectionLayout
    Inherits QsGenericObjectLayout

#Region "Instance Variables"

#End Region

#Region "Instance Properties"

    Private _SelectedFieldNames As String()
    Friend ReadOnly Property SelectedFieldNames As String()
      Get
        Return _SelectedFieldNames
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(ByVal pCurrentSelection As QsCurrentSelection, ByVal pLayoutJsonObject As JsonObject)
      MyBase.New(pCurrentSelection, pLayoutJsonObject)

      Dim tNames As New List(Of String)
      ' Each entry under qSelectionObject/qSelections adds one qField name, and repeated names are
      ' kept as listed.
      For Each tItem As JsonObject In pLayoutJsonObject.GetArray("qSelectionObject/qSelections")
        tNames.Add(tItem.GetString("qField"))
      Next tItem
      _SelectedFieldNames = tNames.ToArray
      tNames = Nothing

    End Sub

#End Region

  End Class

End Namespace
