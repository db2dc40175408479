namespace SqlNormalization {
	using EvdeFen.Sql;
	using System;

    /// <summary> The CData.Sql.RealDbDataAccess for Teradata.</summary>
	internal class TeradataDataAccess : BaseDataAccess {
		/// <summary>
		/// Initialize an instance of the RealDbDataAccess for Teradata.
		/// </summary>
    /// <param name="conn">A connection of the Teradata data source.</param>
		public TeradataDataAccess(EvdeFen.Sql.IDataConnection conn)
			: base(conn) {
		}
    /// <summary> Get options for the real db.</summary>
    /// <remarks>
    /// Those option values are real, not the bool's values in the current data access instance.
    /// 
    /// A developer should override this method to make sure all properties is real for the specified data source.
    /// </remarks>
    /// <returns>Options object with the possible properties being set.</returns>
    public override EvdeFen.Sql.RealDbOption GetRealDbOptions() {
      EvdeFen.Sql.RealDbOption opt = base.GetRealDbOptions();
      opt.IsRealDb = true;
      return opt;
    }

    /// <summary>
    /// Get the capabilities of the Teradata data access.
    /// </summary>
    /// <returns>An object describing the capabilities.</returns>
    protected internal override DataAccessOptions2 CreateCapabilities()
    {
      return new DataAccessOptions2(this, false, true);
    }
    /// <summary>
    /// Create a global temporary table that preserves rows on commit, with the columns of the original table.
    /// </summary>
    /// <param name="srcTable">The original table.</param>
    /// <param name="tempTable">The local temp table.</param>
    /// <param name="isReplace">create or replace the local temp table</param>
    /// <param name="recordMerger">provides RecordSetMerger object to RealDbDataAccess implementations.</param>
    /// <returns>the temp table.</returns>
    public override SqlTable CreateTempTable(SqlTable srcTable, SqlTable tempTable, bool isReplace, LoadOptions recordMerger)
    {
      string tempTableName = NormalizeIdentifier(tempTable.GetName());
      SqlTable ttb = SqlTable.CreateBuilder(NormalizeIdentifier(tempTable.GetCatalog()), NormalizeIdentifier(tempTable.GetSchema()), tempTableName).Build();
      // The drop happens before the validation below, so a replace attempt drops the old temp
      // table even when the create later fails.
      if (isReplace) {
        string fullTableName = ttb.GetFullName();
        // ALL makes the drop apply to every instance of the global temporary table, not only to
        // this session's materialized copy.
        string sDropTable1 = StringHelper.pK("DROP TABLE {0} ALL", fullTableName);
        SqlParser qryDrop1 = new SqlParser(sDropTable1, null, StatementType.UNKNOWN);
        try {
          ExecuteWithDefaultTimeout(new SQLQuery(qryDrop1, 1), null, 0);
        } catch (Exception e ) {
          LogMessage(RealDbDataAccess.WarningLogLevel, "Unable to drop the temp table[{0}], error: {1}",new object[]{fullTableName, StringHelper.GetMessage(e)});
        }
      }
      
      // Any failure in this block, including the validation checks, is rewrapped with the temp
      // table's full name.
      try {
        if (srcTable == null || StringHelper.IsNullOrEmpty(srcTable.GetName()) || ttb == null || StringHelper.IsNullOrEmpty(ttb.GetName())) {
          throw new Exception("Lack of the original table name or temp table name.");
        }
        
        // get the columns...
        ColumnInfo[] srcColInfos = this.GetColumns(srcTable.GetCatalog(), srcTable.GetSchema(), srcTable.GetName(), null);
        if (srcColInfos == null || srcColInfos.Length < 1) {
          throw new Exception("Lack of the column information.");
        }

        // Teradata global temporary table with ON COMMIT PRESERVE ROWS, so staged rows survive the
        // commits between loading and merging.
        SqlSchemaHelper.CreateTempTable(this, ttb, srcColInfos, "GLOBAL TEMPORARY", "PRESERVE", recordMerger);
      } catch (Exception e) {
        // ttb is never null here, but the guard keeps this message from throwing while the
        // original error is being reported.
        throw ErrorMessages.CreateException(this.GetProviderName(), "Failed to create the temp table '{0}'. Error message: [{1}].", new object[]{(ttb == null ? "" : ttb.GetFullName()),StringHelper.GetMessage(e)});
      }
      
      return ttb;
    }
    /// <summary>
    /// Merge temp table to the source table with a MERGE statement: matched rows are updated, the others inserted.
    /// </summary>
    /// <param name="tempTable">A temp table which contains the records to merge to source table.</param>
    /// <param name="srcTable">The original table.</param>
    /// <param name="recordMerger">Provides RecordSetMerger object to RealDbDataAccess implementations.</param>
    public override void MergeTable(SqlTable tempTable, SqlTable srcTable, LoadOptions recordMerger)
    {
      // Both names are checked before anything else, so the message uses placeholders because no
      // full name can be built yet.
      if (srcTable == null || StringHelper.IsNullOrEmpty(srcTable.GetName()) || tempTable == null || StringHelper.IsNullOrEmpty(tempTable.GetName())) {
        throw ErrorMessages.CreateException(this.GetProviderName(), "Failed to merge temp table '{0}' to table '{1}'. Error message: [{2}].", new object[]{"UNKNOWN", "UNKNOWN", "Both the source table name and the temp table name are required."});
      }

      ColumnInfo[] tempColInfos = null;
      Exception ex = null;
      // Only the target table's name parts are normalized. The temp table is passed through as
      // given, because it was already normalized when CreateTempTable built it.
      string st = NormalizeIdentifier(srcTable.GetName());
      SqlTable targetTable = SqlTable.CreateBuilder(NormalizeIdentifier(srcTable.GetCatalog()),
        NormalizeIdentifier(srcTable.GetSchema()), st).Build();
      try {
        tempColInfos = this.GetColumns(tempTable.GetCatalog(), tempTable.GetSchema(), tempTable.GetName(), null);
      } catch (Exception e) {
        ex = e;
      } finally {
        if (tempColInfos == null || tempColInfos.Length == 0) {
          string detail = (ex != null) ? StringHelper.GetMessage(ex) : "Failed to retrieve the source table schema";
          throw ErrorMessages.CreateException(this.GetProviderName(), "Failed to merge temp table '{0}' to table '{1}'. Error message: [{2}].", new object[]{tempTable.GetFullName(),this.BuildTableName(targetTable),detail});
        }
      }

      try {
        ExecuteMerge(this, tempTable, tempColInfos, targetTable, recordMerger);
      } catch (Exception e) {
        throw ErrorMessages.CreateException(this.GetProviderName(), "Failed to merge temp table '{0}' to table '{1}'. Error message: [{2}].", new object[]{tempTable.GetFullName(),this.BuildTableName(targetTable),StringHelper.GetMessage(e)});
      }
    }

    /// <summary>Gets real data access name.</summary>
    /// <returns>The real data access name.</returns>
    public override string GetDataAccessName() {
      return "CDataTeradataDataAccess";
    }
    /// <summary>
    /// Hands the statement to the inner data access when there is one. Otherwise it parses the
    /// statement, applies queryModifier if set, and rebuilds it in Teradata dialect.
    /// </summary>
    public override string RebuildSql(EvdeFen.Sql.SqlStatement qry) {
      RealDbDataAccess m = GetInnerDataAccess();
      string rqry;
      if (m != null) {
        rqry = m.RebuildSql(qry);
      } else {
        // sql parser
        SqlParser parser = new SqlParser(qry);
        if (queryModifier != null) { queryModifier.Modify(parser); }

        EvdeFen.Sql.Dialect d = new TeradataDialect();
        SqlBuilder builder = EvdeFen.Sql.SqlBuilder.CreateBuilder(d);
        rqry = builder.Build(parser.GetStatement());
      }
      return rqry;
    }
    /// <summary>
    /// Matches on the Teradata provider name inside the connection string. A null or empty string
    /// is never a match.
    /// </summary>
    public static bool IsTeradataConnection(string jdbcURL) {
      return !StringHelper.IsNullOrEmpty(jdbcURL) && StringHelper.Qg(jdbcURL, "System.Data.CData.Teradata");
    }
    /// <summary>
    /// Get the connection type information of Teradata.
    /// </summary>
    /// <param name="url">The connection URL.</param>
    /// <param name="urlOriginal">The original connection URL.</param>
    /// <param name="nameValuePairs">Connection properties.</param>
    protected internal override ConnectionTypeInfo CreateSqlDialect(string url, string urlOriginal, KeyedMap<string, string> nameValuePairs)
    {
      return ConnectionTypeInfo.Q("System.Data.CData.Teradata");
    }

    /// <summary>
    /// Create MetadataProvider for current real database data access.
    /// </summary>
    /// <returns>MetadataProvider object.</returns>
    protected internal override DataAccessBase CreateLogger()
    {
      // The returned object is the column-altering writer, bound to this data access and to the
      // connection's logger.
      return new ColumnTypeAlterer(this, this.dataConnection.GetLogger());
    }

    /// <summary>
    /// Type map used when creating columns on Teradata. Entries that share a name, such as VARCHAR,
    /// CLOB and CHAR, are distinguished by the q and F values.
    /// </summary>
    protected internal override DataTypeList GetDefaultDataTypes() {
      DataTypeList types = new DataTypeList();
      types.Add(new DataTypeInfo2 {
          N = "VARCHAR",
          q = (int)SqlDataType.VARCHAR,
          A = 32000,
          t = "VARCHAR",
          L = "length",
          f = "VARCHAR",
          v = false,
          u = true,
          bsn = new string[]{"uuid"},
          B = null,
          p = null,
      });
      // A second VARCHAR mapping with a maximum of int.MaxValue, for values too long for the 32000
      // limit of the entry above.
      types.Add(new DataTypeInfo2 {
          N = "CLOB",
          q = (int)SqlDataType.VARCHAR,
          A = int.MaxValue,
          t = "CLOB({0})",
          L = "length",
          f = "VARCHAR",
          v = false,
          u = true,
          B = null,
          p = null,
      });
      types.Add(new DataTypeInfo2 {
          N = "CHAR",
          q = (int)SqlDataType.CHAR,
          A = 32000,
          t = "CHAR",
          L = "length",
          f = "CHAR",
          v = false,
          u = true,
          bsn = new string[]{"uuid"},
          B = null,
          p = null,
      });
      // CLOB fallback for CHAR columns longer than the CHAR entry's limit of 32000.
      types.Add(new DataTypeInfo2 {
          N = "CLOB",
          F = (int)SqlDataType.VARCHAR,
          q = (int)SqlDataType.CHAR,
          A = int.MaxValue,
          t = "CLOB({0})",
          L = "length",
          f = "CHAR",
          v = false,
          u = true,
          B = null,
          p = null,
      });
      // Boolean values are stored as BYTEINT.
      types.Add(new DataTypeInfo2 {
          N = "BYTEINT",
          q = (int)SqlDataType.BOOLEAN,
          A = 1,
          t = "BYTEINT",
          L = null,
          f = "BYTEINT",
          v = true,
          u = true,
          B = null,
          p = null,
      });
      types.Add(new DataTypeInfo2 {
          N = "BYTE",
          q = (int)SqlDataType.BINARY,
          A = 64000,
          t = "BYTE({0})",
          L = "length",
          f = "BINARY",
          v = false,
          u = true,
          B = null,
          p = null,
      });
      types.Add(new DataTypeInfo2 {
          N = "VARBYTE",
          q = (int)SqlDataType.BINARY,
          A = 64000,
          t = "VARBYTE({0})",
          L = "length",
          f = "VARBINARY",
          v = false,
          u = true,
          B = null,
          p = null,
      });
      types.Add(new DataTypeInfo2 {
          N = "BIGINT",
          q = (int)SqlDataType.BIGINT,
          A = 19,
          t = "BIGINT",
          L = null,
          f = "BIGINT",
          v = true,
          u = true,
          B = null,
          p = null,
      });
      types.Add(new DataTypeInfo2 {
          N = "INTEGER",
          q = (int)SqlDataType.INTEGER,
          A = 0,
          t = "INTEGER",
          L = null,
          f = "INTEGER",
          v = true,
          u = true,
          B = null,
          p = null,
      });
      types.Add(new DataTypeInfo2 {
          N = "SMALLINT",
          q = (int)SqlDataType.SMALLINT,
          A = 5,
          t = "SMALLINT",
          L = null,
          f = "SMALLINT",
          v = true,
          u = true,
          B = null,
          p = null,
      });
      types.Add(new DataTypeInfo2 {
          N = "FLOAT",
          q = (int)SqlDataType.FLOAT,
          A = 24,
          t = "FLOAT",
          L = null,
          f = "FLOAT",
          v = true,
          u = true,
          bsn = new string[]{"float", "double", "real"},
          B = null,
          p = null,
      });
      // The defaults B and p give DECIMAL(38,0) when the source column has no precision or scale.
      types.Add(new DataTypeInfo2 {
          N = "DECIMAL",
          q = (int)SqlDataType.DECIMAL,
          A = 38,
          t = "DECIMAL({0},{1})",
          L = "precision, scale",
          f = "DECIMAL",
          v = true,
          u = false,
          B = "38",
          p = "0",
      });
      types.Add(new DataTypeInfo2 {
          N = "DATE",
          q = (int)SqlDataType.DATE,
          A = 3,
          t = "DATE",
          L = null,
          f = "DATE",
          v = true,
          u = true,
          B = null,
          p = null,
      });
      types.Add(new DataTypeInfo2 {
          N = "TIME",
          q = (int)SqlDataType.TIME,
          A = 5,
          t = "TIME",
          L = null,
          f = "TIME",
          v = true,
          u = true,
          B = null,
          p = null,
      });
      types.Add(new DataTypeInfo2 {
          N = "TIMESTAMP",
          q = (int)SqlDataType.DATETIME,
          A = 8,
          t = "TIMESTAMP",
          L = null,
          f = "TIMESTAMP",
          v = true,
          u = true,
          B = null,
          p = null,
      });
      // Guids map to VARCHAR with a size of 36.
      types.Add(new DataTypeInfo2 {
          N = "VARCHAR",
          q = (int)SqlDataType.GUID,
          F = (int)SqlDataType.VARCHAR,
          A = 36,
          t = "VARCHAR",
          L = "length",
          f = "VARCHAR",
          v = false,
          u = true,
          B = null,
          p = null,
      });
      return types;
    }

    /// <summary>
    /// Runs the MERGE that moves staged rows from tempTable into srcCpyTable. srcColInfos must be
    /// non-empty, or the INSERT and VALUES lists come out empty.
    /// </summary>
    private void ExecuteMerge(RealDbDataAccess conn, SqlTable tempTable, ColumnInfo[] srcColInfos, SqlTable srcCpyTable, LoadOptions recordMerger) {
      string srcTable = conn.BuildTableName(tempTable);
      string sourceAlias = "S";
      string dstTable = conn.BuildTableName(srcCpyTable);
      string destAlias = "D";

      SqlTextBuilder onPartUx = new SqlTextBuilder();
      SqlTextBuilder onPartU = new SqlTextBuilder();
      SqlTextBuilder onPartUp = new SqlTextBuilder();
      // insert columns...
      SqlTextBuilder colsS = new SqlTextBuilder();
      // insert values...
      SqlTextBuilder colsD = new SqlTextBuilder();
      // One pass over the temp table's columns fills every clause, so the INSERT column list and
      // the VALUES list always have the same order and length.
      foreach (ColumnInfo srcCol in srcColInfos) {
        string sColNameSource = conn.QuoteIdentifier(srcCol.GetColumnName());
        // Source and destination share the same quoted name, so the target table must have columns
        // with the same names as the temp table.
        string sColNameDest = sColNameSource;
        // Key columns only match rows. Non-key columns both match rows when no key exists and get
        // overwritten on a match.
        if (SqlSchemaHelper.IsMergeKeyColumn(srcCol, recordMerger)) {
          if (onPartUx.P()>0) onPartUx.Append(" AND ");
          onPartUx.Append(destAlias).Append(".").Append(sColNameDest);
          onPartUx.Append("=");
          onPartUx.Append(sourceAlias).Append(".").Append(sColNameSource);
        } else {
          if (onPartU.P()>0) onPartU.Append(" AND ");
          onPartU.Append(destAlias).Append(".").Append(sColNameDest);
          onPartU.Append("=");
          onPartU.Append(sourceAlias).Append(".").Append(sColNameSource);
        
          if (onPartUp.P()>0) onPartUp.Append(", ");
          onPartUp.Append(sColNameDest);
          onPartUp.Append("=");
          onPartUp.Append(sourceAlias).Append(".").Append(sColNameSource);
        }
        if (colsS.P() > 0) colsS.Append(", ");
        colsS.Append(sColNameDest);
        if (colsD.P()>0) colsD.Append(", ");
        colsD.Append(sourceAlias).Append(".").Append(sColNameSource);
      }
      // With two columns, id as a key and name as not, this gives ON (D.id=S.id), UPDATE SET
      // name=S.name, INSERT (id, name) VALUES (S.id, S.name).
      SqlTextBuilder qry = new SqlTextBuilder();
      // Builds MERGE INTO dst AS D USING src AS S ON (...) WHEN MATCHED THEN UPDATE SET ... WHEN
      // NOT MATCHED THEN INSERT (...) VALUES (...). The ON clause uses the merge key columns when
      // any exist, and otherwise falls back to comparing every non-key column.
      qry.Append("MERGE INTO ").Append(dstTable).Append(" AS ").Append(destAlias).Append(" USING ").Append(" ").Append(srcTable).Append(" AS ").Append(sourceAlias).Append(" ON (").Append(onPartUx.P() > 0 ? onPartUx : onPartU).Append(")").Append(onPartUp.P() > 0 ? " WHEN MATCHED THEN UPDATE SET " + onPartUp : "").Append(" WHEN NOT MATCHED THEN").Append(" INSERT (").Append(colsS).Append(")").Append(" VALUES (").Append(colsD).Append(");");
      SQLQuery sql = new SQLQuery(EvdeFen.Sql.SqlParser.Parse(qry.ToString()), 1);
      IDataStatement stmt = null;
      EvdeFen.Sql.IResultSet resultSet = null;
      try {
        stmt = conn.CreateStatement(sql);
        resultSet = conn.ExecuteQuery(stmt, new QueryParameterCollection(), 0);
      } finally {
        if (resultSet != null) {
          try {
            resultSet.Close();
          } catch (Exception ex) {
          }
        }
        if (stmt != null) {
          try {
            stmt.Close();
          } catch (Exception ex) {
          }
        }
      }
    }


    private sealed class ColumnTypeAlterer : TableSyncWriter {
			public ColumnTypeAlterer(RealDbDataAccess r, EvdeFen.Sql.ILogger l) : base(r, l, 1) {}
			/// <summary>
			/// Change data type or column size or scale.
			/// 
			/// Note：SqlTable, ColumnInfo and int args can't has null value.
			/// </summary>
			/// <param name="table">The temp table has been created or will be created.</param>
			/// <param name="column">The new column information.</param>
			/// <param name="srcCol">The old column information.</param>
			/// <param name="varcharMultiplier">The factor by which the source data type is multiplied if the source data type is one of varchar, nvarchar, charor nchar.</param>
			protected internal override void AlterColumnType(SqlTable table, ColumnInfo column, ColumnInfo srcCol, int varcharMultiplier) {
				// All three arguments are needed, because the new definition starts from srcCol
				// and takes its name from column.
				if (table == null || column == null || srcCol == null) {
					throw new Exception("Lack of the table name or the column information for changing column data type or column size or scale.");
				}

				SqlCollection<SqlColumnDefinition> columnList = new SqlCollection<SqlColumnDefinition>();

				// altering the new column with parameters

        SqlColumnDefinition columnDefinition = ColumnDefinitionFactory.y(srcCol);

				// Keeps srcCol's type but uses the name from the new column information.
				columnDefinition.ColumnName = column.GetColumnName();

				// add parameter values as needed
        if (srcCol.GetDataType() == (int)SqlDataType.VARCHAR || srcCol.GetDataType() == (int)SqlDataType.CHAR) {
					// Character columns are widened by the multiplier. For example, VARCHAR(50)
					// with a multiplier of 3 becomes size 150. No overflow check is made.
					columnDefinition.ColumnSize = ((srcCol.GetColumnSize() * varcharMultiplier).ToString());
        } else if (srcCol.GetDataType() == (int)SqlDataType.DECIMAL) {
					// Precision and scale only ever grow. A smaller requested value keeps the
					// source value, so existing data is never truncated.
					if (column.GetPrecision() > srcCol.GetPrecision()) {
						columnDefinition.ColumnSize = (column.GetPrecision().ToString());
					}
					if (column.GetScale() > srcCol.GetScale()) {
						columnDefinition.Scale = (column.GetScale().ToString());
					}
				}
				columnList.Add(columnDefinition);

				// The statement is built as ALTER TABLE with the single column definition and
				// logged at level 4 before it runs.
				AddColumnAction alterAction = new AddColumnAction(columnList, false, false);
				SqlAlterTableStatement stmt = new SqlAlterTableStatement(false, alterAction);
				stmt.SetTable(table);
				SqlBuilder builder = SqlBuilder.CreateBuilder(); builder.SetStatement(stmt);
				var sql = new SQLQuery(SqlParser.Parse(builder.Build()), 1);

				LogQuery(Logger, 4,sql.GetQuery(),null);
				IDataStatement stmt1 = null;
				EvdeFen.Sql.IResultSet resultSet = null;
				try {
					stmt1 = Connection.CreateStatement(sql);
					resultSet = Connection.ExecuteQuery(stmt1, new QueryParameterCollection(), 0);
				} finally {
					if (resultSet != null) {
						try {
							resultSet.Close();
						} catch (Exception ex) {
						}
					}
					if (stmt1 != null) {
						try {
							stmt1.Close();
						} catch (Exception ex) {
						}
					}
				}
			}
		}
	}
	/// <summary>
	/// It is an utility class used to record log in the driver code for debug purpose.
	/// 
	/// It is NOT for the end-user.
	/// </summary>
	internal class DataAccessLog {
    private static Logger logger;

    private static bool consoleOutput = false;

		/// <summary>
		/// Write a log for debug purpose.
		/// </summary>
		/// <param name="message">A message.</param>
		/// <param name="params1">Addition parameters.</param>
		public static void Log(string message, object[] params1) {
			// Console output is off by default and there is no setter in this class, so only the
			// logger path runs unless the flag is changed here.
			if (consoleOutput) {
				System.Console.Out.WriteLine(string.Format("%1$-30s, %2$s", message, FormatArray(params1)));
			}
			// The static logger is never assigned in this class, so Log does nothing unless it is
			// set elsewhere.
			if (logger != null) {
				logger.L(message, params1);
			}
		}

		/// <summary>
		/// Transfer an array into a string.
		/// </summary>
		/// <param name="params1">An array.</param>
		/// <returns>A string.</returns>
		public static string FormatArray(object[] params1) {
			if (params1 == null) {
				return "null";
			}
			// k is the last index. -1 means an empty array, which prints as [].
			int k = params1.Length - 1;
			if (k == -1) {
				return "[]";
			}
			SqlTextBuilder sb = new SqlTextBuilder();
			sb.Append('[');
			// The loop has no condition. It ends by returning once the last element has been
			// appended, so there is no trailing separator. For example, {1, 2} gives [1, 2].
			for (int i = 0; ; i++) {
				sb.Append(params1[i]);
				if (i == k) return sb.Append(']').ToString();
				sb.Append(", ");
			}
		}
	}

	/// <summary>A RealDbDataAccess for the csv.</summary>
	internal class CsvRealDbDataAccess : RealDbDataAccess {
		private CsvDataAccess csvAccess;
    private DataAccessBase rowTransfer;

		/// <summary>
		/// Determine whether the csv connection string is correct or not.
		/// </summary>
		/// <param name="driverName">A connection string.</param>
		/// <returns>True, if it matches the csv connection string, other wise, false.</returns>
		public static bool SupportsNativeDataType(string driverName) {
			// Matches on the CSV data access name, the same value that GetDataAccessName returns.
			// A null or empty string never matches.
			return !StringHelper.IsNullOrEmpty(driverName) && StringHelper.Qg(driverName, "CSVRealDbDataAccess");
		}

		/// <summary>
		/// Initialize an instance of RealDbDataAccess for the csv.
		/// </summary>
		/// <param name="conn">A csv connection object.</param>
		/// <param name="jdbcProps">Connection properties.</param>
		public CsvRealDbDataAccess(EvdeFen.Sql.IDataConnection conn, PropertyBag jdbcProps) : base(conn) {
			CsvDataAccess tb = new CsvDataAccess(null);
			tb.SetSettings(new ConnectionAdapter2(jdbcProps, null));

			// The file path is set only when the property is present. Otherwise the CSV reader
			// keeps its default.
			if (jdbcProps.ContainsKey("csv_filePath")) {
				tb.SetFilePath((string) jdbcProps.I("csv_filePath"));
			}

			csvAccess = tb;
		}

    /// <summary> Options for the CData.Sql.RealDbDataAccess.</summary>
    /// <returns>Options of the realDbs.</returns>
    public override EvdeFen.Sql.RealDbOption GetRealDbOptions() {
      EvdeFen.Sql.RealDbOption option = new EvdeFen.Sql.RealDbOption();

      // Declares the SQL the CSV target accepts. No MERGE or UPDATE is listed.
      option.SqlCap = new string[] {
				"CREATE",
				"DROP",
				"ALTER",
				"INSERT",
				"BULKINSERT"
			};
      return option;
    }

    /// <summary>Gets real data access name.</summary>
    /// <returns>The real data access name.</returns>
    public override string GetDataAccessName() {
      return "CSVRealDbDataAccess";
    }

		/// <summary>Gets the local catalogs</summary>
    public override CatalogInfo[] GetCatalogs() {
			return csvAccess.GetCatalogs();
    }

		/// <summary>List the local schemas in a catalog.</summary>
		/// <param name="catalogName">The local catalog.</param>
		/// <returns>An array of schema meta information.</returns>
    public override SchemaInfo[] GetSchemas(string catalogName) {
			return csvAccess.GetSchemas(catalogName);
    }

		/// <summary>Gets the tables in a schema.</summary>
		/// <param name="catalogName">A catalog name.</param>
		/// <param name="schemaName">A schema name.</param>
		/// <param name="tableName">A table name.</param>
		/// <param name="tableTypes">A table type.</param>
		/// <returns>An array of the table meta information.</returns>
    public override TableInfo[] GetTables(string catalogName, string schemaName, string tableName, string[] tableTypes) {
			return csvAccess.GetTables(catalogName, schemaName, tableName, tableTypes);
    }

		/// <summary>List the table columns.</summary>
		/// <param name="catalogName">A catalog name.</param>
		/// <param name="schemaName">A schema name.</param>
		/// <param name="tableName">A table name.</param>
		/// <param name="columnName">A column name, not used.</param>
		/// <returns>An array of the table columns.</returns>
    public override ColumnInfo[] GetColumns(string catalogName, string schemaName, string tableName, string columnName) {
			// The column filter is always dropped, so every column of the table is returned.
			return csvAccess.GetColumns(catalogName, schemaName, tableName, null);
    }

		/// <summary>List the table foreign keys.</summary>
		/// <param name="catalogName">A catalog name.</param>
		/// <param name="schemaName">A schema name.</param>
		/// <param name="tableName">A table name.</param>
		/// <param name="foreignKeyAttribute">A foreign key attribute.</param>
		/// <returns>An array of the table foreign keys.</returns>
    public override ForeignKeyInfo[] GetForeignKeys(string catalogName, string schemaName, string tableName, int foreignKeyAttribute) {
			return csvAccess.GetForeignKeys(catalogName, schemaName, tableName, foreignKeyAttribute);
    }

		/// <summary>List the table primary keys.</summary>
		/// <param name="catalogName">A catalog name.</param>
		/// <param name="schemaName">A schema name.</param>
		/// <param name="tableName">A table name.</param>
		/// <returns>An array of the table primary keys.</returns>
    public override PrimaryKeyInfo[] GetPrimaryKeys(string catalogName, string schemaName, string tableName) {
			return csvAccess.GetPrimaryKeys(catalogName, schemaName, tableName);
    }

		/// <summary>List the table indexes.</summary>
		/// <param name="catalogName">A catalog name.</param>
		/// <param name="schemaName">A schema name.</param>
		/// <param name="tableName">A table name.</param>
		/// <returns>An array of the table indexes.</returns>
    public override IndexInfo[] GetIndexes(string catalogName, string schemaName, string tableName) {
			return csvAccess.GetIndexes(catalogName, schemaName, tableName);
    }

		/// <summary>List procedures.</summary>
		/// <param name="catalogName">A catalog name.</param>
		/// <param name="schemaName">A schema name.</param>
		/// <param name="procedureName">A procedure name.</param>
		/// <returns>An array of the procedures.</returns>
    public override SpInfo[] GetProcedures(string catalogName, string schemaName, string procedureName) {
			return csvAccess.GetProcedures(catalogName, schemaName, procedureName);
    }

		/// <summary>List procedure parameters.</summary>
		/// <param name="catalogName">A catalog name.</param>
		/// <param name="schemaName">A schema name.</param>
		/// <param name="procedureName">A procedure name.</param>
		/// <returns>An array of the procedure parameters.</returns>
    public override SpParameterInfo[] GetProcedureParameters(string catalogName, string schemaName, string procedureName) {
			return csvAccess.GetProcedureParameters(catalogName, schemaName, procedureName);
    }

		/// <summary>List functions.</summary>
		/// <param name="catalogName">A catalog name.</param>
		/// <param name="schemaName">A schema name.</param>
		/// <param name="functionName">A function name.</param>
		/// <returns>An array of the functions.</returns>
    public override SpInfo[] GetFunctions(string catalogName, string schemaName, string functionName) {
			return csvAccess.GetFunctions(catalogName, schemaName, functionName);
    }

		/// <summary>List function parameters.</summary>
		/// <param name="catalogName">A catalog name.</param>
		/// <param name="schemaName">A schema name.</param>
		/// <param name="functionName">A function name.</param>
		/// <returns>An array of the function parameters.</returns>
    public override SpParameterInfo[] GetFunctionParameters(string catalogName, string schemaName, string functionName) {
			return csvAccess.GetFunctionParameters(catalogName, schemaName, functionName);
    }

		/// <summary>Prepares a SQL query.</summary>
		/// <param name="query">A SQL query.</param>
		/// <returns>A prepared query result.</returns>
    public override EvdeFen.Sql.PreparedResult PrepareQuery(EvdeFen.Sql.IDataStatement query) {
			return csvAccess.PrepareQuery(query);
    }

		/// <summary>Executes a SQL query.</summary>
		/// <param name="query">A SQL query.</param>
		/// <param name="parameters">A set of query parameters.</param>
		/// <param name="timeout">An expiring time for the query.</param>
		/// <returns>A result set of the SQL query.</returns>
    public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.IDataStatement query, QueryParameterCollection parameters, int timeout) {
			return csvAccess.ExecuteQuery(query, parameters, timeout);
    }

		/// <summary>Gets the real database product name.</summary>
		/// <returns>"CSV".</returns>
    public override string GetProviderName() {
			return "CSV";
    }

		/// <summary>
		/// Null.
		/// </summary>
		/// <param name="conninfo">Connection informations.</param>
		/// <returns>Null.</returns>
    protected internal override string BuildConnectionString(KeyedMap<string, string> conninfo) {
			// The CSV reader connects through its own settings, so no connection string is built.
			return null;
    }

		/// <summary>
		/// Null.
		/// </summary>
		/// <param name="url">Doesn't matter.</param>
		/// <param name="urlOriginal">Doesn't matter.</param>
		/// <param name="nameValuePairs">Doesn't matter.</param>
		/// <returns>Null.</returns>
    protected internal override ConnectionTypeInfo CreateSqlDialect(string url, string urlOriginal, KeyedMap<string, string> nameValuePairs) {
			return null;
    }

		/// <summary>
		/// Null.
		/// </summary>
		/// <returns>Null.</returns>
    protected internal override DataAccessOptions2 CreateCapabilities() {
      return null;
    }

		/// <summary>Null.</summary>
		/// <param name="field">A value.</param>
		/// <param name="operator1">An operator.</param>
		/// <param name="operationCase">An operation case.</param>
		/// <returns>Null.</returns>
    public override object ConvertValue(object field, int operator1, int operationCase) {
			// Every value converts to null here.
			return null;
    }

    /// <summary>
    /// Connects to the csv data.
    /// </summary>
    public override void Connect() {
			csvAccess.Connect();
    }

    /// <summary>
    /// Closes the connection to csv.
    /// </summary>
    public override void Disconnect() {
			csvAccess.Disconnect();
    }

    /// <summary>Transfers the records of a result set into a table.</summary>
    /// <param name="resultSet">A CData.Sql.IResultSet which returns a set of records.</param>
    /// <param name="dstTable">CData.Sql.SqlTable on the data access instance.</param>
    /// <param name="operation">The load options.</param>
    /// <returns>The result of the transfer.</returns>
    public override ResultBuffer TransferRows(EvdeFen.Sql.IResultSet resultSet, EvdeFen.Sql.SqlTable dstTable, LoadOptions operation) {
      ResultBuffer affectedRecords;
      // The converter is created lazily on the first transfer and reused afterwards. Creation is
      // not synchronized.
      if (rowTransfer == null) { rowTransfer = new CsvResultConverter(this); }
      affectedRecords = this.rowTransfer.Replicate(resultSet, dstTable, operation);
      return affectedRecords;
    }
	}
}
