/*
 * Serves catalog, schema, table, column, index, procedure and function metadata, transaction
 * control, connect/disconnect and DDL by running script files that FindScriptPath locates through
 * the request factory under the given name plus ".rsd". Each public override builds a PropertyBag
 * of inputs, calls ExecuteRequest and turns the returned rows into driver info objects, while the
 * inherited next object is either merged in or used as a fallback when a script is absent. Setting
 * MetadataSources to User skips the scripts for tables, columns, indexes, procedures and
 * functions. Two instance fields carry state between calls: generatingSchemas keeps schema-file
 * generation in GetColumns and Connect from starting again while a round is already running, and
 * supportedMethods is worked out once during ExecuteQuery and then reused. ExecuteQuery sends
 * CREATE, DROP and ALTER TABLE to dedicated helpers and every other statement to sys_data.rsd or
 * sys_call.rsd.
 */
using System;
using System.Collections.Generic;
using Sql = EvdeFen.Sql;

namespace SqlNormalization
{
  /// <summary>
  /// Builds on BaseDataAccess2. Each method treats the inherited next object in one of three ways:
  /// it merges next's results with its own, it uses next only when its own script is missing, or it
  /// hands the call straight to next.
  /// </summary>
  internal class RsbConnection : BaseDataAccess2
  {
    /// <summary>
    /// Holds the row keys passed to the RowKeyExtractor in BuildColumns. InitializeColumnKeys fills
    /// it the first time it is needed, and because the field is static every instance shares it.
    /// </summary>
    static string[] columnKeys = null;
    /// <summary>
    /// Set to true while GetColumns or Connect is generating schema files and reset in their
    /// finally blocks. If GetColumns runs while it is true, it returns its columns straight away
    /// and does not start another round of generation.
    /// </summary>
    bool generatingSchemas = false;
    /// <summary>
    /// A value of -1 means the methods have not been read yet. The first table query that finds
    /// method information in its script definition sets this field, and later table queries on this
    /// instance reuse the value without reading the definition again.
    /// </summary>
    private int supportedMethods = -1;

    /// <summary>
    /// The cast to ConnectionBase throws InvalidCastException if the connection passed in is of any
    /// other type, so such an object fails at construction.
    /// </summary>
    public RsbConnection(Sql.IDataConnection connection, Sql.IDataAccess dataAccess) : base((ConnectionBase)connection, dataAccess) 
    {}

    /// <summary>
    /// Returns null when the request factory has no descriptor for the name with ".rsd" appended.
    /// Otherwise it returns the descriptor's Catalog run through StringHelper.NullToEmpty with the
    /// ".rsd" name as second argument; for example "sys_tables" is looked up as "sys_tables.rsd".
    /// Callers treat a null or empty result as meaning the script does not exist.
    /// </summary>
    private string FindScriptPath(string name) 
    {
      string str = name + ".rsd";
      ObjectDescriptor descriptor = GetRequestFactory().A(str);
      if (descriptor == null) 
      {
        return null;
      }
      return StringHelper.NullToEmpty(descriptor.Catalog, str);
    }

    /// <summary>
    /// When a sys_transaction script exists it alone answers, and next is asked only when there is
    /// no script. The result is true when the script returns no rows, and also when there is
    /// neither a script nor a next object.
    /// </summary>
    public override bool GetAutoCommit()
    {
      string text = FindScriptPath("sys_transaction");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        var trx = new PropertyBag();
        trx.H("Verb", "GETAUTOCOMMIT");
        // The request carries only the Verb GETAUTOCOMMIT. The answer comes from the autocommit
        // field of the first returned row, which is handed to StringHelper.Qc with true as the
        // second argument.
        var rows = ExecuteRequest(null, null, null, 0, text, trx, 0, AuthMode.i);
        if ((rows != null) && (rows.GetCount() > 0))
          return StringHelper.Qc(rows.ItemAt(0).jl("autocommit"), true);
      }
      else if (next != null)
      {
        return next.GetAutoCommit();
      }
      return true;
    }

