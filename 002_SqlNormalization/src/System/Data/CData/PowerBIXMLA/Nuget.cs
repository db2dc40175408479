/*
 * CheckNugetLicense treats any exception from LicenseValidator.GetLicenseDetail as a missing
 * license and shows the MainDialog prompt modally, blocking until it closes.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;
using System.ComponentModel;

namespace System.Data.CData.PowerBIXMLA {
  [Browsable(false)]
  [ComVisible(false)]
  [EditorBrowsable(EditorBrowsableState.Never)]
  public class Nuget {
    public static void CheckNugetLicense(string plat) {
      int line = 0;
      string file = null;
      try {
        SqlNormalization.LicenseValidator.GetLicenseDetail(0, null, ref line, ref file, false);
      } catch (Exception) {
        MainDialog dialog = new MainDialog();
        dialog.ShowDialog();
        dialog.Close();
      }
    }
  }
}
