/*
 * Supplies the ADO.NET DbProviderFactory for this provider. Each Create method returns a new
 * instance of the provider's connection, command, parameter, adapter, command builder or
 * connection-string builder type, while the data-source enumerator and code-access permission are
 * unsupported. A static constructor creates the shared Instance and resolves Entity Framework's
 * DbProviderServices type once. GetService compares requests against that type and, on a match,
 * loads the EF6 provider-services assembly and returns its static Instance. GetInformation
 * separately gathers configuration settings into a dictionary for diagnostics, adding some entries
 * according to the platform.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.CData.PowerBIXMLA;
using System.Security;
using System.Security.Permissions;
using SqlNormalization;

namespace System.Data.CData.PowerBIXMLA {

/// <summary>
/// This class represents the implementation of the DbProviderFactory
/// class that applications and other factories use to create instances
/// of provider the implementation of the data source class.</summary>
public class PowerBIXMLAProviderFactory : ProviderFactoryBase, IServiceProvider {
  /// <summary>
  /// The shared factory, created by the static constructor.
  /// </summary>
  public static PowerBIXMLAProviderFactory Instance;
  private static readonly Type dbProviderServicesType;

  static PowerBIXMLAProviderFactory() {
    Instance = new PowerBIXMLAProviderFactory();
    // throwOnError is false, so this is null when the type cannot be found, rather than an
    // exception during type initialization.
    dbProviderServicesType = Type.GetType("System.Data.Common.DbProviderServices, System.Data.Entity, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", false);
  }
  
  #region DbProviderFactory class overrides

  public override DbConnection CreateConnection() {
    return new PowerBIXMLAConnection();
  }

  public override DbCommand CreateCommand() {
    return new PowerBIXMLACommand();
  }

  public override DbConnectionStringBuilder CreateConnectionStringBuilder() {
    return new PowerBIXMLAConnectionStringBuilder();
  }

  public override DbParameter CreateParameter() {
    return new PowerBIXMLAParameter();
  }

  public override DbDataAdapter CreateDataAdapter() {
    return new PowerBIXMLADataAdapter();
  }

  public override DbCommandBuilder CreateCommandBuilder() {
    return new PowerBIXMLACommandBuilder();
  }

  public override DbDataSourceEnumerator CreateDataSourceEnumerator() {
    // This member and CreatePermission both throw NotSupportedException, so callers must not rely
    // on getting source enumeration or permission objects from this factory.
    throw new NotSupportedException();
  }

  public override CodeAccessPermission CreatePermission(PermissionState state) {
    throw new NotSupportedException();
  }
  
  #endregion

  /// <summary>
  /// Collects information about the current provider for inclusion
  /// in diagnostic queries.</summary>
  public static Dictionary<string, string> GetInformation(string platform) {
    Dictionary<string, string> res = new Dictionary<string, string>();
    res.Add("Product", ConnectionSettings2.GetSetting("Product"));
    res.Add("Version", ConnectionSettings2.GetSetting("Version"));
    res.Add("Datasource", ConnectionSettings2.GetSetting("Datasource"));
    res.Add("NodeId", ConnectionSettings2.GetSetting("NodeId"));
    res.Add("HelpURL", ConnectionSettings2.GetSetting("HelpURL"));
    res.Add("SKU", ConnectionSettings2.GetSetting("SKU"));
    res.Add("Location", ConnectionSettings2.GetSetting("Location"));
    res.Add("Environment", ConnectionSettings2.GetSetting("Environment"));
    res.Add("AppCfg", ConnectionSettings2.GetSetting("AppCfg"));
    res.Add("MarketingCategory", ConnectionSettings2.GetSetting("MarketingCategory"));
    res.Add("RealDB", ConnectionSettings2.GetSetting("RealDB"));
    // The platform is compared with StringHelper.EqualsIgnoreCase. For sync, the preferred cache
    // options entry is added, keyed by that option value converted to a string by concatenation,
    // along with two data-sync settings.
    if (StringHelper.EqualsIgnoreCase("sync", platform)) {
      res.Add(global::EvdeFen.Sql.DbOptions.PreferredCacheOptions+"", DataProvider.OptionBuilder.GetConfigAsString(global::EvdeFen.Sql.DbOptions.PreferredCacheOptions));
      res.Add("DataSyncVersion", ConnectionSettings2.GetSetting("DataSyncVersion"));
      res.Add("DataSyncCategory", ConnectionSettings2.GetSetting("DataSyncCategory"));
    }
    // License is added for every platform except cloudhub, enterprisehub and sync. For example,
    // "sync" gets the three sync entries and no License, while any other name, such as "desktop",
    // gets License.
    if (!StringHelper.EqualsIgnoreCase("cloudhub", platform)
        && !StringHelper.EqualsIgnoreCase("enterprisehub", platform)
        && !StringHelper.EqualsIgnoreCase("sync", platform)) {
      res.Add("License", ConnectionSettings2.GetSetting("License"));
    }
    return res;
  }

  #region IServiceProvider support for EF provider services

  /// <summary>
  /// Answers only for the DbProviderServices type resolved at startup; every other request yields
  /// null.
  /// </summary>
  object IServiceProvider.GetService(Type serviceType) {
    object provider = null;
    if (serviceType == dbProviderServicesType) {
      // Assembly.Load throws if no assembly with this exact identity can be loaded, so a matching
      // request works only where that EF6 assembly is deployed.
      Reflection.Assembly asm = Reflection.Assembly.Load("System.Data.CData.PowerBIXMLA.Entities.EF6, Version=25.0.0.40, Culture=neutral, PublicKeyToken=f57f3fbecba6b076");
      Type dbProvider = asm.GetType("System.Data.CData.PowerBIXMLA.PowerBIXMLAProviderServices");
      if(dbProvider != null) {
        // GetField finds only a public field named Instance, and GetValue(null) reads it as a
        // static field. If either the type or the field is missing, the method returns null
        // instead of throwing.
        System.Reflection.FieldInfo instance = dbProvider.GetField("Instance");
        if(instance != null) {
          provider = instance.GetValue(null);
        }
      }
    }
    return provider;
  }

  #endregion

}

} //System.Data.CData.PowerBIXMLA
