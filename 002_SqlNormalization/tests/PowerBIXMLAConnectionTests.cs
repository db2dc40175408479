using System;
using System.Data.CData.PowerBIXMLA;
using EvdeFen.Sql;
using Xunit;

namespace SqlNormalization.Tests
{
    public class PowerBIXMLAConnectionTests
    {
        // Built as the server's PowerBiConnector builds it: OAuth settings location, OEMKey, then the
        // converted datasource settings.
        private const string ConnectorConnectionString =
            "OAuthSettingsLocation=memory://0f1e2d3c;OEMKey=SomeOemKey_v1.0;AuthScheme=AzureServicePrincipal;" +
            "AzureTenant=tenant;OAuthClientId=client;OAuthClientSecret=secret;Workspace=Sales;Dataset=Model1;Logfile=Logs/PowerBi/provider.log";

        [Fact]
        public void Open_WithoutLicence_RefusesWithTheProvidersMessage()
        {
            var connection = new PowerBIXMLAConnection(ConnectorConnectionString);

            var ex = Assert.Throws<DriverException>(() => connection.Open());

            Assert.StartsWith("Could not find a valid license for using ", ex.Message);
            Assert.Contains("[code: G nodeid: ", ex.Message);
            Assert.Equal("LicenseException:G", ex.FindFirstProperty("exception.code"));
            Assert.Equal(System.Data.ConnectionState.Closed, connection.State);
        }

        [Fact]
        public void Open_WithRuntimeKeyThatIsNoLicence_StillRefuses()
        {
            var connection = new PowerBIXMLAConnection(ConnectorConnectionString + ";UseMDX=true;RTK=NOTAKEY");

            var ex = Assert.Throws<DriverException>(() => connection.Open());

            Assert.StartsWith("Could not find a valid license for using ", ex.Message);
        }

        [Fact]
        public void ExecuteReader_AfterRefusedOpen_FailsOnTheClosedConnection()
        {
            var connection = new PowerBIXMLAConnection(ConnectorConnectionString);
            Assert.Throws<DriverException>(() => connection.Open());
            var command = new PowerBIXMLACommand("SELECT TableName, ColumnName FROM sys_tablecolumns", connection);

            var ex = Assert.Throws<InvalidOperationException>(() => command.ExecuteReader());

            Assert.Equal("Cannot execute a command on a closed connection.", ex.Message);
        }
    }
}
