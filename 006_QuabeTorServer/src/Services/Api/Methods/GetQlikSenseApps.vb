' Lists the Qlik Sense apps reachable through a configured datasource. Execute loads the
' QlikSenseAppDatasource named by DatasourceId. It picks a connector for the datasource's concrete
' kind (desktop, server or SaaS) and asks it for app identifiers. It copies each app's ID, name
' and container name into interop structures.
Imports QuabeTor.Interop
Imports QuabeTor.Server.Connectors.QlikSense
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime

Namespace Services.Api.Methods

  Friend Class GetQlikSenseApps
    Inherits ApiMethod

    Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

    Friend Sub New(pRequest As Http.HttpRequest)
      MyBase.New(pRequest)
    End Sub

    Friend Overrides Function Execute() As IInteropObject
      Dim vApps As IEnumerable(Of Connectors.QlikSense.Model.QsAppIdentifier) = Nothing
      Dim vDatasource As QlikSenseAppDatasource = Nothing
      Dim vInteropApps As New InteropStructureCollection(Of QlikSenseAppStructure)

      ValidateParameters(ParameterValidationType.All, "DatasourceId")

      ' The Id is queried as a list, so a missing datasource gives an empty result that is
      ' reported with the requested ID.
      Dim vDatasources As EntityList(Of Persistency.Entities.QlikSenseAppDatasource) =
        RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.QlikSenseAppDatasource)(
          New EntityPropertyQueryCondition(NameOf(Persistency.Entities.QlikSenseAppDatasource.Id), EntityPropertyQueryOperator.Equals, New Guid(Request.Parameters("DatasourceId")))
        )
      If vDatasources.Count = 0 Then Throw New Exception($"A Qlik Sense datasource with ID '{Request.Parameters("DatasourceId")}' does not exist.")
      vDatasource = vDatasources.Item(0)

      ' Select Case compares the exact runtime type, so each of the three datasource kinds gets
      ' its own connector built from its own settings.
      Select Case vDatasource.GetType
        Case GetType(QlikSenseDesktopAppDatasource)
          ' The desktop connector is built without any datasource settings.
          vApps = New Connectors.QlikSense.QsDesktopConnector().GetAppIdentifiers
        Case GetType(QlikSenseServerAppDatasource)
          With CType(vDatasource, QlikSenseServerAppDatasource)
            ' The account name and password are resolved from the stored credentials through
            ' ServerConfiguration. The default user directory and user ID form the UserIdentity
            ' passed to the connector, together with the JWT private key.
            vApps = New Connectors.QlikSense.QsEoWConnector(
              .Host, .Port, .VirtualProxyPath, .Protocol, ServerConfiguration.GetEffectiveAccountName(.Credentials), ServerConfiguration.GetEffectivePassword(.Credentials), New UserIdentity(.DefaultUserDirectory, .DefaultUserId), .JwtPrivateKeyPem
            ).GetAppIdentifiers
          End With
        Case GetType(QlikSenseSaasAppDatasource)
          With CType(vDatasource, QlikSenseSaasAppDatasource)
            ' The SaaS connector gets the URL, the API key and the JWT key ID, issuer and private
            ' key, with Nothing as its third argument.
            vApps = New Connectors.QlikSense.QsSaasConnector(
             .Url, .ApiKey, Nothing, .JwtKeyId, .JwtIssuer, .JwtPrivateKeyPem
           ).GetAppIdentifiers
          End With
      End Select

      ' Each identifier becomes one structure, in the order the connector returns them.
      For Each vApp As Connectors.QlikSense.Model.QsAppIdentifier In vApps
        vInteropApps.Add(New QlikSenseAppStructure)
        With vInteropApps.Last
          .AppId = vApp.AppId
          .AppName = vApp.Name
          .ContainerName = vApp.ContainerName
        End With
      Next

      Return vInteropApps
    End Function

  End Class

End Namespace
