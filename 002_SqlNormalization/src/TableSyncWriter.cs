/*
 * Copies rows from an IResultSet into a target table, first bringing the table's schema in line
 * with the source columns and then handing the rows to a bulk loader picked by write mode.
 * Replicate is the entry point. It prepares the table inside a DDL transaction, which can mean
 * creating, dropping, backing up or altering columns, then filters the resulting columns, maps the
 * source columns onto them and calls TransferRows. TransferRows may truncate the table, picks a
 * loader through ResolveWriteMode and CreateLoader, and writes any duplicate rows the loader
 * cached through a second loader. A SyncState object carries the target columns, column map,
 * backup and table flags between these steps, and also across calls to Replicate when options.e is
 * set. Each DDL helper builds one statement, parses it into a SQLQuery, logs it and executes it,
 * then closes the result and the command.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
	internal class TableSyncWriter : DataAccessBase
	{
		/// <summary>
		/// Used for every column lookup, DDL statement and commit in this class, and passed to each
		/// loader that CreateLoader builds.
		/// </summary>
		protected internal RealDbDataAccess Connection;
		protected internal ILogger Logger;
		/// <summary>
		/// Passed unchanged to every loader constructor in CreateLoader.
		/// </summary>
		protected internal int BatchSize;
		/// <summary>
		/// Null until the first Replicate call creates it. Replicate sets it back to null at the
		/// end unless options.e is true, so a kept state lets the next call skip schema
		/// preparation.
		/// </summary>
		protected internal TableSyncWriter.SyncState State;
		/// <summary>
		/// Mode given to the constructor. GetEffectiveMode falls back to it whenever modeOverride
		/// is 0.
		/// </summary>
		private int defaultMode;
		/// <summary>
		/// Zero means no override is active.
		/// </summary>
		private int modeOverride;
		/// <summary>
		/// Defaults to true in the constructor and is copied onto each loader before it reads rows.
		/// </summary>
		private bool useTransaction;
		/// <summary>
		/// Built lazily by CompareColumnTypes. A data type's position in this list ranks it against
		/// the others. precisionTypeOrder works the same way for its own two types.
		/// </summary>
		private ItemCollection<int> numericTypeOrder;
		private ItemCollection<int> precisionTypeOrder;

		/// <summary>
		/// Uses mode 1, which CreateLoader turns into a TempTableBulkLoader when options.A(2)
		/// holds.
		/// </summary>
		public TableSyncWriter(RealDbDataAccess connection, ILogger logger, int batchSize) : this(connection, logger, batchSize, 1)
		{
		}

		public TableSyncWriter(RealDbDataAccess connection, ILogger logger, int batchSize, int mode)
		{
			Connection = connection;
			Logger = logger;
			BatchSize = batchSize;
			defaultMode = mode;
			modeOverride = 0;
			State = null;
			useTransaction = true;
		}

		public void SetUseTransaction(bool value)
		{
			useTransaction = value;
		}

		/// <summary>
		/// For example, with default mode 1 and override 3 this returns 3; after SetModeOverride(0)
		/// it returns 1 again.
		/// </summary>
		public int GetEffectiveMode()
		{
			return modeOverride == 0 ? defaultMode : modeOverride;
		}

		public void SetModeOverride(int mode)
		{
			modeOverride = mode;
		}

		/// <summary>
		/// Empty virtual hooks that subclasses can override. Nothing in this class calls them.
		/// </summary>
		public virtual void OnBeginTable(SqlTable table)
		{
		}

		public virtual void OnEndTable(SqlTable table)
		{
		}

		/// <summary>
		/// Returns the buffer produced by the first loader in TransferRows, or an empty
		/// ResultBuffer when no rows are transferred. Schema work happens only when there are no
		/// cached target columns or when options.A(1) holds.
		/// </summary>
		public virtual ResultBuffer Replicate(IResultSet source, SqlTable table, LoadOptions options)
		{
			if (State == null)
			{
				State = new TableSyncWriter.SyncState();
			}
			ResultBuffer result = new ResultBuffer();
			// On a later call with a kept State and options.A(1) false, the existing TargetColumns
			// are reused and no DDL runs.
			if (State.TargetColumns == null || options.A(1))
			{
				ColumnInfo[] sourceColumns = source.GetMetadata();
				try
				{
					try
					{
						// PrepareTable and FilterWritableColumns both run inside the DDL
						// transaction, and the commit is reached only if both succeed.
						SqlSchemaHelper.BeginDdlTransaction(Connection, true, options.D, Logger);
						ColumnInfo[] targetColumns = PrepareTable(State, table, sourceColumns, options);
						State.TargetColumns = FilterWritableColumns(targetColumns, options.bsc, Logger);
						SqlSchemaHelper.CommitDdlTransaction(Connection, true, options.D, Logger);
					}
					catch (Exception ex)
					{
						// The rollback receives the caught exception, and the throw passes the
						// original exception on to the caller.
						SqlSchemaHelper.RollbackDdlTransaction(Connection, true, options.D, Logger, ex);
						throw;
					}
				}
				finally
				{
					// Runs after either the commit or the rollback.
					SqlSchemaHelper.NoOperation(Connection, true);
				}
			}
			// The map is rebuilt from the current source metadata on every call, even when
			// TargetColumns came from an earlier call.
			State.ColumnMap = Connection.MapColumnIndexes(source.GetMetadata(), State.TargetColumns, options);
			// When options.w is 1 or less, no rows move and the empty buffer created above is
			// returned.
			if (options.w > 1)
			{
				result = TransferRows(source, table, options);
			}
			// When options.e is false, the backup is dropped and the state is discarded, so the
			// next call starts schema work from scratch. When it is true, the backup and the state
			// both stay in place.
			if (!options.e)
			{
				if (State.Backup != null)
				{
					State.Backup.DropBackup(table);
					State.Backup = null;
				}
				State = null;
			}
			return result;
		}

		/// <summary>
		/// Requires State to hold TargetColumns and ColumnMap, which Replicate sets just before
		/// calling it. On failure, it cleans up any backup and rethrows.
		/// </summary>
		protected internal virtual ResultBuffer TransferRows(IResultSet source, SqlTable table, LoadOptions options)
		{
			int mode = GetEffectiveMode();
			// Truncation needs options.f(1) and a table that existed before this run. Mode 4 and
			// tables created by PrepareTable in this run skip it.
			if (mode != 4 && options.f(1) && State.TableExisted && !State.TableCreated)
			{
				TruncateTable(State, table, options);
			}
			try
			{
				// The mode can change only when options.A(2) holds and options.T is 0. Otherwise
				// the effective mode is used as it stands.
				if (options.A(2) && options.T == 0)
				{
					mode = ResolveWriteMode(Logger, table, State, mode, options);
				}
				// The loader receives this writer as its sink and the transaction setting before
				// ReadRows, and it reads through the same map and column list that Replicate
				// prepared.
				BulkCopyBase loader = CreateLoader(options, mode);
				loader.SetSink(this);
				loader.SetUseTransaction(useTransaction);
				ResultBuffer result = loader.ReadRows(source, table, State.TargetColumns, State.ColumnMap, options);
				// Only cache values that are object[] are written again. Other values are skipped,
				// and if none qualify, no second loader is created.
				KeyedMap<string, object> duplicates = loader.GetCache();
				if (duplicates != null && duplicates.S() > 0)
				{
					long started = Clock.K();
					bool hasRows = false;
					// Collects target columns in ColumnMap order and skips -1 entries. For
					// example, a map of {2, -1, 0} yields [TargetColumns[2], TargetColumns[0]] as
					// the columns of the rebuilt row set.
					ItemCollection<ColumnInfo> mappedColumns = new ItemCollection<ColumnInfo>();
					for (int i = 0; i < State.ColumnMap.Length; i++)
					{
						if (State.ColumnMap[i] != -1)
						{
							mappedColumns.Add(State.TargetColumns[State.ColumnMap[i]]);
						}
					}
					ColumnInfo[] columns = new ColumnInfo[mappedColumns.GetCount()];
					for (int i = 0; i < mappedColumns.GetCount(); i++)
					{
						columns[i] = mappedColumns.ItemAt(i);
					}
					// An in-memory result set over those columns, so the duplicate rows can go
					// through the same ReadRows path as the source.
					MetadataResultSet rows = new MetadataResultSet(columns, ((ConnectionBase)Connection.dataConnection).wr());
					foreach (object row in duplicates.Values)
					{
						if (row is object[])
						{
							rows.AddRow((object[])row);
							hasRows = true;
						}
					}
					if (hasRows)
					{
						if (Logger != null)
						{
							Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.SqlBulk.WithConnId(Connection.GetUserConnectionId()), "Begin updating duplicate rows.", new object[0]);
						}
						RealDbOption dbOptions = Connection.GetRealDbOptions();
						BulkCopyBase updater;
						// Picks mode 5 (UpdateDuplicateMode) when options.T is not 3 and
						// StringHelper.QB accepts the provider's SqlCap with "UPDATE". Otherwise
						// it picks mode 3 (InsertLoader). The second loader's result is discarded.
						if (options.T != 3 && StringHelper.QB(dbOptions.SqlCap, "UPDATE"))
						{
							updater = CreateLoader(options, 5);
						}
						else
						{
							updater = CreateLoader(options, 3);
						}
						updater.SetSink(this);
						updater.SetUseTransaction(useTransaction);
						updater.ReadRows(rows, table, State.TargetColumns, State.ColumnMap, options);
					}
					// The elapsed-time message is logged even when no cached value was a row.
					long finished = Clock.K();
					if (Logger != null)
					{
						Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.SqlBulk.WithConnId(Connection.GetUserConnectionId()), "Completed updating Duplicate Rows. Elapsed time: {0}ms", new object[] { finished - started });
					}
				}
				// When options.D is set, a failed commit is only logged as a warning and does not
				// fail the transfer.
				if (options.D)
				{
					try
					{
						Connection.CommitTransaction();
					}
					catch (Exception ex)
					{
						if (Logger != null)
						{
							Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.SqlBulk.WithConnId(Connection.GetUserConnectionId()), "Commit the cleanup actions is failed. Error:" + StringHelper.GetMessage(ex), new object[0]);
						}
					}
				}
				return result;
			}
			catch (Exception)
			{
				// Any failure in loading or in duplicate handling runs the backup's Cleanup before
				// the exception is rethrown.
				if (State.Backup != null)
				{
					State.Backup.Cleanup(table);
				}
				throw;
			}
		}

		/// <summary>
		/// Returns the target table's columns after any create, drop, backup or alteration. It
		/// records TableExisted and TableCreated in state, and it throws when the table's columns
		/// can't be determined.
		/// </summary>
		protected internal virtual ColumnInfo[] PrepareTable(TableSyncWriter.SyncState state, SqlTable table, ColumnInfo[] sourceColumns, LoadOptions options)
		{
			ColumnInfo[] existingColumns;
			try
			{
				// A failed lookup is treated the same as a missing table.
				existingColumns = Connection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName(), null);
			}
			catch (Exception)
			{
				existingColumns = null;
			}
			if (existingColumns != null && existingColumns.Length > 0)
			{
				// Every existing column must report the same schema as the first one. If two
				// schemas both hold a table of this name, the lookup is ambiguous and the method
				// throws.
				string schemaName = existingColumns[0].GetSchemaName();
				foreach (ColumnInfo column in existingColumns)
				{
					if (!StringHelper.IsKeyMatch(schemaName, column.GetSchemaName()))
					{
						throw new Exception("Multiple schemas '" + schemaName + "', '" + column.GetSchemaName() + "' contain a table '" + table.GetName() + "'. There is no schema specified, please write it in the replication SQL or set the connection property 'DestinationSchema'.");
					}
				}
			}
			// The table is recreated only when options.bsd is set and neither options.P nor
			// options.f(1) is.
			bool recreate = options.bsd && !options.P && !options.f(1);
			ColumnInfo[] resolvedColumns;
			// This branch's error messages refer to history mode. It either reuses a table that
			// already has the three history columns, or drops the table and builds a new one.
			if (options.bsd)
			{
				bool hasColumns = existingColumns != null && existingColumns.Length > 0;
				if (hasColumns)
				{
					bool hasHistory = HasHistoryColumns(existingColumns);
					// Without recreate, an existing table without history columns is rejected
					// rather than altered.
					if (!recreate)
					{
						if (hasHistory)
						{
							return existingColumns;
						}
						throw new Exception("This table has been previously replicated with History Mode off. Set DropExisting to true to start using history mode.");
					}
					// This drop does not check SupportsDdlCapability, unlike the drop further
					// down.
					DropTable(table);
				}
				resolvedColumns = SqlSchemaHelper.ResolveColumnTypes(sourceColumns, Connection);
				SqlTable created = CreateTable(table, resolvedColumns, options);
				// The columns are read back from the database, so the caller sees the created
				// table's actual column metadata rather than the resolved source types.
				return Connection.GetColumns(created.GetCatalog(), created.GetSchema(), created.GetName(), null);
			}
			bool tableExists = existingColumns != null && existingColumns.Length > 0;
			// Since options.bsd is false at this point, this reduces to neither options.P nor
			// options.f(1) being set.
			bool plainLoad = !options.bsd && !options.P && !options.f(1);
			if (tableExists && HasHistoryColumns(existingColumns) && !plainLoad)
			{
				throw new Exception("This table has been previously replicated with History Mode on. Set DropExisting to true to use Incremental Replication.");
			}
			// Mode 4 returns here. No DDL in this method runs, and ResolveTargetColumns computes
			// the column list and applies any alterations itself.
			if (GetEffectiveMode() == 4)
			{
				state.TableExisted = tableExists;
				return ResolveTargetColumns(table, sourceColumns, existingColumns, options);
			}
			// With options.J(1) on an existing table, options.i selects between dropping it (0)
			// and backing it up (any other value).
			if (tableExists && options.J(1))
			{
				if (options.i == 0)
				{
					// When capability 4 is missing, the drop is skipped and tableExists stays
					// true, so the alteration path below runs on the old table.
					if (Connection.SupportsDdlCapability(4))
					{
						DropTable(table);
						tableExists = false;
					}
					else
					{
						LogMessage(RealDbDataAccess.WarningLogLevel, LogModule.SqlCache.WithConnId(Connection.GetUserConnectionId()), "Skipped table dropping operation.", new object[0]);
					}
				}
				else
				{
					// The backup takes the table's place, and tableExists is cleared so that a new
					// table is created below.
					if (State.Backup == null)
					{
						state.Backup = new RenameBackupStrategy(Connection, options.D, Logger);
					}
					LogMessage(4, LogModule.SqlCache.WithConnId(Connection.GetUserConnectionId()), "Backup the table '{0}'", new object[] { table.GetFullName() });
					state.Backup.Initialize(table, options);
					tableExists = false;
				}
			}
			bool schemaChanged = false;
			if (tableExists)
			{
				// Capability 2 gates column alteration. AlterColumns reports whether it added,
				// renamed or retyped anything.
				if (Connection.SupportsDdlCapability(2))
				{
					if (AlterColumns(table, sourceColumns, existingColumns, options))
					{
						schemaChanged = true;
					}
				}
				else
				{
					LogMessage(RealDbDataAccess.WarningLogLevel, LogModule.SqlCache.WithConnId(Connection.GetUserConnectionId()), "Skipped table schema alteration operation.", new object[0]);
				}
			}
			else
			{
				// Capability 1 gates creation. Setting TableCreated makes TransferRows skip
				// truncation and lets ResolveWriteMode switch modes 1 and 2 to insert.
				if (Connection.SupportsDdlCapability(1))
				{
					resolvedColumns = SqlSchemaHelper.ResolveColumnTypes(sourceColumns, Connection);
					table = CreateTable(table, resolvedColumns, options);
					schemaChanged = true;
					tableExists = true;
					state.TableCreated = true;
				}
				else
				{
					LogMessage(RealDbDataAccess.WarningLogLevel, LogModule.SqlCache.WithConnId(Connection.GetUserConnectionId()), "Skipped table creation operation.", new object[0]);
				}
			}
			state.TableExisted = tableExists;
			// After a create or an alter, the cached column list is stale and is read again.
			if (schemaChanged)
			{
				existingColumns = Connection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName(), null);
			}
			if (existingColumns != null && existingColumns.Length != 0)
			{
				return existingColumns;
			}
			// When creation isn't supported and the table has no columns, the resolved source
			// column types are returned in their place.
			if (!Connection.SupportsDdlCapability(1) && sourceColumns != null && sourceColumns.Length > 0)
			{
				return SqlSchemaHelper.ResolveColumnTypes(sourceColumns, Connection);
			}
			string[] messageArgs = new string[] { table.GetName(), Connection.GetProviderName() };
			throw new Exception(StringHelper.FormatString("Unable to retrieve the column information of '{0}' table from '{1}' cache provider.", messageArgs));
		}

		/// <summary>
		/// Clears the table and sets state.Truncated, which ResolveWriteMode reads. When options.i
		/// is non-zero, a copy backup is made first.
		/// </summary>
		protected internal void TruncateTable(TableSyncWriter.SyncState state, SqlTable table, LoadOptions options)
		{
			if (options.i != 0)
			{
				// Reuses a backup already in state and creates a CopyBackupStrategy only when
				// there is none.
				if (state.Backup == null)
				{
					state.Backup = new CopyBackupStrategy(Connection, options.D, Logger);
				}
				LogMessage(4, LogModule.SqlCache.WithConnId(Connection.GetUserConnectionId()), "Backup the table '{0}'", new object[] { table.GetFullName() });
				state.Backup.Initialize(table, options);
				LogMessage(4, LogModule.SqlCache.WithConnId(Connection.GetUserConnectionId()), "Truncate the table '{0}'.", new object[] { table.GetFullName() });
			}
			try
			{
				SqlSchemaHelper.ClearTable(Connection, table);
				state.Truncated = true;
			}
			catch (Exception)
			{
				// A failed clear is logged and rethrown, and Truncated stays false.
				LogMessage(4, LogModule.SqlCache.WithConnId(Connection.GetUserConnectionId()), "Unable to truncate the table '{0}'.", new object[] { table.GetFullName() });
				throw;
			}
		}

		/// <summary>
		/// Issues one CREATE TABLE statement for the given columns and returns the same table
		/// object it was given. It throws before building anything when the table is null or there
		/// are no columns.
		/// </summary>
		protected internal virtual SqlTable CreateTable(SqlTable table, ColumnInfo[] columns, LoadOptions options)
		{
			if (table == null || columns == null || columns.Length < 1)
			{
				throw new Exception("Lack of table name or the column information for creating table.");
			}
			SqlCollection<SqlColumnDefinition> definitions = new SqlCollection<SqlColumnDefinition>();
			for (int i = 0; i < columns.Length; i++)
			{
				SqlColumnDefinition definition = ColumnDefinitionFactory.y(columns[i]);
				// Every created column is nullable, whatever the source reports.
				definition.IsNullable = true;
				// For data types 16 and 23 the size is scaled by options.c. For example, size 100
				// with options.c of 4 becomes "400".
				if (columns[i].GetDataType() == 16 || columns[i].GetDataType() == 23)
				{
					definition.ColumnSize = (columns[i].GetColumnSize() * options.c).ToString();
				}
				// When options.r is 1, no created column is marked as a key.
				if (options.r == 1)
				{
					definition.IsKey = false;
				}
				definitions.Add(definition);
			}
			SqlCreateTableStatement statement = new SqlCreateTableStatement((Dialect)null);
			statement.SetTable(table);
			statement.SetColumnDefinition(definitions);
			SqlBuilder builder = SqlBuilder.CreateBuilder("Sqlite");
			// The statement is rendered by a builder made with the "Sqlite" name, then parsed back
			// into a SQLQuery so it can be logged and executed through the connection.
			SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build(statement)), 1);
			LogQuery(Logger, 4, query.GetQuery(), null);
			IDataStatement command = null;
			IResultSet result = null;
			// The result is closed before the command, and failures from either close are
			// swallowed so they can't hide an exception from the execute.
			try
			{
				command = Connection.CreateStatement(query);
				result = Connection.ExecuteQuery(command, new QueryParameterCollection(), 0);
			}
			finally
			{
				if (result != null)
				{
					try
					{
						result.Close();
					}
					catch (Exception)
					{
					}
				}
				if (command != null)
				{
					try
					{
						command.Close();
					}
					catch (Exception)
					{
					}
				}
			}
			return table;
		}

		/// <summary>
		/// Same build, log, execute and close pattern as CreateTable, but it uses the default
		/// builder and passes the statement through SetStatement.
		/// </summary>
		protected internal virtual void DropTable(SqlTable table)
		{
			SqlDropStatement statement = new SqlDropStatement((Dialect)null);
			statement.SetTable(table);
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			builder.SetStatement(statement);
			SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build()), 1);
			LogQuery(Logger, 4, query.GetQuery(), null);
			IDataStatement command = null;
			IResultSet result = null;
			try
			{
				command = Connection.CreateStatement(query);
				result = Connection.ExecuteQuery(command, new QueryParameterCollection(), 0);
			}
			finally
			{
				if (result != null)
				{
					try
					{
						result.Close();
					}
					catch (Exception)
					{
					}
				}
				if (command != null)
				{
					try
					{
						command.Close();
					}
					catch (Exception)
					{
					}
				}
			}
		}

		/// <summary>
		/// Compares source columns with the table's existing columns through MatchColumns and
		/// applies the allowed changes. Missing columns are added when options.J(2) holds and the
		/// method throws otherwise. Renames need J(8), type changes J(32), size changes J(16) and
		/// drops J(4). It returns true when a column was added, renamed or retyped.
		/// </summary>
		protected internal virtual bool AlterColumns(SqlTable table, ColumnInfo[] sourceColumns, ColumnInfo[] existingColumns, LoadOptions options)
		{
			// With either column list null there is nothing to compare, so it reports no change.
			if (sourceColumns == null || existingColumns == null)
			{
				return false;
			}
			TableSyncWriter.ColumnMatch match = MatchColumns(sourceColumns, existingColumns, options);
			bool changed = false;
			// When the provider's options allow it, all missing columns go into one ALTER
			// statement, but the log names only the first one.
			if (Connection.GetRealDbOptions().AlterMultiAddColumns && match.MissingColumns.Length > 0)
			{
				ColumnInfo first = match.MissingColumns[0];
				if (Logger != null)
				{
					Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaCache.WithConnId(Connection.GetUserConnectionId()), "Column [{0}] can't be found in the cache.", new object[] { first.GetColumnAlias() == null ? first.GetColumnName() : first.GetColumnAlias() });
				}
				// This check runs before the batch add, so a refused schema change throws before
				// any column is added.
				if (!options.J(2))
				{
					throw ExceptionMessageBuilder.K("", "Unable to cache data. The table schema has been modified.", new object[0]);
				}
				try
				{
					AddColumns(table, match.MissingColumns, options.c);
					if (Logger != null)
					{
						Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "The column [{0}] has been added to the schema.", new object[] { first.GetColumnAlias() == null ? first.GetColumnName() : first.GetColumnAlias() });
					}
					changed = true;
				}
				catch (Exception ex)
				{
					if (Logger != null)
					{
						Logger.Log(RealDbDataAccess.ErrorLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "Unable to add the column [{0}] to the schema. {1}", new object[] { first.GetColumnAlias() == null ? first.GetColumnName() : first.GetColumnAlias(), StringHelper.GetMessage(ex) });
					}
					throw;
				}
			}
			else
			{
				// One ALTER statement per missing column. If a later column is refused or fails,
				// the columns added before it stay in place.
				foreach (ColumnInfo column in match.MissingColumns)
				{
					if (Logger != null)
					{
						Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaCache.WithConnId(Connection.GetUserConnectionId()), "Column [{0}] can't be found in the cache.", new object[] { column.GetColumnAlias() == null ? column.GetColumnName() : column.GetColumnAlias() });
					}
					if (!options.J(2))
					{
						throw ExceptionMessageBuilder.K("", "Unable to cache data. The table schema has been modified.", new object[0]);
					}
					try
					{
						AddColumns(table, new ColumnInfo[] { column }, options.c);
						if (Logger != null)
						{
							Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "The column [{0}] has been added to the schema.", new object[] { column.GetColumnAlias() == null ? column.GetColumnName() : column.GetColumnAlias() });
						}
						changed = true;
					}
					catch (Exception ex)
					{
						if (Logger != null)
						{
							Logger.Log(RealDbDataAccess.ErrorLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "Unable to add the column [{0}] to the schema. {1}", new object[] { column.GetColumnAlias() == null ? column.GetColumnName() : column.GetColumnAlias(), StringHelper.GetMessage(ex) });
						}
						throw;
					}
				}
			}
			foreach (ColumnMapping4 pair in match.ColumnPairs)
			{
				ColumnInfo sourceColumn = pair.SourceColumn;
				ColumnInfo targetColumn = pair.TargetColumn;
				// Flag 4 is set by BuildColumnDiff when the source alias differs from the target
				// name but the source name matches it.
				if (pair.HasFlag(4))
				{
					if (Logger != null)
					{
						Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaCache.WithConnId(Connection.GetUserConnectionId()), "Column name [{0}] does not match the name [{1}] found in the cache.", new object[] { sourceColumn.GetColumnAlias() == null ? sourceColumn.GetColumnName() : sourceColumn.GetColumnAlias(), targetColumn.GetColumnName() });
					}
					if (!options.J(8))
					{
						if (Logger != null)
						{
							Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "Skip the rename operation for column [{0}].", new object[] { targetColumn.GetColumnName() });
						}
						// Skipping the rename also skips the type and size checks for this pair,
						// because continue leaves the loop body.
						continue;
					}
					try
					{
						RenameColumn(table, targetColumn, sourceColumn);
						if (Logger != null)
						{
							Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "The column [{0}] has been modify from the schema.", new object[] { sourceColumn.GetColumnAlias() == null ? sourceColumn.GetColumnName() : sourceColumn.GetColumnAlias() });
						}
						changed = true;
					}
					catch (Exception ex)
					{
						if (Logger != null)
						{
							Logger.Log(RealDbDataAccess.ErrorLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "Unable to modify the column [{0}] from the schema. {1}", new object[] { sourceColumn.GetColumnAlias() == null ? sourceColumn.GetColumnName() : sourceColumn.GetColumnAlias(), StringHelper.GetMessage(ex) });
						}
						throw;
					}
				}
				// A type mismatch takes precedence. The size branch runs only when flag 2 is
				// absent, and both branches call AlterColumnType.
				if (pair.HasFlag(2))
				{
					if (Logger != null)
					{
						Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaCache.WithConnId(Connection.GetUserConnectionId()), "Column [{0}] data type ({1}) mismatches to the data type found in the cache ({2}).", new object[] { sourceColumn.GetColumnAlias() == null ? sourceColumn.GetColumnName() : sourceColumn.GetColumnAlias(), sourceColumn.GetDataType(), targetColumn.GetDataType() });
					}
					if (!options.J(32))
					{
						if (Logger != null)
						{
							Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "Skip the data type alteration for column [{0}].", new object[] { targetColumn.GetColumnName() });
						}
					}
					else
					{
						try
						{
							AlterColumnType(table, targetColumn, sourceColumn, options.c);
							if (Logger != null)
							{
								Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "The column [{0}] data type has been modified from the schema.", new object[] { sourceColumn.GetColumnAlias() == null ? sourceColumn.GetColumnName() : sourceColumn.GetColumnAlias() });
							}
							changed = true;
						}
						catch (Exception ex)
						{
							if (Logger != null)
							{
								Logger.Log(RealDbDataAccess.ErrorLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "Unable to modify the column [{0}] data type from the schema. {1}", new object[] { sourceColumn.GetColumnAlias() == null ? sourceColumn.GetColumnName() : sourceColumn.GetColumnAlias(), StringHelper.GetMessage(ex) });
							}
							throw;
						}
					}
				}
				else if (pair.HasFlag(1))
				{
					if (Logger != null)
					{
						Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaCache.WithConnId(Connection.GetUserConnectionId()), "Column [{0}] size ({1}) mismatches the column size found in the cache ({2}).", new object[] { sourceColumn.GetColumnAlias() == null ? sourceColumn.GetColumnName() : sourceColumn.GetColumnAlias(), sourceColumn.GetColumnSize(), targetColumn.GetColumnSize() });
					}
					if (!options.J(16))
					{
						if (Logger != null)
						{
							Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "Skip the column size alteration for column [{0}].", new object[] { targetColumn.GetColumnName() });
						}
					}
					else
					{
						try
						{
							AlterColumnType(table, targetColumn, sourceColumn, options.c);
							if (Logger != null)
							{
								Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "The column [{0}] size has been modify from the schema.", new object[] { sourceColumn.GetColumnAlias() == null ? sourceColumn.GetColumnName() : sourceColumn.GetColumnAlias() });
							}
							changed = true;
						}
						catch (Exception ex)
						{
							if (Logger != null)
							{
								Logger.Log(RealDbDataAccess.ErrorLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "Unable to modify the column [{0}] size from the schema. {1}", new object[] { sourceColumn.GetColumnAlias() == null ? sourceColumn.GetColumnName() : sourceColumn.GetColumnAlias(), StringHelper.GetMessage(ex) });
							}
							throw;
						}
					}
				}
			}
			// Existing columns that no source column matched. Dropping them does not set the
			// returned flag.
			foreach (ColumnInfo column in match.ExtraColumns)
			{
				if (Logger != null)
				{
					Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "Column [{0}] in the cache can't be found from the schema.", new object[] { column.GetColumnName() });
				}
				if (!options.J(4))
				{
					if (Logger != null)
					{
						Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "Skip the drop column operation for column [{0}].", new object[] { column.GetColumnAlias() == null ? column.GetColumnName() : column.GetColumnAlias() });
					}
				}
				else
				{
					try
					{
						DropColumn(table, column);
						if (Logger != null)
						{
							Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "The column [{0}] has been drop from the schema.", new object[] { column.GetColumnAlias() == null ? column.GetColumnName() : column.GetColumnAlias() });
						}
					}
					catch (Exception ex)
					{
						if (Logger != null)
						{
							Logger.Log(RealDbDataAccess.ErrorLogLevel, LogModule.MetaSchema.WithConnId(Connection.GetUserConnectionId()), "Unable to drop the column [{0}] from the schema. {1}", new object[] { column.GetColumnAlias() == null ? column.GetColumnName() : column.GetColumnAlias(), StringHelper.GetMessage(ex) });
						}
						throw;
					}
				}
			}
			return changed;
		}

		/// <summary>
		/// Adds the given columns in one ALTER TABLE statement. Every added column is nullable, and
		/// sizeFactor scales sizes for data types 16 and 23.
		/// </summary>
		protected internal virtual void AddColumns(SqlTable table, ColumnInfo[] columns, int sizeFactor)
		{
			if (table == null || columns == null || columns.Length == 0)
			{
				throw new Exception("Lack of table name or the column information for adding column.");
			}
			SqlCollection<SqlColumnDefinition> definitions = new SqlCollection<SqlColumnDefinition>();
			foreach (ColumnInfo column in columns)
			{
				SqlColumnDefinition definition = ColumnDefinitionFactory.y(column);
				definition.IsNullable = true;
				if (column.GetDataType() == 16 || column.GetDataType() == 23)
				{
					// A size of -1 becomes int.MaxValue. Any other size is multiplied, so size 50
					// with factor 3 becomes "150".
					if (column.GetColumnSize() == -1)
					{
						definition.ColumnSize = int.MaxValue.ToString();
					}
					else
					{
						definition.ColumnSize = (column.GetColumnSize() * sizeFactor).ToString();
					}
				}
				definitions.Add(definition);
			}
			AddColumnAction action = new AddColumnAction(definitions, false, false);
			SqlAlterTableStatement statement = new SqlAlterTableStatement(false, action);
			statement.SetTable(table);
			SqlBuilder builder = SqlBuilder.CreateBuilder("Sqlite");
			SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build(statement)), 1);
			LogQuery(Logger, 2, query.GetQuery(), null);
			IDataStatement command = null;
			IResultSet result = null;
			try
			{
				command = Connection.CreateStatement(query);
				result = Connection.ExecuteQuery(command, new QueryParameterCollection(), 0);
			}
			finally
			{
				if (result != null)
				{
					try
					{
						result.Close();
					}
					catch (Exception)
					{
					}
				}
				if (command != null)
				{
					try
					{
						command.Close();
					}
					catch (Exception)
					{
					}
				}
			}
		}

		/// <summary>
		/// Rewrites one column's definition from the source column but keeps the existing column's
		/// name, since renames go through RenameColumn instead.
		/// </summary>
		protected internal virtual void AlterColumnType(SqlTable table, ColumnInfo existingColumn, ColumnInfo sourceColumn, int sizeFactor)
		{
			if (table == null || existingColumn == null || sourceColumn == null)
			{
				throw new Exception("Lack of the table name or the column information for changing column data type or column size or scale.");
			}
			SqlCollection<SqlColumnDefinition> definitions = new SqlCollection<SqlColumnDefinition>();
			SqlColumnDefinition definition = ColumnDefinitionFactory.y(sourceColumn);
			definition.ColumnName = existingColumn.GetColumnName();
			// For data types 16 and 23 the size is the source size times sizeFactor.
			if (sourceColumn.GetDataType() == 16 || sourceColumn.GetDataType() == 23)
			{
				definition.ColumnSize = (sourceColumn.GetColumnSize() * sizeFactor).ToString();
			}
			else if (sourceColumn.GetDataType() == 7)
			{
				if (existingColumn.GetPrecision() > sourceColumn.GetPrecision())
				{
					definition.ColumnSize = existingColumn.GetPrecision().ToString();
				}
				if (existingColumn.GetScale() > sourceColumn.GetScale())
				{
					definition.Scale = existingColumn.GetScale().ToString();
				}
			}
			definitions.Add(definition);
			AlterColumnAction action = new AlterColumnAction(definitions);
			SqlAlterTableStatement statement = new SqlAlterTableStatement((Dialect)null);
			statement.SetTable(table);
			statement.SetAlterTableAction(action);
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			builder.SetStatement(statement);
			SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build()), 1);
			LogQuery(Logger, 2, query.GetQuery(), null);
			IDataStatement command = null;
			IResultSet result = null;
			try
			{
				command = Connection.CreateStatement(query);
				result = Connection.ExecuteQuery(command, new QueryParameterCollection(), 0);
			}
			finally
			{
				if (result != null)
				{
					try
					{
						result.Close();
					}
					catch (Exception)
					{
					}
				}
				if (command != null)
				{
					try
					{
						command.Close();
					}
					catch (Exception)
					{
					}
				}
			}
		}

		/// <summary>
		/// Renames the existing column to the source column's alias, not to its name.
		/// </summary>
		protected internal virtual void RenameColumn(SqlTable table, ColumnInfo existingColumn, ColumnInfo sourceColumn)
		{
			if (table == null || existingColumn == null || sourceColumn == null)
			{
				throw new Exception("Lack of the table name or the column information for changing column name.");
			}
			SqlColumn oldColumn = new SqlGeneralColumn(existingColumn.GetColumnName());
			SqlColumn newColumn = new SqlGeneralColumn(sourceColumn.GetColumnAlias());
			ReNameColumnAction action = new ReNameColumnAction(oldColumn, newColumn);
			SqlAlterTableStatement statement = new SqlAlterTableStatement((Dialect)null);
			statement.SetTable(table);
			statement.SetAlterTableAction(action);
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			builder.SetStatement(statement);
			SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build()), 1);
			LogQuery(Logger, 2, query.GetQuery(), null);
			IDataStatement command = null;
			IResultSet result = null;
			try
			{
				command = Connection.CreateStatement(query);
				result = Connection.ExecuteQuery(command, new QueryParameterCollection(), 0);
			}
			finally
			{
				if (result != null)
				{
					try
					{
						result.Close();
					}
					catch (Exception)
					{
					}
				}
				if (command != null)
				{
					try
					{
						command.Close();
					}
					catch (Exception)
					{
					}
				}
			}
		}

		/// <summary>
		/// Reads the column name before the table null check, then drops just that one column.
		/// </summary>
		protected internal virtual void DropColumn(SqlTable table, ColumnInfo column)
		{
			string columnName = column.GetColumnName();
			if (table == null || StringHelper.IsNullOrEmpty(columnName))
			{
				throw new Exception("Lack of the table name or the column name for dropping column.");
			}
			SqlColumnDefinition definition = new SqlColumnDefinition();
			SqlCollection<SqlColumnDefinition> definitions = new SqlCollection<SqlColumnDefinition>();
			definitions.Add(definition);
			definition.ColumnName = columnName;
			DropColumnAction action = new DropColumnAction(definitions, false);
			SqlAlterTableStatement statement = new SqlAlterTableStatement(false, action);
			statement.SetTable(table);
			SqlBuilder builder = SqlBuilder.CreateBuilder("Sqlite");
			SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build(statement)), 1);
			LogQuery(Logger, 4, query.GetQuery(), null);
			IDataStatement command = null;
			IResultSet result = null;
			try
			{
				command = Connection.CreateStatement(query);
				result = Connection.ExecuteQuery(command, new QueryParameterCollection(), 0);
			}
			finally
			{
				if (result != null)
				{
					try
					{
						result.Close();
					}
					catch (Exception)
					{
					}
				}
				if (command != null)
				{
					try
					{
						command.Close();
					}
					catch (Exception)
					{
					}
				}
			}
		}

		/// <summary>
		/// Returns 2 when the target type should change to the source type, otherwise 0. Types are
		/// ranked only within the same order list.
		/// </summary>
		protected internal virtual int CompareColumnTypes(ColumnInfo sourceColumn, ColumnInfo targetColumn)
		{
			int sourceType = sourceColumn.GetDataType();
			int targetType = targetColumn.GetDataType();
			if (numericTypeOrder == null)
			{
				numericTypeOrder = new ItemCollection<int>();
				numericTypeOrder.Add(14);
				numericTypeOrder.Add(10);
				numericTypeOrder.Add(11);
				numericTypeOrder.Add(12);
				numericTypeOrder.Add(7);
			}
			if (precisionTypeOrder == null)
			{
				precisionTypeOrder = new ItemCollection<int>();
				precisionTypeOrder.Add(15);
				precisionTypeOrder.Add(8);
			}
			if (sourceType != targetType)
			{
				// For example, source type 12 against target type 10 gives positions 3 and 1, so
				// it returns 2. Source 10 against target 12 returns 0.
				if (numericTypeOrder.Contains(sourceType) && numericTypeOrder.Contains(targetType))
				{
					if (RanksAfter(sourceType, targetType, numericTypeOrder))
					{
						return 2;
					}
				}
				else if (precisionTypeOrder.Contains(sourceType) && precisionTypeOrder.Contains(targetType))
				{
					if (RanksAfter(sourceType, targetType, precisionTypeOrder))
					{
						return 2;
					}
				}
				else if (sourceType == 16 || sourceType == 23)
				{
					return 2;
				}
			}
			return 0;
		}

		/// <summary>
		/// Returns 1 when matching types don't fit, meaning the source size, precision or scale is
		/// larger than the target's. It returns 0 when the types differ, when the value fits, or
		/// when the looked-up type info says the mismatch is acceptable.
		/// </summary>
		protected internal virtual int CheckTypeCompatibility(ColumnInfo sourceColumn, ColumnInfo targetColumn, int sizeFactor, DataTypeInfo2 typeInfo)
		{
			int sourceType = sourceColumn.GetDataType();
			if (sourceType == targetColumn.GetDataType())
			{
				switch (sourceType)
				{
				case 16:
				case 23:
					// The target size is divided by sizeFactor with integer division. For example,
					// target 101 with factor 2 allows 50, so a source size of 60 returns 1. A
					// source size of -1 is never flagged.
					if (sourceColumn.GetColumnSize() != -1 && sourceColumn.GetColumnSize() > targetColumn.GetColumnSize() / sizeFactor)
					{
						return (typeInfo != null && typeInfo.v) ? 0 : 1;
					}
					break;
				case 7:
					if (sourceColumn.GetPrecision() > targetColumn.GetPrecision() || sourceColumn.GetScale() > targetColumn.GetScale())
					{
						return (typeInfo != null && typeInfo.u) ? 0 : 1;
					}
					break;
				case 6:
				case 17:
					if (sourceColumn.GetScale() > targetColumn.GetScale())
					{
						return (typeInfo != null && typeInfo.u) ? 0 : 1;
					}
					break;
				case 8:
				case 15:
					if (sourceColumn.GetPrecision() > targetColumn.GetPrecision())
					{
						return (typeInfo != null && typeInfo.u) ? 0 : 1;
					}
					break;
				}
			}
			return 0;
		}

		/// <summary>
		/// Builds the flags for one matched pair: 4 for a rename, 2 for a type change and 1 for a
		/// size change. It may first replace the source column with a substitute type when the
		/// target's type info can't hold data type 7.
		/// </summary>
		protected internal virtual ColumnMapping4 BuildColumnDiff(ColumnInfo sourceColumn, ColumnInfo targetColumn, LoadOptions options)
		{
			int flags = 0;
			string sourceName = sourceColumn.GetColumnName();
			string sourceAlias = sourceColumn.GetColumnAlias();
			string targetName = targetColumn.GetColumnName();
			// For example, source name "Amount", alias "Total" and target name "Amount" compare
			// equal on name but not on alias, which sets flag 4.
			if (!SqlSchemaHelper.NamesEqual(sourceAlias, targetName, options.I) && SqlSchemaHelper.NamesEqual(sourceName, targetName, options.I))
			{
				flags |= 4;
			}
			DataTypeInfo2 typeInfo = null;
			int extendedType = StringHelper.ParseInt(targetColumn.GetExtraInfo("RealDbExtendDataType"), -1);
			// When the target carries a RealDbExtendDataType value, that type's native name is
			// used for the lookup instead of the column's own data type.
			string nativeType = (extendedType == -1) ? RealDbDataAccess.GetNativeTypeName(targetColumn.GetDataType()) : RealDbDataAccess.GetNativeTypeName(extendedType);
			try
			{
				bool isUnsigned = StringHelper.Qc(targetColumn.GetExtraInfo("IsUnsigned"), false);
				typeInfo = Connection.FindDataType(nativeType, targetColumn.GetColumnSize(), targetColumn.GetPrecision(), targetColumn.GetScale(), isUnsigned);
				// The substitution applies only to a data type 7 source whose found type info has
				// a q value other than 7.
				if (sourceColumn.GetDataType() == 7 && typeInfo.q != 7)
				{
					// Falls back to 38 when typeInfo.bsm doesn't parse.
					int maxPrecision = StringHelper.ParseInt(typeInfo.bsm, 38);
					string replacementType = null;
					int replacementSize = -1;
					// Examples: precision 0 becomes VARCHAR of size 129. Precision 40 with scale 2
					// and a maximum of 38 becomes VARCHAR of size 42. Precision 10 with scale 2
					// keeps its type. Precision 5 with scale 8 becomes FLOAT, and precision 10
					// with scale 12 becomes DOUBLE.
					if (sourceColumn.GetPrecision() <= 0)
					{
						replacementType = "VARCHAR";
						replacementSize = 129;
					}
					else if (sourceColumn.GetPrecision() >= sourceColumn.GetScale())
					{
						if (sourceColumn.GetPrecision() > maxPrecision)
						{
							replacementType = "VARCHAR";
							replacementSize = Math.Abs(sourceColumn.GetPrecision()) + 2;
						}
					}
					else if (sourceColumn.GetPrecision() < 7)
					{
						replacementType = "FLOAT";
					}
					else if (sourceColumn.GetPrecision() < 15)
					{
						replacementType = "DOUBLE";
					}
					else
					{
						// Precision 15 or more but below the scale: for example, precision 20 with
						// scale 25 becomes VARCHAR of size 27.
						replacementType = "VARCHAR";
						replacementSize = Math.Abs(sourceColumn.GetScale()) + 2;
					}
					if (replacementType != null)
					{
						typeInfo = Connection.FindDataType(replacementType, replacementSize, sourceColumn.GetPrecision(), sourceColumn.GetScale(), isUnsigned);
						// Only the local sourceColumn is replaced. The later comparisons and the
						// returned pair use the substitute type and size, while the caller's
						// column is unchanged.
						sourceColumn = new ColumnInfo(sourceColumn.GetOrdinal(), sourceColumn.GetTableName(), sourceColumn.GetTableAlias(), sourceColumn.GetColumnName(), sourceColumn.GetColumnAlias(), typeInfo.q, replacementSize);
					}
				}
			}
			catch (Exception)
			{
			}
			// When typeInfo.W is 2, no type or size flags are computed, and only a rename can be
			// reported.
			if (typeInfo == null || typeInfo.W != 2)
			{
				flags |= CompareColumnTypes(sourceColumn, targetColumn);
				flags |= CheckTypeCompatibility(sourceColumn, targetColumn, options.c, typeInfo);
			}
			return new ColumnMapping4(sourceColumn, targetColumn, flags);
		}

		protected internal void LogMessage(int level, ILogModule module, string message, params object[] args)
		{
			if (Logger != null)
			{
				Logger.Log(level, module, message, args);
			}
		}

		/// <summary>
		/// Formats parameters as name='value' pairs separated by commas. Unnamed parameters get "p"
		/// plus their 1-based position, and a null value is written as the text NULL inside the
		/// quotes.
		/// </summary>
		protected internal static string FormatParameters(QueryParameterCollection parameters)
		{
			SqlTextBuilder builder = new SqlTextBuilder();
			if (parameters != null)
			{
				int index = 1;
				foreach (QueryParameter parameter in parameters)
				{
					if (builder.P() > 0)
					{
						builder.Append(",");
					}
					string name = parameter.GetName() == null ? "p" + index : parameter.GetName();
					string value = parameter.GetValueAsString();
					if (value == null)
					{
						value = "NULL";
					}
					builder.Append(name).Append("=").Append("'").Append(value).Append("'");
					index++;
				}
			}
			return builder.ToString();
		}

		protected internal void LogQuery(ILogger logger, int level, SqlParser query, QueryParameterCollection parameters)
		{
			// Nothing is logged without both a logger and a query.
			if (logger == null || query == null)
			{
				return;
			}
			SqlTextBuilder message = new SqlTextBuilder();
			message.Append(MessageFormatter.L("Executing cache query: [{0}]", new object[] { query.GetOriginal() }));
			string args = FormatParameters(parameters);
			// The Args part is appended only when the formatted parameter text is not empty.
			if (!StringHelper.IsNullOrEmpty(args))
			{
				message.Append(" ").Append(MessageFormatter.L("Args: [{0}].", new object[] { args }));
			}
			logger.Log(level, LogModule.MetaCache.WithConnId(Connection.GetUserConnectionId()), message.ToString(), new object[0]);
		}

		/// <summary>
		/// Returns 3 for an insert-only load when the table is new or was just truncated, or when
		/// it has no key columns. With options.bsd it returns 3 or 1 depending on options.R. In
		/// every other case the given mode comes back unchanged.
		/// </summary>
		private int ResolveWriteMode(ILogger logger, SqlTable table, TableSyncWriter.SyncState state, int mode, LoadOptions options)
		{
			if (options.bsd)
			{
				return options.R ? 3 : 1;
			}
			if (mode == 1 || mode == 2)
			{
				// Modes 1 and 2 become 3 after a create or truncate unless options.bre is set.
				if ((state.TableCreated || state.Truncated) && !options.bre)
				{
					return 3;
				}
				bool hasKey = false;
				foreach (ColumnInfo column in state.TargetColumns)
				{
					if (column.GetIsKey())
					{
						hasKey = true;
						break;
					}
				}
				// Without any key column, modes 1 and 2 become 3 unless options.V is 1, and the
				// switch is logged.
				if (!hasKey && options.V != 1)
				{
					if (logger != null)
					{
						logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlTransaction.WithConnId(Connection.GetUserConnectionId()), "Optimize the action to Insert Only since there's no primary key found in the table '{0}'", new object[] { table.GetFullName('[', ']') });
					}
					return 3;
				}
			}
			return mode;
		}

		/// <summary>
		/// Matches each source column to an existing column by alias first and then by name, using
		/// options.I for the comparison. Unmatched source columns become MissingColumns. Matches
		/// with any flag become ColumnPairs. Existing columns that nothing matched become
		/// ExtraColumns.
		/// </summary>
		private TableSyncWriter.ColumnMatch MatchColumns(ColumnInfo[] sourceColumns, ColumnInfo[] existingColumns, LoadOptions options)
		{
			ItemCollection<ColumnInfo> missingColumns = new ItemCollection<ColumnInfo>();
			ItemCollection<ColumnMapping4> columnPairs = new ItemCollection<ColumnMapping4>();
			ColumnCollection remainingColumns = new ColumnCollection(existingColumns);
			foreach (ColumnInfo column in sourceColumns)
			{
				int index = SqlSchemaHelper.FindColumnIndex(existingColumns, column.GetColumnAlias(), options.I);
				if (index == -1)
				{
					index = SqlSchemaHelper.FindColumnIndex(existingColumns, column.GetColumnName(), options.I);
				}
				if (index > -1)
				{
					ColumnInfo existing = existingColumns[index];
					ColumnMapping4 diff = BuildColumnDiff(column, existing, options);
					remainingColumns.RemoveItem(existing);
					// Matched pairs with no flags are left out, so ColumnPairs holds only columns
					// that need a rename, type change or size change.
					if (diff.Flags > 0)
					{
						columnPairs.Add(diff);
					}
				}
				else
				{
					missingColumns.Add(column);
				}
			}
			TableSyncWriter.ColumnMatch match = new TableSyncWriter.ColumnMatch();
			match.MissingColumns = missingColumns.ToArray();
			match.ColumnPairs = columnPairs.ToArray();
			match.ExtraColumns = remainingColumns.L();
			return match;
		}

		/// <summary>
		/// With options.A(2) the mode picks the loader, and any mode outside 1 to 5 throws. With
		/// options.A(4) only options.bsd matters. With neither, it throws.
		/// </summary>
		private BulkCopyBase CreateLoader(LoadOptions options, int mode)
		{
			if (options.A(2))
			{
				switch (mode)
				{
				case 1:
					return new TempTableBulkLoader(Connection, Logger, BatchSize);
				case 2:
					return new UpsertLoader(Connection, Logger, BatchSize);
				case 3:
					return new InsertLoader(Connection, Logger, BatchSize);
				case 4:
					return new TempTableInsertMode(Connection, Logger, BatchSize);
				case 5:
					return new UpdateDuplicateMode(Connection, Logger, BatchSize);
				default:
					throw new Exception("Unable the transfer rows because the 'Bulk Write Mode' is not supported.");
				}
			}
			if (options.A(4))
			{
				if (options.bsd)
				{
					return new TempTableBulkLoader(Connection, Logger, BatchSize);
				}
				return new DeleteMode(Connection, Logger, BatchSize);
			}
			throw new Exception("Unable the transfer rows because the 'Bulk Transfer Action' is not supported.");
		}

		/// <summary>
		/// Used for mode 4. It returns a column list describing the table as it will look after the
		/// allowed changes, and it applies those changes through AlterColumns when capability 2 is
		/// present.
		/// </summary>
		private ColumnInfo[] ResolveTargetColumns(SqlTable table, ColumnInfo[] sourceColumns, ColumnInfo[] existingColumns, LoadOptions options)
		{
			// With no existing columns, the resolved source types are used directly.
			if (existingColumns == null || existingColumns.Length == 0)
			{
				return SqlSchemaHelper.ResolveColumnTypes(sourceColumns, Connection);
			}
			// With both options.A(1) and options.J(1), the existing columns are ignored in favour
			// of the resolved source types.
			if (options.A(1) && options.J(1))
			{
				return SqlSchemaHelper.ResolveColumnTypes(sourceColumns, Connection);
			}
			TableSyncWriter.ColumnMatch match = MatchColumns(sourceColumns, existingColumns, options);
			ColumnCollection columns = new ColumnCollection(existingColumns);
			foreach (ColumnInfo column in match.MissingColumns)
			{
				if (!options.J(2))
				{
					throw ExceptionMessageBuilder.K("", "Unable to cache data. The table schema has been modified.", new object[0]);
				}
				// Missing columns are appended after the existing ones and refused with an
				// exception unless options.J(2) holds.
				columns.AddItem(column);
			}
			foreach (ColumnMapping4 pair in match.ColumnPairs)
			{
				ColumnInfo target;
				int index;
				if (pair.HasFlag(4))
				{
					if (!options.J(8))
					{
						// A refused rename skips the type and size updates for this pair, the same
						// way AlterColumns does.
						continue;
					}
					target = pair.TargetColumn;
					index = columns.IndexOfItem(target);
					if (index > -1)
					{
						// The copy changes only the column name, which becomes the source alias.
						columns.SetItemAt(index, ColumnInfo.CreateFrom(target, target.GetOrdinal(), target.GetCatalogName(), target.GetSchemaName(), target.GetTableName(), target.GetTableAlias(), pair.SourceColumn.GetColumnAlias(), target.GetColumnAlias(), target.GetDataType(), target.GetBinaryDataType(), target.GetColumnSize(), target.GetPrecision(), target.GetScale(), target.GetIsDbGenerated(), target.GetIsOwnedByDB(), target.GetIsHidden(), target.GetIsNullable(), target.GetIsReadonly(), target.GetIsKey(), target.GetIsAutoIncrement(), target.GetDescription(), target.GetReference()));
					}
				}
				// For data types 16 and 23 the source size is scaled by options.c. For example, 30
				// with options.c of 2 gives 60. Other types keep the source size.
				int columnSize;
				if (pair.SourceColumn.GetDataType() == 16 || pair.SourceColumn.GetDataType() == 23)
				{
					columnSize = pair.SourceColumn.GetColumnSize() * options.c;
				}
				else
				{
					columnSize = pair.SourceColumn.GetColumnSize();
				}
				if (pair.HasFlag(2))
				{
					if (!options.J(32))
					{
						continue;
					}
					target = pair.TargetColumn;
					index = columns.IndexOfItem(target);
					if (index > -1)
					{
						// A type change copies the source's data type, binary type, size,
						// precision and scale into the target entry, and keeps the target's name,
						// flags and key setting.
						columns.SetItemAt(index, ColumnInfo.CreateFrom(target, target.GetOrdinal(), target.GetCatalogName(), target.GetSchemaName(), target.GetTableName(), target.GetTableAlias(), target.GetColumnName(), target.GetColumnAlias(), pair.SourceColumn.GetDataType(), pair.SourceColumn.GetBinaryDataType(), columnSize, pair.SourceColumn.GetPrecision(), pair.SourceColumn.GetScale(), target.GetIsDbGenerated(), target.GetIsOwnedByDB(), target.GetIsHidden(), target.GetIsNullable(), target.GetIsReadonly(), target.GetIsKey(), target.GetIsAutoIncrement(), target.GetDescription(), target.GetReference()));
					}
				}
				else if (pair.HasFlag(1))
				{
					if (!options.J(16))
					{
						continue;
					}
					target = pair.TargetColumn;
					index = columns.IndexOfItem(target);
					if (index > -1)
					{
						// A size change replaces only the size and keeps the target's own type,
						// precision and scale.
						columns.SetItemAt(index, ColumnInfo.CreateFrom(target, target.GetOrdinal(), target.GetCatalogName(), target.GetSchemaName(), target.GetTableName(), target.GetTableAlias(), target.GetColumnName(), target.GetColumnAlias(), target.GetDataType(), target.GetBinaryDataType(), columnSize, target.GetPrecision(), target.GetScale(), target.GetIsDbGenerated(), target.GetIsOwnedByDB(), target.GetIsHidden(), target.GetIsNullable(), target.GetIsReadonly(), target.GetIsKey(), target.GetIsAutoIncrement(), target.GetDescription(), target.GetReference()));
					}
				}
			}
			foreach (ColumnInfo column in match.ExtraColumns)
			{
				// Extra columns are removed from the list only when options.J(4) holds, matching
				// the drop rule in AlterColumns.
				if (options.J(4))
				{
					columns.RemoveItem(column);
				}
			}
			// The computed list is returned even when capability 2 is missing and no alteration
			// runs.
			if (Connection.SupportsDdlCapability(2))
			{
				AlterColumns(table, sourceColumns, existingColumns, options);
			}
			return columns.L();
		}

		/// <summary>
		/// For example, in the list [15, 8], source 8 ranks after target 15, so this returns true.
		/// A type missing from the list returns -1 from IndexOf.
		/// </summary>
		private bool RanksAfter(int sourceType, int targetType, ItemCollection<int> order)
		{
			return order.IndexOf(sourceType) > order.IndexOf(targetType);
		}

		/// <summary>
		/// True when any column name matches one of the three history column names through
		/// StringHelper.IsKeyMatch.
		/// </summary>
		private bool HasHistoryColumns(ColumnInfo[] columns)
		{
			foreach (ColumnInfo column in columns)
			{
				string name = column.GetColumnName();
				if (StringHelper.IsKeyMatch(name, "_cdatasync_start") || StringHelper.IsKeyMatch(name, "_cdatasync_end") || StringHelper.IsKeyMatch(name, "_cdatasync_active"))
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Filters and adjusts the prepared columns for writing while keeping their order. A null
		/// input is returned as null.
		/// </summary>
		private ColumnInfo[] FilterWritableColumns(ColumnInfo[] columns, string[] keptColumns, ILogger logger)
		{
			if (columns == null)
			{
				return columns;
			}
			ItemCollection<ColumnInfo> writable = new ItemCollection<ColumnInfo>();
			foreach (ColumnInfo column in columns)
			{
				// Key columns, and columns that StringHelper.QB finds against keptColumns, are
				// kept unchanged even when they are read-only.
				if (column.GetIsKey() || StringHelper.QB(keptColumns, column.GetColumnName()))
				{
					writable.Add(column);
				}
				else if (column.GetIsReadonly())
				{
					if (logger != null)
					{
						logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk, "Discard the readOnly column: " + column.GetColumnName(), new object[0]);
					}
				}
				else if (!column.GetIsNullable())
				{
					// Non-nullable columns are kept as copies whose nullable setting is forced to
					// true. Every other property is copied as it stands.
					writable.Add(ColumnInfo.CreateFrom(column, column.GetOrdinal(), column.GetCatalogName(), column.GetSchemaName(), column.GetTableName(), column.GetTableAlias(), column.GetColumnName(), column.GetColumnAlias(), column.GetDataType(), column.GetBinaryDataType(), column.GetColumnSize(), column.GetPrecision(), column.GetScale(), column.GetIsDbGenerated(), column.GetIsOwnedByDB(), column.GetIsHidden(), true, column.GetIsReadonly(), column.GetIsKey(), column.GetIsAutoIncrement(), column.GetDescription(), column.GetReference()));
				}
				else
				{
					writable.Add(column);
				}
			}
			return writable.ToArrayOf(typeof(ColumnInfo));
		}

		/// <summary>
		/// Result of MatchColumns, read by AlterColumns and ResolveTargetColumns.
		/// </summary>
		internal sealed class ColumnMatch
		{
			/// <summary>
			/// MissingColumns are source columns with no match in the table. ExtraColumns are table
			/// columns that no source column matched.
			/// </summary>
			public ColumnInfo[] MissingColumns;
			public ColumnInfo[] ExtraColumns;
			/// <summary>
			/// Only pairs whose BuildColumnDiff flags are non-zero.
			/// </summary>
			public ColumnMapping4[] ColumnPairs;
		}

		/// <summary>
		/// Holds per-table progress shared by Replicate, TransferRows, PrepareTable, TruncateTable
		/// and ResolveWriteMode.
		/// </summary>
		internal sealed class SyncState
		{
			/// <summary>
			/// Set by PrepareTable to a rename backup or by TruncateTable to a copy backup. It is
			/// cleaned up when a transfer fails and dropped when Replicate ends without options.e.
			/// </summary>
			public BackupTableBase Backup;
			public ColumnInfo[] TargetColumns;
			/// <summary>
			/// One entry per source column, holding an index into TargetColumns or -1 for a source
			/// column that has no target.
			/// </summary>
			public int[] ColumnMap;
			public bool TableExisted;
			/// <summary>
			/// TableCreated is set only when PrepareTable created the table in this run. Truncated
			/// is set only after TruncateTable succeeds. Both steer truncation and
			/// ResolveWriteMode.
			/// </summary>
			public bool TableCreated;
			public bool Truncated;
		}
	}
}