    /// <summary>
    /// Follows the same pattern as GetAutoCommit. When there is neither a script nor next the call
    /// returns without doing anything and without reporting an error.
    /// </summary>
    public override void SetAutoCommit(bool autoCommit)
    {
      string text = FindScriptPath("sys_transaction");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        var trx = new PropertyBag();
        trx.H("Verb", "SETAUTOCOMMIT");
        // The flag is sent as the lowercase text "true" or "false", not as a boolean value.
        trx.H("AutoCommit", autoCommit ? "true" : "false");
        ExecuteRequest(null, null, null, 0, text, trx, 0, AuthMode.i);
      }
      else if (next != null)
      {
        next.SetAutoCommit(autoCommit);
      }
    }

    /// <summary>
    /// BeginTransaction, CommitTransaction and RollbackTransaction differ only in the Verb text
    /// they send to the same sys_transaction script. When the script exists, next is not told about
    /// the transaction at all.
    /// </summary>
    public override void BeginTransaction()
    {
      string text = FindScriptPath("sys_transaction");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        var trx = new PropertyBag();
        trx.H("Verb", "BEGIN");
        ExecuteRequest(null, null, null, 0, text, trx, 0, AuthMode.i);
      }
      else if (next != null)
      {
        next.BeginTransaction();
      }
    }

    public override void CommitTransaction()
    {
      string text = FindScriptPath("sys_transaction");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        var trx = new PropertyBag();
        trx.H("Verb", "COMMIT");
        ExecuteRequest(null, null, null, 0, text, trx, 0, AuthMode.i);
      }
      else if (next != null)
      {
        next.CommitTransaction();
      }
    }

    public override void RollbackTransaction()
    {
      string text = FindScriptPath("sys_transaction");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        var trx = new PropertyBag();
        trx.H("Verb", "ROLLBACK");
        ExecuteRequest(null, null, null, 0, text, trx, 0, AuthMode.i);
      }
      else if (next != null)
      {
        this.next.RollbackTransaction();
      }
    }

    /// <summary>
    /// No script is consulted here, so a transaction level set through sys_transaction is never
    /// read back. The result is whatever next reports, or -1 when there is no next.
    /// </summary>
    public override int GetIsolationLevel()
    {
      if (next != null)
      {
        return this.next.GetIsolationLevel();
      }
      return -1;
    }

    /// <summary>
    /// The level is checked only when the sys_transaction script exists. Without the script, any
    /// integer is handed unchanged to next.
    /// </summary>
    public override void SetIsolationLevel(int level)
    {
      string text = FindScriptPath("sys_transaction");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        var trx = new PropertyBag();
        trx.H("Verb", "SETISOLATIONLEVEL");
        // Maps System.Data.IsolationLevel values to SQL text; for example Serializable becomes
        // "SERIALIZABLE". Levels such as Chaos or Snapshot reach the default case and throw before
        // any request is sent.
        switch (level) 
        {
              case ((int)System.Data.IsolationLevel.ReadUncommitted):
            trx.H("IsolationLevel", "READ UNCOMMITTED");
            break;
              // Unspecified is deliberately grouped with RepeatableRead, so it is sent as
              // "REPEATABLE READ".
              case ((int)System.Data.IsolationLevel.Unspecified):
              case ((int)System.Data.IsolationLevel.RepeatableRead):
            trx.H("IsolationLevel", "REPEATABLE READ");
            break;
              case ((int)System.Data.IsolationLevel.ReadCommitted):
            trx.H("IsolationLevel", "READ COMMITTED");
            break;
              case ((int)System.Data.IsolationLevel.Serializable):
            trx.H("IsolationLevel", "SERIALIZABLE");
            break;
              default:
            throw DriverExceptionFactory.CreateDriverException(Sql.ErrorSource.RSB, "Feature is not supported.");
        }
        ExecuteRequest(null, null, null, 0, text, trx, 0, AuthMode.i);
      }
      else if (next != null)
      {
        next.SetIsolationLevel(level);
      }
    }

    /// <summary>
    /// Does nothing and does not pass the call on to next.
    /// </summary>
    public override void Reset()
    {}

    /// <summary>
    /// Starts the result with next's catalogs and then appends one CatalogInfo per script row, so
    /// duplicates between the two sources are kept.
    /// </summary>
    public override Sql.CatalogInfo[] GetCatalogs()
    {
      var result = new ItemCollection<Sql.CatalogInfo>();
      if (next != null)
      {
        var catalogInfos = next.GetCatalogs();
        if (catalogInfos != null)
        {
          foreach (var info in catalogInfos)
            result.Add(info);
        }
      }
      // A missing sys_catalogs script throws even if next has already supplied catalogs, so those
      // results are never returned.
      string text = FindScriptPath("sys_catalogs");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        var query = ExecuteRequest(null, null, null, 0, text, null, 0, AuthMode.a);
        if (query != null)
        {
          var arrayItems = new RowKeyExtractor(null);
          using (var rows = query.GetItemEnumerator())
          {
            while (rows.MoveNext())
            {
              var row = rows.Current;
              var catalogName = row.jl("BaseCatalogName");
              // Each catalog also carries the string list that the key extractor, created with a
              // null key set, produces for the row.
              var list = (ItemCollection<string>) arrayItems.S(row);
              result.Add(new Sql.CatalogInfo(catalogName, list));
            }
          }
        }
      } else
        throw DriverExceptionFactory.CreateDriverException(Sql.ErrorSource.RSB, "Invalid object name '{0}'.", "sys_catalogs.rsd");

      return result.ToArrayOf(typeof(Sql.CatalogInfo));
    }

    /// <summary>
    /// Builds its result in the same order as GetCatalogs: next's schemas first, then the rows from
    /// the script.
    /// </summary>
    public override Sql.SchemaInfo[] GetSchemas(string catalogName)
    {
      var result = new ItemCollection<Sql.SchemaInfo>();
      if (next != null)
      {
        var array = next.GetSchemas(catalogName);
        if (array != null)
        {
          foreach (var item in array)
            result.Add(item);
        }
      }

      var text = FindScriptPath("sys_schemas");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        var trx = new PropertyBag();
        // A null catalog name is not sent to the script at all, so the script receives no catalog
        // filter.
        if (catalogName != null)
          trx.H("CatalogName", catalogName);
        var query = ExecuteRequest(null, null, null, 0, text, trx, 0, AuthMode.a);
        if (query != null)
        {
          using (var rows = query.GetItemEnumerator())
          {
            while (rows.MoveNext())
            {
              var item = rows.Current;
              // GetPropertyPairs turns every property of the row whose value is not null into name
              // and value entries that are stored with the schema.
              var pairs = GetPropertyPairs(item);
              result.Add(new Sql.SchemaInfo(
                item.jl("BaseCatalogName")
              , item.jl("BaseSchemaName")
              , pairs));
            }
          }
        }
      } else
        throw DriverExceptionFactory.CreateDriverException(Sql.ErrorSource.RSB, "Invalid object name '{0}'.", "sys_schemas.rsd");

      return result.ToArrayOf(typeof(Sql.SchemaInfo));
    }

    /// <summary>
    /// The sys_tables result takes precedence over next whenever it is not null, even when it is
    /// empty. Next is consulted only when MetadataSources is User or LoadTables found no script;
    /// with neither, an empty array is returned.
    /// </summary>
    public override Sql.TableInfo[] GetTables(string catalogName, string schemaName, string tableName, string[] tableTypes)
    {
      var sources = connection.GetConnectionProperty("MetadataSources");
      var tables = StringHelper.IsKeyMatch(sources, "User") ? null : LoadTables(catalogName, schemaName, tableName, tableTypes);

      return 
        tables != null ? tables :
        next != null ? next.GetTables(catalogName, schemaName, tableName, tableTypes) :
        new Sql.TableInfo[0]
      ;
    }

    /// <summary>
    /// The dummy argument is only passed on to next. Columns come from sys_tablecolumns unless
    /// MetadataSources is User or no script exists, in which case they come from next.
    /// </summary>
    public override Sql.ColumnInfo[] GetColumns(string catalogName, string schemaName, string tableName, string dummy)
    {
      string connectionProperty = connection.GetConnectionProperty("MetadataSources");
      var array = StringHelper.IsKeyMatch(connectionProperty, "User") ? null : LoadTableColumns(catalogName, schemaName, tableName);
      if (array is null)
      {
        if (next != null)
          array = next.GetColumns(catalogName, schemaName, tableName, dummy);
      }

      // This guard makes a nested GetColumns call during generation return its columns without
      // starting another round of generation.
      if (this.generatingSchemas)
      {
        return OrEmpty(array);
      }

      // Records that GetSchemaFiles().n() was called, so that the matching O() call in the finally
      // block runs only in that case.
      var schemaFilesOpened = false;
      try
      {
        this.generatingSchemas = true;
        var connectionProperty2 = connection.GetConnectionProperty("GenerateSchemaFiles");
        var ignoreGenerate = connection.Dj("_ignore_generateschemafiles", false);
        // Generation here happens only when GenerateSchemaFiles is checked against OnUse (Connect
        // checks against OnStart), and it can be turned off with the internal
        // _ignore_generateschemafiles option.
        if ((StringHelper.Qg("OnUse", connectionProperty2)) && (!ignoreGenerate))
        {
          if ((GetSchemaFiles().d() != null))
          {
            GetSchemaFiles().n();
            schemaFilesOpened = true;
          }
          string cat = null;
          string sch = null;
          string tbl = null;
          // Calls GenerateSchemaFile once for each run of consecutive columns that share the same
          // catalog, schema and table. For example, columns T1.a, T1.b, T2.a lead to two calls. A
          // table whose columns are not next to each other is generated once per run.
          foreach (var item in OrEmpty(array))
          {
            if ((!StringHelper.IsKeyMatch(tbl, item.GetTableName())) || (!StringHelper.IsKeyMatch(sch, item.GetSchemaName())) || (!StringHelper.IsKeyMatch(cat, item.GetCatalogName())))
            {
              GenerateSchemaFile(item.GetCatalogName(), item.GetSchemaName(), item.GetTableName());
              cat = item.GetCatalogName();
              sch = item.GetSchemaName();
              tbl = item.GetTableName();
            }
          }
        }
      }
      finally
      {
        if (schemaFilesOpened)
        {
          // Runs even when generation throws, so the n() call made above is always matched by an
          // O() call.
          GetSchemaFiles().O();
        }
        // Reset in the finally block so that an exception during generation does not leave later
        // calls permanently skipping generation.
        generatingSchemas = false;
      }
      return OrEmpty(array);
    }

    static Sql.ColumnInfo[] OrEmpty(Sql.ColumnInfo[] columns)
    {
      return 
        columns != null ? columns : 
        new Sql.ColumnInfo[0]
      ;
    }

    /// <summary>
    /// Has no script; the result comes from next alone. Without next it returns null rather than an
    /// empty array, so callers must handle null.
    /// </summary>
    public override EvdeFen.Sql.PrimaryKeyInfo[] GetPrimaryKeys(string catalogName, string schemaName, string tableName)
    {
      Sql.PrimaryKeyInfo[] result;
      if (next != null)
        result = next.GetPrimaryKeys(catalogName, schemaName, tableName);
      else
        result = null;
      return result;
    }

    /// <summary>
    /// Like GetPrimaryKeys, this returns null when there is no next object.
    /// </summary>
    public override EvdeFen.Sql.ForeignKeyInfo[] GetForeignKeys(string catalogName, string schemaName, string tableName, int scopes)
    {
      Sql.ForeignKeyInfo[] result = null;
      if (next != null)
        result = this.next.GetForeignKeys(catalogName, schemaName, tableName, scopes);
      return result;
    }

    /// <summary>
    /// This is the only source of indexes. Without a sys_indexes script, or when MetadataSources is
    /// User, it throws an unsupported error and next is never asked.
    /// </summary>
    public override EvdeFen.Sql.IndexInfo[] GetIndexes(string catalogName, string schemaName, string tableName)
    {
      var result = new ItemCollection<Sql.IndexInfo>();
      string sources = connection.GetConnectionProperty("MetadataSources");
      string scriptPath = StringHelper.IsKeyMatch(sources, "User") ? null : FindScriptPath("sys_indexes");
      if (!StringHelper.IsNullOrEmpty(scriptPath))
      {
        ItemCollection<IPropertyBag> query = null;
        var inputs = new PropertyBag();
        if (catalogName != null)
        {
          inputs.H("CatalogName", catalogName);
        }
        if (schemaName != null)
        {
          inputs.H("SchemaName", schemaName);
        }
        if (tableName != null)
        {
          inputs.H("TableName", tableName);
        }
        try 
        {
          query = ExecuteRequest(null, null, null, 0, scriptPath, inputs, 0, AuthMode.i);
        } 
        catch (CodedException ex) 
        {
          if (((connection.Dh(Sql.DbOptions.CaseSensitive, false)) && (StringHelper.IsKeyMatch("404", DriverErrors.GetErrorCode(null, ex)))))
          {
            throw DriverErrors.Refine(ex, 
            new Sql.ErrorRecord.Builder().
            WithSource(Sql.ErrorSource.RSB).
            WithMessage(
              ex.GetBaseMessage()+"\r\n"+
              ExceptionMessageBuilder.d("Hint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ConnectionSettings2.DataSourceName)).
              WithProperty("exception.code", "404").
              Build());
          }
          else
            throw;
        }

        // Catalog and schema start from the connection's defaults and are replaced by the row's
        // BaseCatalogName and BaseSchemaName only when the connection supports multiple catalogs
        // or schemas. BaseSchemaName is used only when multiple schemas are supported.
        bool flag2 = connection.EL(Sql.DbOptions.SupportsMultipleSchemas);
        bool flag3 = connection.EL(Sql.DbOptions.SupportsMultipleCatalogs);
        var dictionary = new KeyedMap<string, int>();
        int num = 0;
        using (var rows = query.GetItemEnumerator())
        {
          while (rows.MoveNext())
          {
            var row = rows.Current;
            var str = connection.GetCatalogName();
            var str2 = connection.GetSchemaName();

            if (((flag2) || (flag3)))
            {
              if (row.jl("BaseCatalogName") != null)
              {
                str = row.jl("BaseCatalogName");
              }

              if ((flag2) && (row.jl("BaseSchemaName") != null))
              {
                str2 = row.jl("BaseSchemaName");
              }
            }

            // The tableName parameter is overwritten here and keeps its value for later rows, so a
            // row without TableName takes the table of the row before it, or the requested table
            // if no earlier row named one.
            if (row.jl("TableName") != null)
            {
              tableName = row.jl("TableName");
            }

            var columnNameS = row.jl("ColumnName");
            var indexNameS = row.jl("IndexName");
            // If IndexType is missing or cannot be parsed as a number, 3 is used. A key column is
            // always reported as unique, whatever its IsUnique value says.
            int indexType = StringHelper.ParseInt(row.jl("IndexType"), 3);
            bool flag5 = StringHelper.Qc(row.jl("IsKey"), false);
            bool isUnique = ((flag5) || (StringHelper.Qc(row.jl("IsUnique"), false)));
            // An unnamed index gets a name from FormatIndexName, built from catalog, schema, table
            // and either "PRIMARYKEY" for key columns or the column name, so key columns without
            // an index name share one generated name.
            if (StringHelper.IsNullOrEmpty(indexNameS))
            {
              indexNameS = ConnectionHelpers.FormatIndexName(str, str2, tableName, flag5 ? "PRIMARYKEY" : columnNameS);
            }

            // num is 0 the first time an index name appears; otherwise it is one more than the
            // value dictionary.v returns for that name. It is stored back before the IndexInfo is
            // built and becomes that entry's position within the index.
            if (dictionary.ContainsKey(indexNameS))
            {
              num = dictionary.v(indexNameS) + 1;
            }
            else
            {
              num = 0;
            }

            // When no sort order is given, "A" is used.
            var sortOrderS = row.jl("IndexSortOrder");
            if (sortOrderS is null)
              sortOrderS = "A";
      
            dictionary.v(indexNameS, num);
            result.Add(new Sql.IndexInfo(GetCatalogOrDefault(str), base.GetSchemaOrDefault(str2), tableName, indexNameS, columnNameS, isUnique, flag5, indexType, sortOrderS, num, null));
          }
        }
        return result.ToArrayOf(typeof(Sql.IndexInfo));
      }
      throw DriverErrors.CreateUnsupported(new Sql.ErrorRecord(Sql.ErrorSource.RSB, 0, "Get_indexes is not supported."));
    }

    /// <summary>
    /// Unlike GetCatalogs, this puts the script rows first and appends next's procedures after
    /// them.
    /// </summary>
    public override EvdeFen.Sql.SpInfo[] GetProcedures(string catalogName, string schemaName, string procedureName)
    {
      var list = new ItemCollection<Sql.SpInfo>();
      var sources = connection.GetConnectionProperty("MetadataSources");
      var scriptPath = StringHelper.IsKeyMatch(sources, "User") ? null : FindScriptPath("sys_sps");
      if (!StringHelper.IsNullOrEmpty(scriptPath))
      {
        ItemCollection<IPropertyBag> query = null;
        var inputs = new PropertyBag();
        if (catalogName != null)
          inputs.H("CatalogName", catalogName);
        if (schemaName != null)
          inputs.H("SchemaName", schemaName);
        if (procedureName != null)
          inputs.H("ProcedureName", procedureName);
        try 
        {
          query = ExecuteRequest(null, null, null, 0, scriptPath, inputs, 0, AuthMode.i);
        } 
        catch (CodedException ex) 
        {
          if (((connection.Dh(Sql.DbOptions.CaseSensitive, false)) && (StringHelper.IsKeyMatch("404", DriverErrors.GetErrorCode(null, ex)))))
          {
            throw DriverErrors.Refine(ex, 
            new Sql.ErrorRecord.Builder().
            WithSource(Sql.ErrorSource.RSB).
            WithMessage(
              ex.GetBaseMessage()+"\r\n"+
              ExceptionMessageBuilder.d("Hint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ConnectionSettings2.DataSourceName)).
              WithProperty("exception.code", "404").
              Build());
          }
          else
            throw;
        }

        var arrayItems = new RowKeyExtractor(null);
        using (var rows = query.GetItemEnumerator())
        {
          while (rows.MoveNext())
          {
            var item = rows.Current;
            var catalog = item.jl("BaseCatalogName");
            var schema = item.jl("BaseSchemaName");
            var name = item.jl("ProcedureName");
            var procedureType = item.jl("ProcedureType");
            // A missing or empty ProcedureType is reported as "PROCEDURE".
            if (StringHelper.IsNullOrEmpty(procedureType))
            {
              procedureType = "PROCEDURE";
            }

            var description = item.jl("Description");
            // A row passes the filter when no catalog or schema was requested, when the row does
            // not give one, or when StringSlicer.O accepts the requested value against the row's
            // value. The procedure name is left to the script to filter.
            bool catalogMatches = ((catalogName == null) || (catalog == null) || StringSlicer.O(catalogName, catalog)); 
            bool schemaMatches = ((schemaName == null) || (schema == null) || StringSlicer.O(schemaName, schema));

            if (catalogMatches && schemaMatches)
            {
              var list3 = (ItemCollection<string>) arrayItems.S(item);
              list.Add(new Sql.SpInfo(GetCatalogOrDefault(catalog), base.GetSchemaOrDefault(schema), name, procedureType, description, list3));
            }
          }
        }
      }
      if (next != null)
      {
        var array = next.GetProcedures(catalogName, schemaName, procedureName);
        if (array != null)
        {
          foreach (var item2 in array)
            list.Add(item2);
        }
      }
      return list.ToArrayOf(typeof(Sql.SpInfo));
    }

    /// <summary>
    /// When the script exists its rows are the whole answer; next is asked only when there is no
    /// script.
    /// </summary>
    public override EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalogName, string schemaName, string procedureName)
    {
      string connectionProperty = connection.GetConnectionProperty("MetadataSources");
      string text = StringHelper.IsKeyMatch(connectionProperty, "User") ? null : FindScriptPath("sys_spparams");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        var inputs = new PropertyBag();
        // The description bag is built here, but only the inputs bag is passed to ExecuteRequest.
        var description = BulkCopyRequestFactory.P();
        description.ME("description", "Stored procedure listing from sys script.");
        if (procedureName != null)
        {
          inputs.H("ProcedureName", procedureName);
        }

        if (catalogName != null)
        {
          inputs.H("CatalogName", catalogName);
        }

        if (schemaName != null)
        {
          inputs.H("SchemaName", schemaName);
        }
        ItemCollection<IPropertyBag> query = null;
        try
        {
          query = ExecuteRequest(null, null, null, 0, text, inputs, 0, AuthMode.i);
        }
        catch (CodedException ex)
        {
          if ((connection.Dh(Sql.DbOptions.CaseSensitive, false)) && (StringHelper.IsKeyMatch("404", DriverErrors.GetErrorCode(null, ex))))
          {
            throw DriverErrors.Refine(ex,
            new Sql.ErrorRecord.Builder().
            WithSource(Sql.ErrorSource.RSB).
            WithMessage(ex.GetBaseMessage() + "\r\n" +
              ExceptionMessageBuilder.d("Hint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ConnectionSettings2.DataSourceName)).
              WithProperty("exception.code", "404").
              Build());
          }
          else
            throw;
        }

        int num = 0;
        var list = new ItemCollection<Sql.SpParameterInfo>();
        var arrayItems = new RowKeyExtractor(null);
        using (var rows = query.GetItemEnumerator())
        {
          while (rows.MoveNext())
          {
            var item = rows.Current;
            var cat = item.jl("BaseCatalogName");
            var sch = item.jl("BaseSchemaName");
            var prcname = item.jl("ProcedureName");
            // Rows without a ProcedureName are skipped and do not use up a position number.
            if (StringHelper.IsNullOrEmpty(prcname))
              continue;

            var prmname = item.jl("ParameterName");
            var direction = item.jl("Direction");
            var typename = item.jl("DataTypeName");
            var size = item.jl("ColumnSize");
            // When ColumnSize is missing, the text "2000" is used as the parameter size.
            if (StringHelper.IsNullOrEmpty(size))
              size = "2000";
            var nscale = item.jl("NumericScale");
            var desc = item.jl("Description");
            // IsNullable defaults to true, while IsRequired and IsSensitive default to false when
            // the row leaves them out.
            bool isNullable = StringHelper.Qc(item.jl("IsNullable"), true);
            bool isReq = StringHelper.Qc(item.jl("IsRequired"), false);
            bool isSens = StringHelper.Qc(item.jl("IsSensitive"), false);
            var arrayItems2 = (ItemCollection<string>)arrayItems.S(item);
            // num counts across the whole result and is not reset for each procedure. For example,
            // two procedures with two parameters each get positions 0 to 3.
            list.Add(ColumnFactory.B(GetCatalogOrDefault(cat), base.GetSchemaOrDefault(sch), prcname, prmname, direction, isNullable, isReq, isSens, typename, size, nscale, desc, num++, arrayItems2));
          }
        }
        return list.ToArrayOf(typeof(Sql.SpParameterInfo));
      }
      if (next != null)
        return this.next.GetProcedureParameters(catalogName, schemaName, procedureName);
      return new Sql.SpParameterInfo[0];
    }

    /// <summary>
    /// Works the same way as GetProcedures, with script rows first and next's functions appended,
    /// but every script row gets the type "FUNCTION" and the name comes from FunctionName.
    /// </summary>
    public override EvdeFen.Sql.SpInfo[] GetFunctions(string catalogName, string schemaName, string functionName)
    {
      var list = new ItemCollection<Sql.SpInfo>();
      string connectionProperty = connection.GetConnectionProperty("MetadataSources");
      string text = StringHelper.IsKeyMatch(connectionProperty, "User") ? null : FindScriptPath("sys_functions");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        ItemCollection<IPropertyBag> query = null;
        var inputs = new PropertyBag();
        if (catalogName != null)
        {
          inputs.H("CatalogName", catalogName);
        }

        if (schemaName != null)
        {
          inputs.H("SchemaName", schemaName);
        }

        if (functionName != null)
        {
          inputs.H("FunctionName", functionName);
        }
        try 
        {
          query = ExecuteRequest(null, null, null, 0, text, inputs, 0, AuthMode.i);
        } 
        catch (CodedException ex) 
        {
          if ((connection.Dh(Sql.DbOptions.CaseSensitive, false)) && (StringHelper.IsKeyMatch("404", DriverErrors.GetErrorCode(null, ex))))
          {
            throw DriverErrors.Refine(ex, 
            new Sql.ErrorRecord.Builder().
            WithSource(Sql.ErrorSource.RSB).
            WithMessage(
              ex.GetBaseMessage()+"\r\n"+
              ExceptionMessageBuilder.d("Hint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ConnectionSettings2.DataSourceName)).
              WithProperty("exception.code", "404").
              Build());
          }
          else
            throw;
        }

        var arrayItems = new RowKeyExtractor(null);
        using (var rows = query.GetItemEnumerator())
        {
          while (rows.MoveNext())
          {
            var item = rows.Current;
            var catalog = item.jl("BaseCatalogName");
            var schema = item.jl("BaseSchemaName");
            var name = item.jl("FunctionName");
            var description = item.jl("Description");
            // Uses the same catalog and schema filter as GetProcedures. FunctionName is sent as an
            // input but rows are not checked against it here.
            bool catalogMatches = ((catalogName == null) || (catalog == null) || StringSlicer.O(catalogName, catalog)); 
            bool schemaMatches = ((schemaName == null) || (schema == null) || StringSlicer.O(schemaName, schema));
            if (catalogMatches && schemaMatches)
            {
              var list3 = (ItemCollection<string>)arrayItems.S(item);
              list.Add(new Sql.SpInfo(GetCatalogOrDefault(catalog), base.GetSchemaOrDefault(schema), name, "FUNCTION", description, list3));
            }
          }
        }
      }

      if (next != null)
      {
        var array = next.GetFunctions(catalogName, schemaName, functionName);
        if (array != null)
        {
          foreach (var item2 in array)
            list.Add(item2);
        }
      }

      return list.ToArrayOf(typeof(Sql.SpInfo));
    }

    /// <summary>
    /// Mirrors GetProcedureParameters: the script answers alone, next is used only without a
    /// script, and an empty array is returned when both are absent.
    /// </summary>
    public override EvdeFen.Sql.SpParameterInfo[] GetFunctionParameters(string catalogName, string schemaName, string functionName)
    {
      string connectionProperty = connection.GetConnectionProperty("MetadataSources");
      string text = StringHelper.IsKeyMatch(connectionProperty, "User") ? null : FindScriptPath("sys_functionparameters");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        var inputs = new PropertyBag();
        if (catalogName != null)
        {
          inputs.H("CatalogName", catalogName);
        }

        if (schemaName != null)
        {
          inputs.H("SchemaName", schemaName);
        }

        if (functionName != null)
        {
          inputs.H("FunctionName", functionName);
        }

        ItemCollection<IPropertyBag> query = null;
        try
        {
          query = ExecuteRequest(null, null, null, 0, text, inputs, 0, AuthMode.i);
        }
        catch (CodedException ex)
        {
          if ((connection.Dh(Sql.DbOptions.CaseSensitive, false)) && (StringHelper.IsKeyMatch("404", DriverErrors.GetErrorCode(null, ex))))
          {
            throw DriverErrors.Refine(ex,
            new Sql.ErrorRecord.Builder().
            WithSource(Sql.ErrorSource.RSB).
            WithMessage(
              ex.GetBaseMessage() + "\r\n" +
              ExceptionMessageBuilder.d("Hint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ConnectionSettings2.DataSourceName)).
              WithProperty("exception.code", "404").
              Build());
          }
          else
            throw;
        }

        int num = 0;
        var list = new ItemCollection<Sql.SpParameterInfo>();
        var arrayItems = new RowKeyExtractor(null);
        using (var rows = query.GetItemEnumerator())
        {
          while (rows.MoveNext())
          {
            var item = rows.Current;
            var cat = item.jl("BaseCatalogName");
            var sch = item.jl("BaseSchemaName");
            var funcname = item.jl("FunctionName");
            // Rows without a FunctionName are dropped before they are given a position number.
            if (StringHelper.IsNullOrEmpty(funcname))
              continue;

            var prmname = item.jl("ParameterName");
            var direction = item.jl("Direction");
            var typename = item.jl("DataTypeName");
            var size = item.jl("ColumnSize");
            // Uses the same defaults as for procedure parameters: size "2000" and nullable true.
            if (StringHelper.IsNullOrEmpty(size))
              size = "2000";
            var nscale = item.jl("NumericScale");
            var desc = item.jl("Description");
            bool isNullable = StringHelper.Qc(item.jl("IsNullable"), true);
            bool isReq = StringHelper.Qc(item.jl("IsRequired"), false);
            bool isSens = StringHelper.Qc(item.jl("IsSensitive"), false);
            var arrayItems2 = (ItemCollection<string>)arrayItems.S(item);
            // As for procedures, the position number runs across all functions in the result.
            list.Add(ColumnFactory.B(GetCatalogOrDefault(cat), base.GetSchemaOrDefault(sch), funcname, prmname, direction, isNullable, isReq, isSens, typename, size, nscale, desc, num++, arrayItems2));
          }
        }

        return list.ToArrayOf(typeof(Sql.SpParameterInfo));
      }

      if (next != null)
        return this.next.GetFunctionParameters(catalogName, schemaName, functionName);
      return new Sql.SpParameterInfo[0];
    }

    /// <summary>
    /// Parses the statement and runs CREATE, DROP and ALTER through their helpers; every other
    /// statement goes to a data or call script. A null result, which the DDL helpers return when
    /// there is no sys_tables script, sends the whole statement to next.
    /// </summary>
    public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.IDataStatement statement, EvdeFen.Sql.QueryParameterCollection parameters, int flags)
    {
      Sql.IResultSet iResultSet = null;
      Sql.SQLQuery query = statement.GetQuery();
      Sql.SqlParser query2 = query.GetQuery();
      // Parameters are bound into the parsed query unless OptionFlags.HasOptionTwo(flags) or
      // connection.pF() is true.
      if (!OptionFlags.HasOptionTwo(flags) && !connection.pF())
      {
        ConnectionHelpers.BindStatementParameters(query2, parameters, connection.wM());
      }
      if (query2.GetCreateTable() != null)
      {
        iResultSet = CreateTable(query);
      }
      else if (query2.GetDrop() != null)
      {
        iResultSet = DropTable(query);
      }
      else if (query2.GetAlterTable() != null)
      {
        iResultSet = AlterTable(query);
      }
      else
      {
        int commandType = query.GetCommandType();
        string text = BaseDataAccess2.GetTargetName(query, commandType);
        // A target name that SqlUtilities treats as a deleted-table name is first rewritten by
        // ColumnFactory.n before a script is chosen or the name is sent.
        if (Sql.SqlUtilities.IsDeletedTable(text)) 
        {
          text = ColumnFactory.n(text);
        }

        // Command type 1, when it is not a stored procedure, goes to sys_data.rsd; everything
        // else, including command type 4, goes to sys_call.rsd. Both are joined with the path from
        // connection.Cv().
        bool flag = ((commandType == 1) && (!query2.IsStoredProcedure()));
        string text2;

        if (flag)
          text2 = StringHelper.O(connection.Cv(), "sys_data.rsd");
        else
          text2 = StringHelper.O(connection.Cv(), "sys_call.rsd");

        PropertyBag _dict;
        // Pass-through queries skip parameter binding and table checks and send only the Table
        // input.
        if (ConnectionHelpers.IsPassThroughQuery(connection, query))
          _dict = new PropertyBag();
        else if ((query.GetCommandType() == 4) || query2.IsStoredProcedure())
        {
          ProcedureParameterCollection procedureParameters = null;
          if ((statement is DataStatementBase))
          {
            var dataCmd = (DataStatementBase)statement;
            var execAdapter = dataCmd.GetHandle();
            if ((execAdapter != null) && (execAdapter is StoredProcedureQuery))
            {
              procedureParameters = ((StoredProcedureQuery)execAdapter).GetExecutionFlags();
            }
          }

          // Unless ValidateStoredProcedureParameters is turned off, the call fails early when
          // LookupMetadata finds nothing for the script path with the combined mask.
          if (connection.Dj("ValidateStoredProcedureParameters", true))
          {
            int mask = CacheStore.l | CacheStore.E | CacheStore.D;
            if (LookupMetadata(text2, mask) == null)
            {
              throw DriverExceptionFactory.CreateDriverException(Sql.ErrorSource.RSB, "<{0}> is not a valid stored procedure.", text);
            }
          }

          // Procedure parameters come from the StoredProcedureQuery handle when the statement has
          // one; otherwise null is passed.
          _dict = BindParameters(query, parameters, procedureParameters);
        }
        else
        {
          // A table query whose script cannot be found throws here, so it never falls back to
          // next.
          ObjectDescriptor descriptor = base.GetRequestFactory().A(text2);
          if (descriptor == null)
            throw DriverExceptionFactory.CreateDriverException(Sql.ErrorSource.RSB, "<{0}> is not a valid table.", text);

          // Input arguments are built from the query only when the connection requires them;
          // otherwise the script receives only the Table input.
          if (connection.Dh(Sql.DbOptions.RequiresInputArgs, false))
          {
            _dict = new QueryParameterBuilder(connection).BuildParameters(query, parameters);
          }
          else
          {
            _dict = new PropertyBag();
          }
          // The first table query reads the methods of its own script definition into
          // supportedMethods and then calls CheckTableUpdatability. If the definition carries no
          // method information, the field stays at -1 and the next query tries again.
          if (this.supportedMethods == -1)
          {
            var store = base.GetRequestFactory();
            var scriptDescriptor = store.A(text2);
            var definition = store.d(scriptDescriptor);
            if (definition != null && definition.Ns().H() != null)
            {
              var methods = BulkCopyRequestFactory.P();
              methods.ME("rsb:methods", definition.Ns().H().dmz);
              this.supportedMethods = ParseHttpMethods(methods.jl("rsb:methods"));
              CheckTableUpdatability(query.GetQuery(), this.supportedMethods);
            }
          }
          else
          {
            CheckTableUpdatability(query.GetQuery(), this.supportedMethods);
          }
        }

        // The null check covers a null result from BindParameters; every other branch creates a
        // bag.
        if (_dict != null)
        {
          _dict.H("Table", text);
        }

        iResultSet = base.CreateResultSet(statement, query, parameters, flags, text2, _dict);
      }

      // Next runs the statement only when this class produced no result set.
      if ((iResultSet is null) && (next != null))
      {
        iResultSet = next.ExecuteQuery(statement, parameters, flags);
      }

      return iResultSet;
    }

    /// <summary>
    /// Next is tested first, so a failure in next is raised before this layer's own test runs.
    /// </summary>
    public override void TestConnection()
    {
      if (next != null)
      {
        this.next.TestConnection();
      }
      // A Type configured as TestConnectionOp takes precedence: the request created from it is
      // passed to the store. Without one, the sys_connect script is run, and when that script is
      // also missing the test fails with error code 600.
      var type = (Type)connection.Xb(Sql.DbOptions.TestConnectionOp);
      var request = (type != (Type)null) ? (AuthRequest)StringHelper.xk(type) : null;
      if (request != null) 
      {
        var store = base.GetRequestFactory().G(null, null);
        store.jw(request);
      }
      else
      {
        string text = FindScriptPath("sys_connect");
        if (!StringHelper.IsNullOrEmpty(text))
        {
          ExecuteRequest(null, null, null, 0, text, null, 0, AuthMode.a);
        }
        else
        {
          throw DriverErrors.CreateFromRecord(
            new Sql.ErrorRecord.Builder().
              WithSource(Sql.ErrorSource.RSB).
              WithMessage(ExceptionMessageBuilder.F, "This provider does not support testing connections.").
              WithProperty("exception.code", "600").Build()
          );
        }
      }
    }

    /// <summary>
    /// Next connects first. With connection pooling, sys_connect.rsd runs when either the
    /// StringHelper.W check on the joined path or GetSchemaScope().u passes.
    /// </summary>
    public override void Connect()
    {
      if (next != null)
      {
        this.next.Connect();
      }

      if (connection.EL(Sql.DbOptions.UseConnectionPooling))
      {
        string text = "sys_connect.rsd";
        if ((StringHelper.W(StringHelper.O(connection.Cv(), text))) || GetSchemaScope().u(text))
        {
          string text2 = StringHelper.O(connection.Cv(), text);
          ExecuteRequest(null, null, null, 0, text2, null, 0, AuthMode.a);
        }
      }

      // When GenerateSchemaFiles is checked against OnStart, schema files are generated for all
      // tables and views up front. The generatingSchemas guard stops GetColumns from also
      // generating during this pass.
      if (!generatingSchemas)
      {
        var flag = false;
        try
        {
          this.generatingSchemas = true;
          var connectionProperty = connection.GetConnectionProperty("GenerateSchemaFiles");
          var ignoreGenerate = connection.Dj("_ignore_generateschemafiles", false);
          if ((StringHelper.Qg("OnStart", connectionProperty)) && (!ignoreGenerate))
          {
            if ((GetSchemaFiles().d() != null))
            {
              GetSchemaFiles().n();
              flag = true;
            }

            GenerateAllSchemaFiles(null, null);
          }
        }
        finally
        {
          // As in GetColumns, O() is called only if n() was called, and the guard is cleared even
          // when generation fails.
          if (flag)
          {
            GetSchemaFiles().O();
          }

          this.generatingSchemas = false;
        }
      }
    }

    /// <summary>
    /// Next disconnects first, and any exception it throws propagates. An exception from the
    /// sys_disconnect script is only logged, so a failing script does not stop the disconnect.
    /// </summary>
    public override void Disconnect()
    {
      if (next != null)
      {
        this.next.Disconnect();
      }
      try
      {
        var text = FindScriptPath("sys_disconnect");
        if ((!StringHelper.IsNullOrEmpty(text)))
        {
          var inputs = new PropertyBag();
          ExecuteRequest(null, null, null, 0, text, inputs, 0, AuthMode.n);
        }
      } catch (Exception ex)
      {
        connection.bl(0, LogModule.InfoConnect, ErrorFormatter.K(ex), new object[0]);
      }
    }

    /// <summary>
    /// Forwards unchanged to the base implementation.
    /// </summary>
    protected override Sql.IResultSet CreateResultSet(Sql.IDataStatement statement, Sql.SQLQuery query, Sql.QueryParameterCollection parameters, int flags, string scriptPath, PropertyBag inputs)
    {
      return base.CreateResultSet(statement, query, parameters, flags, scriptPath, inputs);
    }

    /// <summary>
    /// Turns sys_tablecolumns rows into ColumnInfo objects. Visible columns are numbered 0, 1, 2 in
    /// row order, and hidden columns are renumbered afterwards and added at the end. For example,
    /// rows A visible, H hidden, B visible give A=0, B=1, H=2, in the order A, B, H.
    /// </summary>
    public Sql.ColumnInfo[] BuildColumns(string tableName, ItemCollection<IPropertyBag> rows, bool includeHidden)
    {
      var visibleColumns = new ItemCollection<Sql.ColumnInfo>();
      var hiddenColumns = new ItemCollection<Sql.ColumnInfo>();
      int num = 0;
      bool isMultiSchema = connection.EL(Sql.DbOptions.SupportsMultipleSchemas);
      bool isMultiCat = connection.EL(Sql.DbOptions.SupportsMultipleCatalogs);
      bool flag4 = connection.Dj("Normalizeschema", false);
      var str = connection.GetCatalogName();
      var str2 = connection.GetSchemaName();
      // When connection.CR() is true, catalog, schema, table and column names are all uppercased
      // further down.
      bool flag5 = connection.CR();
      InitializeColumnKeys();
      var arrayItems = new RowKeyExtractor(columnKeys);
      var columndefinitionHelper = connection.pJ();
      for (int i = 0; i < rows.GetCount(); i++)
      {
        var row = rows.ItemAt(i);
        // Each entry in the rows passed in is set to null once it has been read, so callers cannot
        // reuse that collection afterwards.
        rows.SetAt(i, null);
        var dataTypeName = row.jl("DataTypeName");
        // If DataTypeName is missing or empty, SystemDataType is used as the type name instead.
        var str3 = StringHelper.IsNullOrEmpty(dataTypeName) ? row.jl("SystemDataType") : dataTypeName;
        var references = row.jl("References");
        var flag7 = !StringHelper.IsNullOrEmpty(references);
        var flag8 = StringHelper.Qc(row.jl("IsKey"), false);
        var flag9 = StringHelper.Qc(row.jl("IsReadOnly"), false);
        var flag10 = StringHelper.Qc(row.jl("IsDBGenerated"), false);
        var flag11 = StringHelper.Qc(row.jl("IsAutoIncrement"), false);
        // Scale is taken from the first of NumericScale, decimal_digits or scale that is present,
        // and precision from NumericPrecision or precision.
        var str4 = row.jl("NumericScale");
        if (str4 == null)
        {
          str4 = row.jl("NumericScale");
        }
        if (str4 == null)
        {
          str4 = row.jl("decimal_digits");
        }
        if (str4 == null)
        {
          str4 = row.jl("scale");
        }
        var str5 = row.jl("NumericPrecision");
        if (str5 == null)
        {
          str5 = row.jl("precision");
        }
        var gz = FilterIgnoredTypes(str3);
        var columnSizeText = row.jl("ColumnSize");
        // A longvarchar column always takes defaultLongVarCharColumnSize. Otherwise a missing or
        // unparsable ColumnSize becomes -1.
        int num3 = StringHelper.IsKeyMatch("longvarchar", str3) ? defaultLongVarCharColumnSize : ((columnSizeText == null) ? -1 : StringHelper.ParseInt(columnSizeText, -1));

        int dataType;
        int columnSize;
        int precision;
        int scale;

        // When FilterIgnoredTypes returns null, the column is reported as a string: precision and
        // scale are 0, the type code is replaced by 16, and the size comes from bo based on the
        // type the column originally had.
        if (gz == null)
        {
          dataType = ColumnFactory.e(str3);
          Sql.ResultDataType resultDataType2;
          try
          {
            // Key columns and columns with References are flagged to bq, and to bo further down.
            // Any failure is rethrown as a driver exception with the RSB source.
            resultDataType2 = columndefinitionHelper.bq(dataType, num3, str5, str4, flag8 || flag7);
          }
          catch (Exception inner2)
          {
            throw DriverErrors.ToOmExceptionFromSource(inner2, Sql.ErrorSource.RSB);
          }
          precision = 0;
          scale = 0;
          gz = "string";
          columnSize = columndefinitionHelper.bo(dataType, resultDataType2.ColumnSize, resultDataType2.Scale, gz, flag8 || flag7);
          dataType = 16;
        }
        else
        {
          dataType = ColumnFactory.e(gz);
          Sql.ResultDataType resultDataType3;
          try
          {
            resultDataType3 = columndefinitionHelper.bq(dataType, num3, str5, str4, flag8 || flag7);
          }
          catch (Exception inner3)
          {
            throw DriverErrors.ToOmExceptionFromSource(inner3, Sql.ErrorSource.RSB);
          }
          columnSize = resultDataType3.ColumnSize;
          precision = resultDataType3.Precision;
          scale = resultDataType3.Scale;
        }
        var isNullableText = row.jl("IsNullable");
        if (isNullableText == null)
        {
          isNullableText = row.jl("is_nullable");
        }
        // A row without IsNullable or is_nullable counts as nullable unless it is a key column.
        bool isProvDbNullVal = StringHelper.Qc(isNullableText, !flag8);
        // A row without IsOwnedByDB gets false for a non-key column and its IsReadOnly value for a
        // key column.
        var nullable_OwnedByDb = StringHelper.Qc(row.jl("IsOwnedByDB"), !flag8 ? false : flag9);
        var flag16 = StringHelper.Qc(row.jl("IsHidden"), false);
        // With Normalizeschema turned on, a non-empty Normalized value that is rejected by
        // StringHelper.Qc, called with true as default, also hides the column.
        if (!flag16 && flag4)
        {
          var str7 = row.jl("Normalized");
          if (!StringHelper.IsNullOrEmpty(str7) && !StringHelper.Qc(str7, true))
          {
            flag16 = true;
          }
        }
        // Hidden columns are dropped unless includeHidden is set; LoadTableColumns always sets it.
        if (!includeHidden && flag16)
        {
          continue;
        }

        // str and str2 are declared outside the loop, so a row without BaseCatalogName or
        // BaseSchemaName takes the values of the row before it rather than the connection default.
        if (isMultiSchema || isMultiCat)
        {
          if (row.jl("BaseCatalogName") != null)
          {
            str = row.jl("BaseCatalogName");
          }
          if (isMultiSchema && row.jl("BaseSchemaName") != null)
          {
            str2 = row.jl("BaseSchemaName");
          }
        }
        var rowTableName = row.jl("TableName");
        // A row without its own TableName uses the tableName argument.
        if (rowTableName == null)
        {
          rowTableName = tableName;
        }
        var colName = row.jl("ColumnName");

        if (flag5)
        {
          if (str != null)
          {
            str = str.ToUpper();
          }

          if (str2 != null)
          {
            str2 = str2.ToUpper();
          }

          if (rowTableName != null)
          {
            rowTableName = rowTableName.ToUpper();
          }

          if (colName != null)
          {
            colName = colName.ToUpper();
          }
        }

        // Only visible columns take a number from num here. Hidden columns are built with ordinal
        // 0 and get their final number in the loop below.
        int ordinal = 0;
        
        if (!flag16)
        {
          ordinal = num++;
        }

        int mgmtype = ColumnFactory.K(gz);
        var description = row.jl("Description");
        var arrayItems2 = (ItemCollection<string>)arrayItems.S(row);
        Sql.ColumnInfo colInfo;

        if (flag16)
        {
          colInfo = new Sql.ColumnInfo(
            0,
            str,
            str2,
            rowTableName,
            colName,
            dataType,
            mgmtype,
            columnSize,
            precision,
            scale,
            flag10,
            nullable_OwnedByDb,
            flag16, 
            isProvDbNullVal,
            flag9,
            flag8,
            flag11,
            description,
            references,
            arrayItems2
          );
          hiddenColumns.Add(colInfo);
        }
        else
        {
          colInfo = new Sql.ColumnInfo(
            ordinal++,
            str,
            str2,
            rowTableName,
            colName,
            dataType,
            mgmtype,
            columnSize,
            precision,
            scale,
            flag10,
            nullable_OwnedByDb,
            flag16, 
            isProvDbNullVal,
            flag9,
            flag8,
            flag11,
            description,
            references,
            arrayItems2
          );
          visibleColumns.Add(colInfo);
        }
      }
      // Hidden columns are rebuilt with ordinals that continue after the last visible column, and
      // then added to the end of the visible list.
      using (var hidden = hiddenColumns.GetItemEnumerator())
      {
        while (hidden.MoveNext())
        {
          var columnInfo2 = hidden.Current;
          var item = EvdeFen.Sql.ColumnInfo.CreateFrom(columnInfo2, num++, columnInfo2.GetCatalogName(), columnInfo2.GetSchemaName(), columnInfo2.GetTableName(), columnInfo2.GetTableAlias(), columnInfo2.GetColumnName(), columnInfo2.GetColumnAlias(), columnInfo2.GetDataType(), columnInfo2.GetBinaryDataType(), columnInfo2.GetColumnSize(), columnInfo2.GetPrecision(), columnInfo2.GetScale(), columnInfo2.GetIsDbGenerated(), columnInfo2.GetIsOwnedByDB(), columnInfo2.GetIsHidden(), columnInfo2.GetIsNullable(), columnInfo2.GetIsReadonly(), columnInfo2.GetIsKey(), columnInfo2.GetIsAutoIncrement(), columnInfo2.GetDescription(), columnInfo2.GetReference());
          visibleColumns.Add(item);
        }
      }
      return visibleColumns.ToArrayOf(typeof(Sql.ColumnInfo));
    }

    /// <summary>
    /// Returns null only when there is no sys_tablecolumns script, which is what makes GetColumns
    /// fall back to next. When connection.pz() is true, no request is sent, and the empty
    /// collection gives an empty, non-null array.
    /// </summary>
    private Sql.ColumnInfo[] LoadTableColumns(string catalogName, string schemaName, string tableName)
    {
      ItemCollection<IPropertyBag> query = new ItemCollection<IPropertyBag>();
      string text = FindScriptPath("sys_tablecolumns");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        var inputs = new PropertyBag();
        if (tableName != null)
        {
          inputs.H("TableName", tableName);
        }

        if (catalogName != null)
        {
          inputs.H("CatalogName", catalogName);
        }

        if (schemaName != null)
        {
          inputs.H("SchemaName", schemaName);
        }

        // The CatalogName, SchemaName and TableName inputs are sent only when they are not null.
        if (query.GetCount() == 0 && !connection.pz())
        {
          try
          {
            query = ExecuteRequest(null, null, null, 0, text, inputs, 0, AuthMode.i);
          }
          catch (CodedException ex)
          {
            if ((connection.Dh(Sql.DbOptions.CaseSensitive, false)) && (StringHelper.IsKeyMatch("404", DriverErrors.GetErrorCode(null, ex))))
            {
              throw DriverErrors.Refine(ex,
              new Sql.ErrorRecord.Builder().
              WithSource(Sql.ErrorSource.RSB).
              WithMessage(
                ex.GetBaseMessage() + "\r\n" +
                ExceptionMessageBuilder.d("Hint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ConnectionSettings2.DataSourceName)).
                WithProperty("exception.code", "404").
                Build());
            }
            else
              throw;
          }
        }

        // Passes true so that hidden columns are included; they are placed after the visible ones.
        return this.BuildColumns(tableName, query, true);
      }
      return null;
    }

    /// <summary>
    /// Returns null without a sys_tables script. Otherwise the result is never null, even when no
    /// rows match, so GetTables does not fall back to next.
    /// </summary>
    private Sql.TableInfo[] LoadTables(string catalogName, string schemaName, string tableName, string[] type)
    {
      string text = FindScriptPath("sys_tables");
      if (!StringHelper.IsNullOrEmpty(text))
      {
        var inputs = new PropertyBag();
        if (catalogName != null)
        {
          inputs.H("CatalogName", catalogName);
        }

        if (schemaName != null)
        {
          inputs.H("SchemaName", schemaName);
        }

        if (tableName != null)
        {
          inputs.H("TableName", tableName);
        }

        if (type != null)
        {
          // Requested table types are sent as a list and also checked against each row below.
          inputs.H("TableType", new List<string>(type));
        }

        ItemCollection<IPropertyBag> query = null;
        var result = new ItemCollection<Sql.TableInfo>();
        if (query == null || query.GetCount() < 1)
        {
          try
          {
            query = ExecuteRequest(null, null, null, 0, text, inputs, 0, AuthMode.i);
          }
          catch (CodedException ex)
          {
            if ((connection.Dh(Sql.DbOptions.CaseSensitive, false)) && (StringHelper.IsKeyMatch("404", DriverErrors.GetErrorCode(null, ex))))
            {
              throw DriverErrors.Refine(ex,
              new Sql.ErrorRecord.Builder().
              WithSource(Sql.ErrorSource.RSB).
              WithMessage(
                ex.GetBaseMessage() + "\r\n" +
                ExceptionMessageBuilder.d("Hint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ConnectionSettings2.DataSourceName)).
                WithProperty("exception.code", "404").
                Build());
            }
            else
              throw;
          }
        }
        var skipGetDeleted = new PropertyBag();
        // Builds a lookup of the ReplicationSkipGetDeleted table names, each lowercased, to check
        // each row's table name against below.
        foreach (var item in connection.gS(Sql.DbOptions.ReplicationSkipGetDeleted))
        {
          skipGetDeleted.H(item.ToLower(), true);
        }
        var extractor = new RowKeyExtractor(null);
        using (var rows = query.GetItemEnumerator())
        {
          while (rows.MoveNext())
          {
            var row = rows.Current;
            var TableType = row.jl("TableType");
            // When types were requested, a row with no TableType, or one that StringHelper.QB does
            // not match against the requested types, is dropped.
            if (type != null)
            {
              if (StringHelper.IsNullOrEmpty(TableType) || !StringHelper.QB(type, TableType))
              {
                continue;
              }
            }
            var BaseCatalogName = row.jl("BaseCatalogName");
            var BaseSchemaName = row.jl("BaseSchemaName");
            var TableName = row.jl("TableName");
            var Description = row.jl("Description");
            bool IsHidden = StringHelper.Qc(row.jl("IsHidden"), false);
            // Uses the same catalog and schema filter as GetProcedures: a row that leaves out a
            // name always passes.
            bool b3 = catalogName == null || BaseCatalogName == null || StringSlicer.O(catalogName, BaseCatalogName);
            bool b4 = schemaName == null || BaseSchemaName == null || StringSlicer.O(schemaName, BaseSchemaName);
          
            if (b3 && b4)
            {
              // SupportGetDeleted defaults to true and is turned off for tables whose key from
              // StringHelper.fb is in the skip lookup. The adjusted value is passed to row.ME as
              // "true" or "false" before the extractor reads the row.
              var flag5 = StringHelper.Qc(row.jl("SupportGetDeleted"), true);
              if (flag5)
              {
                var str6 = StringHelper.fb(TableName);
                if (skipGetDeleted.ContainsKey(str6))
                {
                  flag5 = false;
                }
              }
              row.ME("SupportGetDeleted", flag5 ? "true" : "false");
              var keys = (ItemCollection<string>)extractor.S(row);
              result.Add(new Sql.TableInfo(GetCatalogOrDefault(BaseCatalogName), base.GetSchemaOrDefault(BaseSchemaName), TableName, TableType, null, Description, IsHidden, keys));
            }
          }
        }
        return result.ToArrayOf(typeof(Sql.TableInfo));
      }
      return null;
    }

    /// <summary>
    /// Returns null without a sys_tables script, which lets ExecuteQuery hand the statement to
    /// next.
    /// </summary>
    private Sql.IResultSet CreateTable(Sql.SQLQuery query)
    {
      var query2 = query.GetQuery();
      string text = FindScriptPath("sys_tables");
      if (StringHelper.IsNullOrEmpty(text))
      {
        return null;
      }
      var createTable = query2.GetCreateTable();
      var inputs =  new PropertyBag();
      inputs.H("table", createTable.GetTableName());
      inputs.H("query", query2.GetOriginal());
      // Column definitions are added as parallel lists next to the table name and the original SQL
      // text.
      AddColumnDefinitions(inputs, createTable.GetColumnDefinitions(), false);
      var flag = false;
      // Passing "create" to connection.XD skips both checks below: the supported-methods check and
      // the table-exists check.
      if (connection.XD("create"))
      {
        flag = true;
      }
      if (!flag)
      {
        var rsd = LoadMetadataRecords(text, true);
        var firstRecord = rsd.ItemAt(0);
        string text2 = firstRecord.jl("info:methods");
        // CREATE TABLE requires "post" among the first record's info:methods, compared
        // case-insensitively.
        if (((text2 == null) || (!text2.ToLower().Contains("post"))))
        {
          throw DriverExceptionFactory.CreateDriverException(Sql.ErrorSource.RSB, "The query cannot be executed: [CREATE TABLE] is not supported.");
        }

        // The existing-table check passes only the table name; catalog and schema are null here,
        // unlike DROP and ALTER.
        var schemaTable = connection.S(null, null, createTable.GetTableName());
        if (schemaTable.v() > 0)
        {
          // With IF NOT EXISTS, an existing table gives an empty result set with no columns
          // instead of an error.
          if (createTable.GetCreateIfNotExists())
          {
            return new ResultSetBuilder(connection, null).WithColumns(new Sql.ColumnInfo[0], new ItemList2<DataTypeList>()).GetResultSet();
          }
          throw DriverExceptionFactory.CreateDriverException(Sql.ErrorSource.RSB, "The table [{0}] already exists.", createTable.GetTableName());
        }
      }
      // A separate statement wraps the parsed query for the request and is closed in the finally
      // block even if the script fails. On success the result reports a row count of 0.
      var dataStatement = new DataStatementBase(connection, new Sql.SQLQuery(query2, 1, null, null));
      Sql.IResultSet resultSet;
      try
      {
        ExecuteRequest(dataStatement, dataStatement.GetQuery(), null, 0, text, inputs, 1, AuthMode.c);
        resultSet = new ResultSetBuilder(connection, null).WithRowCount(0).GetResultSet();
      }
      finally
      {
        dataStatement.Close();
      }
      return resultSet;
    }

    /// <summary>
    /// Follows the same flow as CreateTable, but requires "delete" among the methods and checks
    /// existence using the parsed catalog, schema and name.
    /// </summary>
    private Sql.IResultSet DropTable(Sql.SQLQuery query)
    {
      var query2 = query.GetQuery();
      var scriptPath = FindScriptPath("sys_tables");
      if (StringHelper.IsNullOrEmpty(scriptPath))
      {
        return null;
      }
      var drop = query2.GetDrop();
      var inputs = new PropertyBag();
      inputs.H("table", drop.GetTableName());
      inputs.H("query", query2.GetOriginal());
      var shouldSendCmd = false;
      if (connection.XD("drop"))
      {
        shouldSendCmd = true;
      }
      if (!shouldSendCmd)
      {
        var rsd = LoadMetadataRecords(scriptPath, true);
        var firstRecord = rsd.ItemAt(0);
        string text2 = firstRecord.jl("info:methods");
        if (text2 == null || !text2.ToLower().Contains("delete"))
        {
          throw DriverExceptionFactory.CreateDriverException(Sql.ErrorSource.RSB, "The query cannot be executed: [DROP TABLE] is not supported.");
        }
        var table = drop.GetTable();

        var schemaTable = connection.S(table.GetCatalog(), table.GetSchema(), table.GetName());
        if (schemaTable.v() <= 0)
        {
          // With IF EXISTS, a missing table gives a result with row count -1 instead of an error.
          if (drop.GetDropIfExist())
          {
            return new ResultSetBuilder(connection, null).WithRowCount(-1).GetResultSet();
          }
          throw DriverExceptionFactory.CreateDriverException(Sql.ErrorSource.RSB, "The table [{0}] does not exist.", drop.GetTableName());
        }
      }
      var dataStatement = new DataStatementBase(connection, new Sql.SQLQuery(query2, 1, null, null));
      Sql.IResultSet resultSet;
      try
      {
        ExecuteRequest(dataStatement, dataStatement.GetQuery(), null, 0, scriptPath, inputs, 3, AuthMode.c);
        resultSet = new ResultSetBuilder(connection, null).WithRowCount(0).GetResultSet();
      }
      finally
      {
        dataStatement.Close();
      }
      return resultSet;
    }

    /// <summary>
    /// Unlike CreateTable and DropTable, this finds sys_tables.rsd from the connection.Cv() path
    /// and the schema scope instead of FindScriptPath, and returns null when neither check passes.
    /// </summary>
    private Sql.IResultSet AlterTable(Sql.SQLQuery query)
    {
      var query2 = query.GetQuery();
      string text = "sys_tables.rsd";
      string filepath = StringHelper.O(connection.Cv(), text);
      if (!StringHelper.W(filepath) && !GetSchemaScope().u(text))
      {
        return null;
      }
      var alterTable = query2.GetAlterTable();
      var inputs = new PropertyBag();
      inputs.H("table", alterTable.GetTableName());
      inputs.H("query", query2.GetOriginal());
      var alterTableAction = alterTable.GetAlterTableAction();
      // Any alter option other than the three listed leaves alteroption unset, and the request is
      // sent anyway.
      switch (alterTableAction.GetAlterOption())
      {
            case EvdeFen.Sql.SqlAlterOptions.ADD_COLUMN:
          inputs.H("alteroption", "ADD COLUMN");
          break;
            case EvdeFen.Sql.SqlAlterOptions.ALTER_COLUMN:
          inputs.H("alteroption", "ALTER COLUMN");
          break;
            case EvdeFen.Sql.SqlAlterOptions.DROP_COLUMN:
          inputs.H("alteroption", "DROP COLUMN");
          break;
      }
      AddColumnDefinitions(inputs, alterTableAction.GetColumnDefinitions(), alterTableAction.GetAlterOption() == EvdeFen.Sql.SqlAlterOptions.DROP_COLUMN);
      bool flag = false;
      if (connection.XD("alter"))
      {
        flag = true;
      }
      if (!flag)
      {
        var rsd = LoadMetadataRecords(text, true);
        var firstRecord = rsd.ItemAt(0);
        string text2 = firstRecord.jl("info:methods");
        // ALTER TABLE requires "merge" among the first record's info:methods.
        if (((text2 == null) || (!text2.ToLower().Contains("merge"))))
        {
          throw DriverExceptionFactory.CreateDriverException(Sql.ErrorSource.RSB, "The query cannot be executed: [ALTER TABLE] is not supported.");
        }
        var table = alterTable.GetTable();

        var schemaTable = connection.S(table.GetCatalog(), table.GetSchema(), table.GetName());
        if (schemaTable.v() <= 0)
        {
          // With IF EXISTS, a missing table gives an empty result set with no columns, like CREATE
          // TABLE IF NOT EXISTS.
          if (alterTable.HasIfExists())
          {
            return new ResultSetBuilder(connection, null).WithColumns(new Sql.ColumnInfo[0], new ItemList2<DataTypeList>()).GetResultSet();
          }
          throw DriverExceptionFactory.CreateDriverException(Sql.ErrorSource.RSB, "The table [{0}] does not exist.", alterTable.GetTableName());
        }
      }
      var dataStatement2 = new DataStatementBase(connection, new Sql.SQLQuery(query2, 1, null, null));
      Sql.IResultSet resultSet;
      try
      {
        ExecuteRequest(dataStatement2, dataStatement2.GetQuery(), null, 0, text, inputs, 2, AuthMode.c);
        resultSet = new ResultSetBuilder(connection, null).WithRowCount(0).GetResultSet();
      }
      finally
      {
        dataStatement2.Close();
      }
      return resultSet;
    }

    /// <summary>
    /// Sends one list per attribute; position i in every list describes the i-th column. For
    /// example, columns id (key) and name give columnname [id, name] and iskey [true, false].
    /// Nothing is added when columns is null.
    /// </summary>
    static void AddColumnDefinitions(PropertyBag task, Sql.SqlCollection<Sql.SqlColumnDefinition> columns, bool n)
    {
      if (columns != null)
      {
        var arrayItems = new ItemCollection<string>();
        var arrayItems2 = new ItemCollection<string>();
        var arrayItems3 = new ItemCollection<string>();
        var arrayItems4 = new ItemCollection<string>();
        var arrayItems5 = new ItemCollection<string>();
        var arrayItems6 = new ItemCollection<string>();
        var arrayItems7 = new ItemCollection<string>();
        var arrayItems8 = new ItemCollection<string>();
        var arrayItems9 = new ItemCollection<string>();
        foreach (var item in columns)
        {
          arrayItems.Add(item.ColumnName);
          arrayItems2.Add(item.DataType);
          arrayItems3.Add(item.ProviderDataType);
          // Boolean attributes are sent as the text "true" or "false"; the other attributes are
          // passed on as they stand.
          arrayItems4.Add(item.IsKey ? "true" : "false");
          arrayItems5.Add(item.ColumnSize);
          arrayItems6.Add(item.Scale);
          arrayItems7.Add(item.IsNullable ? "true" : "false");
          arrayItems8.Add(item.DefaultValue);
          arrayItems9.Add(item.AutoIncrement);
        }
        task.H("columnname", arrayItems);
        task.H("datatype", arrayItems2);
        task.H("rsbdatatype", arrayItems3);
        task.H("iskey", arrayItems4);
        task.H("columnsize", arrayItems5);
        task.H("scale", arrayItems6);
        task.H("isnullable", arrayItems7);
        task.H("columndefault", arrayItems8);
        task.H("autoincrement", arrayItems9);
      }
    }

    /// <summary>
    /// Produces a flat list that alternates names and values, pairing each name with its
    /// row.Mi(name, 0) value. Names whose value is null are left out completely.
    /// </summary>
    static ItemCollection<string> GetPropertyPairs(IPropertyBag row)
    {
      var names = row.Nh();
      var result = new ItemCollection<string>();
      foreach (var item in names)
      {
        if (row.Mi(item, 0) != null)
        {
          result.Add(item);
          result.Add(row.Mi(item, 0));
        }
      }
      return result;
    }

    /// <summary>
    /// Fills columnKeys once; later calls leave the existing array in place.
    /// </summary>
    private static void InitializeColumnKeys()
    {
      if (columnKeys == null)
      {
        columnKeys = new string[]
        {
          "IsKey",
          "IsReadOnly",
          "IsDBGenerated",
          "IsAutoIncrement",
          "NumericScale",
          "ColumnSize",
          "IsNullable",
          "TableName",
          "IsOwnedByDB",
          "IsHidden",
          "ColumnName",
          "BaseCatalogName",
          "BaseSchemaName",
          "Description",
          "References",
          "DataTypeName",
          "decimal_digits",
          "scale"
        };
      }
    }

    /// <summary>
    /// Asks the CreateSchema.rsb script to write tablename.rsd under the connection.Cv() folder.
    /// Failures from that script are only logged, so one bad table does not stop the others.
    /// </summary>
    private void GenerateSchemaFile(string catalog, string schema, string tablename)
    {
      connection.B(ConnectionPermissions.H, "CREATE SCHEMA");

      string text2 = "CreateSchema";
      string text3 = tablename + ".rsd";
      SchemaFileStatus status;
      try
      {
        // Skips the table when ColumnFactory.m reports SchemaFileStatus.e. An exception from this
        // check is ignored, and generation goes ahead.
        status = ColumnFactory.m(connection.Cv(), GetSchemaScope(), tablename);
        if (status == SchemaFileStatus.e)
        {
          return;
        }
      }
      catch (Exception)
      {
      }
      
      var task = new PropertyBag();
      
      string text = "FileName";
      string text4;
      text4 = connection.Cv();

      if (!StringHelper.W(text4))
      {
        StringHelper.ReadText(text4);
      }

      task.H("TableName", tablename);
      task.H(text, StringHelper.O(text4, text3));
      // With multiple schemas or catalogs supported, an empty schema or catalog falls back to the
      // connection's schema or catalog property and is sent only if one is found.
      if (connection.EL(Sql.DbOptions.SupportsMultipleSchemas))
      {
        if (StringHelper.IsNullOrEmpty(schema))
        {
          schema = connection.GetConnectionProperty("schema");
        }
        if (!StringHelper.IsNullOrEmpty(schema))
        {
          task.H("SchemaName", schema);
        }
      }
      if (connection.EL(Sql.DbOptions.SupportsMultipleCatalogs))
      {
        if (StringHelper.IsNullOrEmpty(catalog))
        {
          catalog = connection.GetConnectionProperty("catalog");
        }
        if (!StringHelper.IsNullOrEmpty(catalog))
        {
          task.H("CatalogName", catalog);
        }
      }
      try
      {
        ExecuteRequest(null, null, null, 0, text2 + ".rsb", task, 1, AuthMode.c);
      }
      catch (Exception ex2)
      {
        connection.bl(0, LogModule.InfoConnect, StringHelper.GetMessage(ex2), new object[0]);
      }
    }

    /// <summary>
    /// Tables and views are fetched separately. If fetching either one fails, the error is logged
    /// and an empty collection is used, so the other kind is still generated.
    /// </summary>
    private void GenerateAllSchemaFiles(string catalogPattern, string schemaPattern)
    {
      TableCollection tables = new TableCollection();
      TableCollection views = new TableCollection();
      try
      {
        tables = connection.L(catalogPattern, schemaPattern, null, false);
      }
      catch (Exception ex)
      {
        this.connection.GetLogger().Log(0, LogModule.InfoGeneral, ex);
      }
      try
      {
        views = this.connection.d(catalogPattern, schemaPattern, null, false);
      }
      catch (Exception ex2)
      {
        this.connection.GetLogger().Log(0, LogModule.InfoGeneral, ex2);
      }

      int i;
      for (i = 0; i < tables.v(); i++)
      {
        var tableInfo = tables.TableAt(i);
        // Only entries checked against "TABLE" here and against "VIEW" in the second loop get a
        // schema file.
        if (StringHelper.Qg("TABLE", tableInfo.GetTableType()))
        {
          GenerateSchemaFile(tableInfo.GetCatalogName(), tableInfo.GetSchemaName(), tableInfo.GetTableName());
        }
      }

      for (i = 0; i < views.v(); i++)
      {
        var tableInfo2 = views.TableAt(i);
        if (StringHelper.Qg("VIEW", tableInfo2.GetTableType()))
        {
          GenerateSchemaFile(tableInfo2.GetCatalogName(), tableInfo2.GetSchemaName(), tableInfo2.GetTableName());
        }
      }
    }

  }
}
