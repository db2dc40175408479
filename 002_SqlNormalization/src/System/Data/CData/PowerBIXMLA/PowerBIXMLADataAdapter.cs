using System;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.PowerBIXMLA {
  /// <summary>
  /// Fills DataTables from a PowerBIXMLACommand's rows.
  /// </summary>
  public class PowerBIXMLADataAdapter : DbDataAdapter {
    public PowerBIXMLADataAdapter() {
    }

    public PowerBIXMLADataAdapter(string selectCommandText, PowerBIXMLAConnection connection) {
      SelectCommand = new PowerBIXMLACommand(selectCommandText, connection);
    }
  }
}
