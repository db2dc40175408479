' Describes an Oracle database datasource as persisted host, port, service name and credential
' properties, and turns them into an Oracle connector. The constructor sets defaults,
' CollectValidationMessages flags the settings that are still empty, and CreateConnector builds a
' TNS descriptor connection string from the same properties. CreateConnector dereferences
' Credentials, so it relies on validation having caught a missing credentials object.
Option Strict On
Option Explicit On
Option Infer Off

Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities


    Friend Class OracleDatabaseDatasource
        Inherits SqlDatasource

        ''' <summary>
        ''' Parameterless constructor for serialization support.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Host = String.Empty
            ' 1521 is the standard Oracle listener port, so a new datasource only needs a port
            ' change for non-default listeners.
            Me.Port = 1521
            Me.ServiceName = String.Empty
            Me.Credentials = Nothing
        End Sub


        <EntityProperty>
        Friend Property Host As String


        <EntityProperty>
        Friend Property Port As Short


        <EntityProperty>
        Friend Property ServiceName As String


        <EntityProperty>
        Friend Property Credentials As Credentials

        Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
            MyBase.CollectValidationMessages(pResult)

            ' Only Host, ServiceName and Credentials are checked here. Port keeps its default unless changed.
            If Me.Host = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Host"))
            If Me.Credentials Is Nothing Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Credentials"))
            If Me.ServiceName = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("ServiceName"))
        End Sub

        ''' <summary>
        ''' Host, Port and ServiceName are inserted into the descriptor text as they are, e.g. Host
        ''' "db01", Port 1521, ServiceName "ORCL" gives
        ''' "...(HOST=db01)(PORT=1521)))(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME=ORCL)));".
        ''' </summary>
        Friend NotOverridable Overrides Function CreateConnector(pIdentity As UserIdentity) As Connectors.DatasourceConnector
            Dim lConnectionString As New System.Text.StringBuilder("Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=" + Me.Host + ")(PORT=" + Me.Port.ToString() + ")))(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME=" + Me.ServiceName + ")));")
            ' AppendKeyValuePair escapes or quotes the user name and password as needed, so
            ' special characters in them cannot break the connection string.
            System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(lConnectionString, "User Id", Me.Credentials.Username)
            System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(lConnectionString, "Password", Me.Credentials.Password.PlainText)
            ' Validate Connection=true makes the Oracle provider check a pooled connection before
            ' handing it out.
            Return New Connectors.Sql.Oracle.OracleDatabaseConnector(Me, lConnectionString.ToString() + ";Validate Connection=true;")
        End Function
    End Class


End Namespace
