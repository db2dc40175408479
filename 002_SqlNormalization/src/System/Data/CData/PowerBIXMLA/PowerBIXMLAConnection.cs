using System;
using System.Data;
using System.Data.Common;
using SqlNormalization;

namespace System.Data.CData.PowerBIXMLA {
  /// <summary>
  /// A connection to Power BI XMLA. Opening it checks the provider's licence first: an OEMKey on
  /// the caller's allow-list, else a runtime key (RTK) or an installed licence.
  /// </summary>
  public class PowerBIXMLAConnection : DbConnection {
    private string connectionString;
    private ConnectionState state = ConnectionState.Closed;

    public PowerBIXMLAConnection() : this("") {
    }

    public PowerBIXMLAConnection(string connectionString) {
      this.connectionString = connectionString;
    }

    public override string ConnectionString {
      get { return connectionString; }
      set { connectionString = value; }
    }

    public override string Database {
      get { return GetSetting("Dataset") ?? ""; }
    }

    public override string DataSource {
      get { return GetSetting("Workspace") ?? ""; }
    }

    public override string ServerVersion {
      get { return typeof(PowerBIXMLAConnection).Assembly.GetName().Version.ToString(); }
    }

    public override ConnectionState State {
      get { return state; }
    }

    /// <summary>
    /// Throws the provider's licence exception when no licence is found. The provider's session
    /// engine is not in the project, so even a licensed connection can't open here.
    /// </summary>
    public override void Open() {
      if (state == ConnectionState.Open) {
        throw new InvalidOperationException("The connection is already open.");
      }
      if (!LicenseValidator.VerifyCallerAuthorization(GetSetting("OEMKey"))) {
        int daysLeft = -1;
        LicenseValidator.ReadLicenseStatus(typeof(PowerBIXMLAConnection).Assembly.GetName().Version.Major, typeof(PowerBIXMLAConnection), GetSetting("RTK"), false, ref daysLeft);
      }
      throw new NotSupportedException("The provider's session engine is not part of this build.");
    }

    public override void Close() {
      state = ConnectionState.Closed;
    }

    public override void ChangeDatabase(string databaseName) {
      throw new NotSupportedException();
    }

    protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) {
      throw new NotSupportedException();
    }

    protected override DbCommand CreateDbCommand() {
      return new PowerBIXMLACommand(null, this);
    }

    private string GetSetting(string name) {
      DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
      builder.ConnectionString = connectionString;
      object value;
      return builder.TryGetValue(name, out value) ? Convert.ToString(value) : null;
    }
  }
}
