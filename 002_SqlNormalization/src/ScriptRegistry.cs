/*
 * Holds a process-wide table of embedded script documents. The table is keyed first by an
 * upper-cased catalog name and then by an upper-cased script file name, and it sits beside a
 * per-catalog list of string-array rows. The static constructor fills both tables once, before any
 * member is used: it registers the row list first and then one script map of system-table (.RSD)
 * and procedure-like (.RSB) scripts. Callers get an instance only through Default or ForCatalog,
 * which point the instance's fields at the stored map and row list for that catalog. GetScript,
 * HasScript, ReadValues and GetRows then read from those, upper-casing their inputs so that names
 * match in any case.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;

namespace SqlNormalization 
{
  /// <summary>
  /// An instance has no state of its own beyond the two fields that ForCatalog sets, and every
  /// public instance member only reads from them.
  /// </summary>
  internal class ScriptRegistry 
  {
    /// <summary>
    /// Maps the upper-cased catalog key to that catalog's script map. Script names inside the inner
    /// map are also stored upper-cased, which GetScript relies on because it upper-cases the
    /// requested name before looking it up.
    /// </summary>
    private static KeyedMap<string, KeyedMap<string,string>> catalogScripts = new KeyedMap<string, KeyedMap<string,string>>();
    /// <summary>
    /// Maps the catalog key to its row list. ForCatalog reads this table and catalogScripts with
    /// the same upper-cased key, so a catalog registered in one should be registered in the other
    /// under that same form.
    /// </summary>
    private static KeyedMap<string, List<string[]>> catalogRows = new KeyedMap<string, List<string[]>>();

    /// <summary>
    /// Starts as a fresh map that ForCatalog replaces only when the catalog key is known. Otherwise
    /// nothing is ever put into it, so GetScript finds no entries.
    /// </summary>
    private KeyedMap<string,string> scripts = new KeyedMap<string,string>();
    /// <summary>
    /// Declared as List but built as ItemCollection, the same type InitializeRows uses. ForCatalog
    /// replaces it with the catalog's stored list when it finds the key.
    /// </summary>
    private List<string[]> rows = new ItemCollection<string[]>();

    /// <summary>
    /// Private, so instances come only from ForCatalog or Default, which set the fields.
    /// </summary>
    private ScriptRegistry() { 
    }

    /// <summary>
    /// Runs once, before first use of the class. Rows are registered first; the script map is then
    /// put into catalogScripts under the upper-cased catalog key, and each script is added to it
    /// afterwards.
    /// </summary>
    static ScriptRegistry()
    {
      InitializeRows();
      KeyedMap<string,string> scriptMap = new KeyedMap<string,string>();
      catalogScripts.Put("PowerBIXMLA".ToUpperInvariant(), scriptMap);
      
      // Each value is a complete XML script. The .RSD names are system tables whose rsb:info
      // describes columns or inputs, and whose rsb:call or rsb:push names the operation that
      // produces the rows.
      scriptMap.Put("SYS_CATALOGS.RSD", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"sys_catalogs\" description=\"This lists the catalogs available.\" /><rsb:call op=\"powerbixmlaadoListCatalogs\"><rsb:push /></rsb:call></rsb:script>");
      scriptMap.Put("SYS_CONNECT.RSD", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"Sys_Connect\" description=\"This is a system table that you can use to test a connection.\" /><rsb:call op=\"powerbixmlaadoTestConnection\" in=\"_input\"></rsb:call></rsb:script>");
      scriptMap.Put("SYS_DATA.RSD", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"sys_data\" description=\"This is a system table that provides data for AnalysisServices. Do not use this table directly.\" /><rsb:script method=\"GET\"><rsb:call op=\"powerbixmlaadoSelect\" in=\"_input\"><rsb:push /></rsb:call></rsb:script></rsb:script>");
      scriptMap.Put("SYS_INDEXES.RSD", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"Sys_Indexes\" description=\"This is a system table that lists the indexes of the table.\"><attr name=\"IndexName\" desc=\"The name of the index.\" /><attr name=\"ColumnName\" desc=\"The name of the column.\" /><attr name=\"CatalogName\" desc=\"The name of the catalog.\" /><attr name=\"SchemaName\" desc=\"The name of the schema.\" /><attr name=\"TableName\" desc=\"The name of the table.\" /><attr name=\"IsUnique\" xs:type=\"boolean\" desc=\"Indicates whether the index value is unique.\" /><attr name=\"IsPrimary\" xs:type=\"boolean\" desc=\"Indicates whether the column is primary key.\" /><attr name=\"Type\" desc=\"The type of the column.\" /><attr name=\"SortOrder\" desc=\"The order used in the collation of the index.\" /><input name=\"TableName\" desc=\"The name of the table to list indexes for.\" /></rsb:info><rsb:push op=\"coreListIndexes\" /></rsb:script>");
      scriptMap.Put("SYS_SCHEMAS.RSD", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"sys_schemas\" description=\"This lists the schemas available.\"><input name=\"CatalogName\" desc=\"The catalog to retrieve views from.\" /></rsb:info><rsb:call op=\"powerbixmlaadoListCubes\"><rsb:push /></rsb:call></rsb:script>");
      scriptMap.Put("SYS_TABLECOLUMNS.RSD", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"sys_tablecolumns\" description=\"This script lists the table columns.\"><input name=\"TableName\" desc=\"The name of the table to retrieve columns for.\" /><input name=\"CatalogName\" desc=\"The catalog the table is located in.\" /><input name=\"SchemaName\" desc=\"The schema to retrieve views from.\" /></rsb:info><rsb:call op=\"powerbixmlaadoListColumns\"><rsb:push /></rsb:call></rsb:script>");
      scriptMap.Put("SYS_TABLES.RSD", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"sys_tables\" description=\"This lists the available tables.\"><input name=\"CatalogName\" desc=\"The catalog to retrieve views from.\" /><input name=\"SchemaName\" desc=\"The schema to retrieve views from.\" /><input name=\"TableType#\" desc=\"The table type.\" /></rsb:info><rsb:call op=\"powerbixmlaadoListViews\"><rsb:push /></rsb:call></rsb:script>");
      // The .RSB entries act like procedures: rsb:info lists their inputs and outputs, and the
      // trailing call or push names the operation that runs. The OAuth scripts also declare an
      // input named *.
      scriptMap.Put("GETADMINCONSENTURL.RSB", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"GetAdminConsentURL\" description=\"Retrieves the admin consent URL, which must be opened by an administrator of the specified domain to grant your application access. This is required only when using custom OAuth credentials.\"><input name=\"CallbackUrl\" description=\"The URL where the user is redirected after authorizing the application. Must match the Reply URL specified in the Azure AD app settings.\" /><input name=\"State\" description=\"A value sent with the authorization request to maintain the state between the request and callback. Recommended for security purposes.\" /><input name=\"*\" /><output name=\"URL\" desc=\"The admin consent URL that an administrator must open in a browser to authorize the application and generate the verifier token.\" /></rsb:info><rsb:push op=\"powerbixmlaadoGetAdminConsentURL\" /></rsb:script>");
      scriptMap.Put("GETOAUTHACCESSTOKEN.RSB", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"GetOAuthAccessToken\" description=\"Fetches the OAuth Access Token, which is used to authenticate and authorize API calls made to Power BI XMLA.\"><input name=\"AuthMode\" description=\"The type of authentication you are attempting. Use App for a Windows application, or Web for Web-based applications.\" default=\"APP\" /><input name=\"Verifier\" description=\"A verifier returned by the service that must be input to return the access token. Needed only when using the Web auth mode. Obtained by navigating to the URL returned in GetOAuthAuthorizationUrl.\" /><input name=\"CallbackUrl\" description=\"The URL the user will be redirected to after authorizing your application.\" /><input name=\"State\" desc=\"This field indicates any state that may be useful to your application upon receipt of the response. Your application receives the same value it sent, as this parameter makes a round-trip to Dynamics authorization server and back. Uses include redirecting the user to the correct resource in your site, using nonces, and mitigating cross-site request forgery.\" /><input name=\"Prompt\" description=\"Defaults to 'select_account' which prompts the user to select account while authenticating. Set to 'None', for no prompt, 'login' to force user to enter their credentials or 'consent' to trigger the OAuth consent dialog after the user signs in, asking the user to grant permissions to the app.\" /><input name=\"*\" /><output name=\"OAuthAccessToken\" description=\"The OAuth Access Token.\" /><output name=\"OAuthRefreshToken\" description=\"A token that may be used to obtain a new access token.\" /><output name=\"ExpiresIn\" description=\"The remaining lifetime on the access token.\" /></rsb:info><rsb:call op=\"powerbixmlaadoGetOAuthAccessToken\"><rsb:push /></rsb:call></rsb:script>");
      scriptMap.Put("GETOAUTHAUTHORIZATIONURL.RSB", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"GetOAuthAuthorizationUrl\" description=\"Retrieves the OAuth authorization URL, allowing the client to direct the user's browser to the authorization server and initiate the OAuth process.\"><input name=\"CallbackURL\" description=\"The URL the user will be redirected to after authorizing your application.\" /><input name=\"State\" desc=\"This field indicates any state that may be useful to your application upon receipt of the response. Your application receives the same value it sent, as this parameter makes a round-trip to Dynamics authorization server and back. Uses include redirecting the user to the correct resource in your site, using nonces, and mitigating cross-site request forgery.\" /><input name=\"Prompt\" description=\"Defaults to 'select_account' which prompts the user to select account while authenticating. Set to 'None', for no prompt, 'login' to force user to enter their credentials or 'consent' to trigger the OAuth consent dialog after the user signs in, asking the user to grant permissions to the app.\" /><input name=\"*\" /><output name=\"Url\" description=\"The authorization url that will need to be opened for the user to authorize your app.\" /></rsb:info><rsb:call op=\"powerbixmlaadoGetOAuthAuthorizationURL\"><rsb:push /></rsb:call></rsb:script>");
      // GETOAUTHACCESSTOKEN.RSB calls the same operation, but this script first sets
      // _input.GrantType to REFRESH and authMode to WEB, so that operation receives those values
      // along with the required OAuthRefreshToken input.
      scriptMap.Put("REFRESHOAUTHACCESSTOKEN.RSB", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"RefreshOAuthAccessToken\" description=\"Refreshes an expired OAuth access token to maintain continuous authenticated access to Power BI XMLA resources without requiring reauthorization from the user.\"><input name=\"OAuthRefreshToken\" desc=\"The refresh token returned from the original authorization code exchange.\" required=\"true\" /><input name=\"*\" /><output name=\"OAuthAccessToken\" desc='The new OAuth Access Token returned from the service.' /><output name=\"OAuthRefreshToken\" desc='A token that may be used to obtain a new access token.' /><output name=\"ExpiresIn\" desc='The remaining lifetime on the access token.' /></rsb:info><rsb:set attr=\"_input.GrantType\" value=\"REFRESH\" /><rsb:set attr=\"authMode\" value=\"WEB\" /><rsb:call op=\"powerbixmlaadoGetOAuthAccessToken\"><rsb:push /></rsb:call></rsb:script>");
      // Marked other:ishidden. It pushes the same coreInstallLicense operation as
      // SYS_INSTALLTRIALLICENSE.RSB; the two differ only in their declared inputs, a product key
      // here and name and email there.
      scriptMap.Put("SYS_ACTIVATELICENSE.RSB", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"SYS_ACTIVATELICENSE\" description=\"\" other:ishidden=\"true\"><input name=\"ProductKey\" required=\"true\" desc=\"The product key to be activated.\" /><input name=\"FileLocation\" required=\"true\" desc=\"The location to store the license file.\" /></rsb:info><rsb:push op=\"coreInstallLicense\" /></rsb:script>");
      scriptMap.Put("SYS_CLEARMETADATACACHE.RSB", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"SYS_CLEARMETADATACACHE\" description=\"\" other:ishidden=\"true\"><input name=\"CacheType\" desc=\"The cache type.\" values=\"All,Tables,Views,TableColumns,Procedures,ProcedureParameters\" /><input name=\"Name\" desc=\"The table or procedure name.\" /></rsb:info><rsb:push op=\"coreClearMetadataCache\" /></rsb:script>");
      scriptMap.Put("SYS_INSTALLTRIALLICENSE.RSB", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"SYS_INSTALLTRIALLICENSE\" description=\"\" other:ishidden=\"true\"><input name=\"Name\" required=\"true\" desc=\"The user name.\" /><input name=\"Email\" required=\"true\" desc=\"The user email address.\" /><input name=\"FileLocation\" required=\"true\" desc=\"The location to store the license file.\" /></rsb:info><rsb:push op=\"coreInstallLicense\" /></rsb:script>");
      // Has only an rsb:info block and no call or push, so it declares the NextPageToken extension
      // column without running any operation.
      scriptMap.Put("SYS_EXTENSIONCOLUMNS.RSD", "<rsb:script xmlns:rsb=\"http://www.scripts.example/ns/rsbscript/2\"><rsb:info title=\"sys_extensionColumns\" description=\"A list of extension columns\" other:isinternal=\"true\"><attr name=\"NextPageToken\" xs:type=\"string\" columnsize=\"255\" description=\"The token of the next page data.\" other:extension=\"api_call\" /></rsb:info></rsb:script>");
    }

    /// <summary>
    /// Returns the script text for a file name, or null when the name is null, empty or not
    /// registered for this instance's catalog. The name is upper-cased first, so "sys_tables.rsd"
    /// finds the SYS_TABLES.RSD entry.
    /// </summary>
    public string GetScript(string inputFileName)
    {
      string scriptContent = null;
      if (string.IsNullOrEmpty(inputFileName))
      {
        return scriptContent;
      }
      string name = inputFileName.ToUpperInvariant();
      if (scripts.ContainsKey(name))
      {
        scriptContent = scripts.Get(name);
      }
      return scriptContent;
    }

    /// <summary>
    /// Returns the stored list object itself, not a copy.
    /// </summary>
    public List<string[]> GetRows()
    {
      return rows;
    }

    /// <summary>
    /// True exactly when GetScript would return non-null, so it follows the same null, empty and
    /// case rules.
    /// </summary>
    public bool HasScript(string inputFileName)
    {
      return GetScript(inputFileName) != null;
    }
    
    /// <summary>
    /// Despite the name, this yields the script names (the map's keys, upper-cased as stored), not
    /// the script bodies. The array is sized from Size() up front and filled in the enumerator's
    /// order.
    /// </summary>
    public string[] ReadValues()
    {
      IValueHolder ie = scripts.GetKeyEnumerator();
      string[] keys = new string[scripts.Size()];
      int i = 0;
      while (ie.MoveNext()) {
        keys[i++] = (string)ie.GetValue();
      }
      return keys;
    }

    /// <summary>
    /// Shortcut for the one catalog that the static constructor registers.
    /// </summary>
    public static ScriptRegistry Default()
    {
      return ForCatalog("PowerBIXMLA");
    }

    /// <summary>
    /// Upper-cases the name so the check matches the stored key in any case. A null catalog throws
    /// NullReferenceException at ToUpperInvariant.
    /// </summary>
    public static bool ContainsCatalog(string catalog)
    {
      string key = catalog.ToUpperInvariant();
      return catalogScripts.ContainsKey(key);
    }

    /// <summary>
    /// Returns a new instance for every call, even for an unknown key; in that case the instance
    /// keeps its own initial map and row list rather than failing. A null key throws at
    /// ToUpperInvariant.
    /// </summary>
    public static ScriptRegistry ForCatalog(string key)
    {
      key = key.ToUpperInvariant();
      ScriptRegistry metaProps = new ScriptRegistry();
      if (catalogScripts.ContainsKey(key)) {
        metaProps.scripts = catalogScripts.Get(key);
        // Reads with the same upper-cased key as catalogScripts, so it relies on InitializeRows
        // having registered the rows under that same form.
        metaProps.rows = catalogRows.Get(key);
      }
      return metaProps;
    }

    /// <summary>
    /// Called from the static constructor before the script map is registered. It creates the
    /// catalog's row list, registers it, and hands it to AddCacheMetadata.
    /// </summary>
    private static void InitializeRows() {
      List<string[]> ac = new ItemCollection<string[]>();
      catalogRows.Put(StringHelper.ToUpperKey("PowerBIXMLA"), ac);
      AddCacheMetadata(ac);
    }

    private static void AddCacheMetadata(List<string[]> cacheMetaList) {
    }
  }
}
