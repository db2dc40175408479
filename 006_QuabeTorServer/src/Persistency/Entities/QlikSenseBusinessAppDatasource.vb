' Persisted datasource entity for one Qlik Sense Business app. It stores the tenant URL, API key
' and app ID, all initialised to empty strings, and it adds a non-empty AppId rule to the
' inherited validation. It builds its connector by handing itself to
' QlikSenseBusinessProvider.ConnectToApp.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities

  Friend Class QlikSenseBusinessAppDatasource
    Inherits QlikSenseAppDatasource

#Region "Constructors / Destructors"

    Public Sub New()

      MyBase.New

      Url = String.Empty
      ApiKey = String.Empty
      AppId = String.Empty

    End Sub

#End Region

#Region "Properties"

    <EntityProperty>
    Friend Property Url As String

    <EntityProperty>
    Friend Property ApiKey As String

    <EntityProperty>
    Friend Property AppId As String

#End Region

#Region "Methods"

    Protected Overrides Sub CollectValidationMessages(ByVal pResult As EntityValidationResult)

      ' Base messages are collected first, so the AppId message follows them in the result.
      MyBase.CollectValidationMessages(pResult)

      If AppId = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("AppId"))

    End Sub

    Friend Overrides Function CreateConnector() As DatasourceConnector

      ' Each call lists apps over REST and opens a new engine session, so connectors are not
      ' shared between calls.
      Return QlikSense.QlikSenseBusinessProvider.ConnectToApp(Me)

    End Function

#End Region

  End Class

End Namespace
