/*
 * Executes a parsed INSERT or UPSERT against the connection along one of four paths.
 * NormalizeStatement binds parameters, applies rewrites (bit-as-bool, asterisk expansion, default
 * column lists), checks the target table and columns, and sets ExecutionMode. OpenResultSet reads
 * ExecutionMode to choose a single query, a bulk load through a session-side table, one execution
 * per VALUES row, or a batch manager. Column metadata for TargetTable is fetched once and cached
 * in ColumnMetadata, which validation, rewrites and every path share. When the
 * UpdateLastResultInfo property is on, per-row outcome rows go to the session's last-result table,
 * which GetParameters2 recreates empty before use.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
	internal class InsertCommand3 : StatementBase
	{
		/// <summary>
		/// Path chosen by ResolveInsertMethod: 0 runs the statement as one query, 1 bulk loads, 2
		/// executes row by row, and 3 uses the batch manager; OpenResultSet sends any other value
		/// to the row-by-row path.
		/// </summary>
		protected internal int ExecutionMode;

		/// <summary>
		/// Set in ResolveTable when the optimization option list names PreBuildBatchParameters;
		/// ExecuteWithBatchManager then clears each row's parameter collection after queueing it.
		/// </summary>
		protected internal bool PreBuildParameters = false;

		/// <summary>
		/// Lazily filled by GetResultFlags; zero means not yet computed.
		/// </summary>
		protected internal int ResultFlags = 0;

		/// <summary>
		/// Option key whose text ResolveInsertMethod reads to override the computed execution path.
		/// </summary>
		protected internal DbOptions InsertOptimizationOption;

		/// <summary>
		/// When true, the bulk, multiple and batch paths fall back to column types taken from the
		/// statement's own values if metadata lookup throws.
		/// </summary>
		protected internal bool SupportsInsertWithoutCreateTable = false;

		/// <summary>
		/// Cache for GetColumnMetadata; once set, later calls return it without querying metadata
		/// again.
		/// </summary>
		protected internal ColumnInfo[] ColumnMetadata;

		/// <summary>
		/// Result kept open by ProcessResultSet when execution flag 0x20 is set; CloseStatement
		/// closes and clears it.
		/// </summary>
		protected internal IResultSet PendingResult;

		public InsertCommand3()
			: base()
		{
			// ExecutionMode stays 0 unless NormalizeStatement runs with the connection's bool
			// setting off, so a statement that skips normalization always runs as a single query.
			InsertOptimizationOption = DbOptions.InsertOptimizationBehavior;
			ExecutionMode = 0;
		}

		public override void ResolveTable()
		{
			base.ResolveTable();
			// Both options are read after the base class resolves the table, so they reflect the
			// connection that statement is bound to.
			SupportsInsertWithoutCreateTable = base.Connection.GetDbOptionBool(DbOptions.SupportInsertWithoutCreateTable, false);
			string[] options = base.Connection.GetDbOptionStringsOr(DbOptions.OptimizationEtc, null);
			if (!StringHelper.QB(options, "PreBuildBatchParameters"))
			{
				return;
			}
			PreBuildParameters = true;
		}

		public override void CloseStatement()
		{
			// Mirrors the cleanup in RunQuery: in temp-table or staged mode with caching allowed,
			// the session-side copy of the target table is dropped when the statement closes.
			if ((IsTempTableMode() || IsStagedMode()) && AllowCaching)
			{
				BulkRowsTable rowsTable = base.Connection.GetSessionConnection();
				SqlTable table = GetTargetTable();
				if (table != null && rowsTable.TableExists(table))
				{
					rowsTable.DropTable(table);
				}
			}
			IResultSet pending = PendingResult;
			if (pending != null)
			{
				// Close errors are swallowed so that base.CloseStatement still runs; the field is
				// cleared either way so a second close does nothing.
				try
				{
					pending.Close();
				}
				catch (Exception)
				{
				}
				PendingResult = null;
			}
			base.CloseStatement();
		}

		public override IResultSet OpenResultSet()
		{
			if (ExecutionMode == 0)
			{
				// Dispatch on the mode set by NormalizeStatement. Example: a three-row VALUES
				// insert with BatchOperationMode "General" gets mode 3 and runs through
				// ExecuteWithBatchManager.
				return RunQuery();
			}
			if (ExecutionMode == 1)
			{
				return ExecuteBulk();
			}
			return (ExecutionMode == 3) ? ExecuteWithBatchManager() : ExecuteMultiple();
		}

		/// <summary>
		/// Runs the statement as one query. The prepared statement is built on first use and reused
		/// on later calls while both CurrentStatement and PreparedQuery are set.
		/// </summary>
		protected internal IResultSet RunQuery()
		{
			IDataAccess dataAccess = GetDataAccess();
			IResultSet result;
			try
			{
				if (CurrentStatement == null || PreparedQuery == null)
				{
					TargetTable = base.GetTable3();
					SQLQuery query = new SQLQuery(Parser, Attempt, null, GetText());
					CurrentStatement = CreateStatement2(dataAccess, query);
				}
				result = dataAccess.ExecuteQuery(CurrentStatement, Parameters, ExecutionFlags);
			}
			catch (Exception ex)
			{
				// Without UpdateLastResultInfo the exception propagates unchanged; with it, a
				// failure row is recorded first (outside temp-table and staged modes) and the same
				// exception is then rethrown.
				if (!base.Connection.GetBoolProperty("UpdateLastResultInfo", false))
				{
					throw;
				}
				if (!(IsTempTableMode() || IsStagedMode()))
				{
					BulkRowsTable rowsTable = base.Connection.GetSessionConnection();
					// Recreates the last-result table empty, so after a failure it holds only this
					// one failure row.
					GetParameters2();
					int columnCount = rowsTable.GetResultColumns().GetCount();
					DataTypeList row = new DataTypeList();
					// The fixed fields are written in the same order as the success rows written
					// in ProcessResultSet: a success flag, an empty status code, the error message,
					// an empty description and an affected count of zero.
					row.Add("false");
					row.Add(null);
					row.Add(StringHelper.GetMessage(ex));
					row.Add(null);
					row.Add("0");
					// Pads with nulls up to the result table's column count. Example: with 7
					// result columns, the 5 fixed fields get 2 trailing nulls.
					while (row.A() < columnCount)
					{
						row.Add(null);
					}
					rowsTable.UpdateRows(BulkRowsTable.LastResultTable, row);
				}
				throw;
			}
			finally
			{
				// Runs on success and failure alike, so the session-side table is never left
				// behind by this path in temp-table or staged mode.
				if (AllowCaching && (IsTempTableMode() || IsStagedMode()))
				{
					BulkRowsTable rowsTable = base.Connection.GetSessionConnection();
					SqlTable table = GetTargetTable();
					if (table != null && rowsTable.TableExists(table))
					{
						rowsTable.DropTable(table);
					}
				}
			}
			try
			{
				// Evicts the target table from the linked cache after a successful write.
				// InvalidateCache logs its own errors, but if anything still throws here the open
				// result is closed before rethrowing so it is not leaked.
				InvalidateCache();
				return result;
			}
			catch (Exception)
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
				throw;
			}
		}

		protected internal override void CheckApiLimits()
		{
			// In temp-table or staged mode with normalization enabled, the last-result table is
			// reset before the base class checks its limits.
			if (EnableNormalization && (IsTempTableMode() || IsStagedMode()))
			{
				GetParameters2();
			}
			base.CheckApiLimits();
		}

		protected internal override void OnInitialize()
		{
			// Parameters are bound only when the connection's bool setting is off; the same guard
			// wraps all of NormalizeStatement.
			if (!base.Connection.GetBoolSetting())
			{
				BindParameters();
			}
		}

		/// <summary>
		/// Order matters: parameters are bound before rewrites, the table is re-resolved if a
		/// rewrite changed the statement, capability and column checks then run on the rewritten
		/// statement, and the execution path is chosen last.
		/// </summary>
		public override void NormalizeStatement()
		{
			if (!base.Connection.GetBoolSetting())
			{
				BindParameters();
				if (ApplyRewrites())
				{
					TargetTable = base.GetTable3();
				}
				if (!base.Connection.GetSettings().B() && UseFilters)
				{
					CheckTableCapabilities();
				}
				string[] validations = base.Connection.GetDbOptionStringsOr(DbOptions.ValidateInsertColumns, null);
				// Column validation runs only when the settings flag is off and the
				// ValidateInsertColumns option lists at least one check name.
				if (!(base.Connection.GetSettings().B() || validations == null || validations.Length == 0))
				{
					ValidateColumnFlags(Parser.GetInsert(), GetColumnMetadata(GetMetadata()), validations);
				}
				ExecutionMode = ResolveInsertMethod();
			}
		}

		public override void ApplyPassThrough()
		{
			base.ApplyPassThrough();
			if (AllowPassThrough && Parser.GetInsert() != null)
			{
				// Grants the INSERT permission only when pass-through is allowed and the parsed
				// statement is an INSERT.
				base.SetOption(ConnectionPermissions.p, "INSERT");
			}
			if (!base.Connection.GetBoolSetting())
			{
				ApplyCatalogSchemaFilter();
				// IsTempTableMode returns false in this class, so this throw happens only when an
				// override reports temp-table mode while bulk insert mode is off.
				if (IsTempTableMode() && !IsBulkInsertMode())
				{
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Batch operations are not supported.");
				}
			}
		}

		protected internal override IResultSet ProcessResultSet(IResultSet resultSet)
		{
			// Hands the base-processed result to the cache session and, when UpdateLastResultInfo
			// is on outside temp-table and staged modes, writes one success row per cached row
			// into the last-result table.
			resultSet = base.ProcessResultSet(resultSet);
			CacheSession cacheSession = base.Connection.GetCacheSession();
			cacheSession.e(TargetTable, Parser, resultSet);
			if (base.Connection.GetBoolProperty("UpdateLastResultInfo", false) && !IsTempTableMode() && !IsStagedMode())
			{
				GetParameters2();
				BulkRowsTable rowsTable = base.Connection.GetSessionConnection();
				ItemCollection<IPropertyBag> rows = cacheSession.L();
				for (int i = 0; i < rows.GetCount(); i++)
				{
					IPropertyBag rowValues = rows.ItemAt(i);
					DataTypeList row = new DataTypeList();
					row.Add("true");
					row.Add(null);
					row.Add(null);
					row.Add(null);
					// Each success row carries the cache session's affected count, formatted as a
					// string to match the "0" written for failures in RunQuery.
					row.Add("" + cacheSession.z());
					ItemCollection<ColumnInfo> columns = rowsTable.GetResultColumns();
					// The first five result columns are the fixed outcome fields; each remaining
					// column is filled by looking up its name in the cached row's values.
					for (int j = 5; j < columns.GetCount(); j++)
					{
						row.Add(rowValues.jl(columns.ItemAt(j).GetColumnName()));
					}
					rowsTable.UpdateRows(BulkRowsTable.LastResultTable, row);
				}
			}
			int rowsAffected = resultSet.GetRowsAffected();
			// Bit 0x20 of ExecutionFlags keeps a result from the cache session open for later
			// reads; without it the driver result is closed now. Either way the caller gets only a
			// row count.
			if ((ExecutionFlags & 0x20) > 0)
			{
				PendingResult = cacheSession.pY();
			}
			else
			{
				resultSet.Close();
			}
			return new ResultSetBuilder(base.Connection, null).WithRowCount(rowsAffected).GetResultSet();
		}

		/// <summary>
		/// Returns true when any rewrite changed the statement; NormalizeStatement then re-resolves
		/// TargetTable.
		/// </summary>
		public override bool ApplyRewrites()
		{
			if (!base.Connection.GetBoolSetting())
			{
				BitAsBoolNormalizer normalizer = new BitAsBoolNormalizer(base.Connection);
				if (base.Connection.GetBoolProperty("AllowNormalizeBitAsBool", false))
				{
					// Bit columns are made known to the normalizer only when
					// AllowNormalizeBitAsBool is set; the normalizer's Modify result decides
					// whether the parser is replaced.
					normalizer.G(GetColumnMetadata(GetMetadata()));
				}
				if (normalizer.Modify(Parser))
				{
					ReplaceParser(Parser);
				}
			}
			bool changed = ExpandAsteriskSelect();
			// Default normalizations are used unless ShouldNormalize is true, in which case the
			// session's configured normalization option list is used.
			string[] args = ((!ShouldNormalize()) ? NormalizationOption.DEFAULT_NORMALIZATIONS : ((string[])Session.GetDbOptionValue(DbOptions.NormalizationOptions)));
			NormalizationOption option = NormalizationOption.BuildNormalizationOption(args);
			NormalizeWith(Parser, option);
			if (option.NormalizeResolveObjectNames())
			{
				changed = true;
			}
			if (base.ApplyRewrites())
			{
				changed = true;
			}
			if (Parser.GetStatementType() == StatementType.INSERT)
			{
				SqlInsertStatement insert = Parser.GetInsert();
				// Default columns are filled in only for an INSERT with no column list and no
				// SELECT source, and only when the settings flag is off.
				if (!(base.Connection.GetSettings().B() || insert.GetColumns().Size() != 0 || insert.GetSelect() != null))
				{
					return changed | SetDefaultColumns(insert);
				}
			}
			return changed;
		}

		protected internal virtual bool IsTempTableMode()
		{
			return false;
		}

		protected internal virtual SqlTable GetTargetTable()
		{
			return null;
		}

		/// <summary>
		/// True when BatchOperationMode is "General" or the connection lists BULK_INSERT among the
		/// bulk operation kinds for this statement.
		/// </summary>
		protected internal virtual bool IsBulkInsertMode()
		{
			return StringHelper.IsKeyMatch("General", base.Connection.GetDbOptionText(DbOptions.BatchOperationMode)) || StringHelper.QB(base.Connection.GetBulkOperationKinds(Parser.GetStatement()), "BULK_INSERT");
		}

		protected internal virtual bool IsStagedMode()
		{
			return false;
		}

		/// <summary>
		/// Builds an INSERT ... SELECT that copies the listed columns from the temp table derived
		/// from TargetTable. Example: columns a, b give "INSERT INTO T (a, b) SELECT a, b FROM"
		/// followed by that temp table.
		/// </summary>
		protected internal virtual string BuildInsertFromTemp(SqlCollection<SqlColumn> columns, ColumnInfo[] columnInfos)
		{
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			string columnList = builder.BuildColumns(columns);
			return "INSERT INTO " + builder.BuildTable(TargetTable) + " (" + columnList + ") SELECT " + columnList + " FROM " + builder.BuildTable(SqlUtilities.BuildTempTable(TargetTable));
		}

		/// <summary>
		/// Temp-table mode always runs as a single query. Otherwise the path computed from the
		/// statement can be forced by the option text: NONE gives 0, BULK 1, MULTIPLE 2,
		/// BATCH_MANAGER 3; any other non-empty text keeps the computed value.
		/// </summary>
		protected internal int ResolveInsertMethod()
		{
			if (IsTempTableMode())
			{
				return 0;
			}
			int result = GetInsertMethod(GetMetadata(), Parser.GetStatement());
			string behavior = base.Connection.GetDbOptionText(InsertOptimizationOption);
			if (!StringHelper.IsNullOrEmpty(behavior))
			{
				if (StringHelper.IsKeyMatch(behavior, "NONE"))
				{
					result = 0;
				}
				else if (StringHelper.IsKeyMatch(behavior, "BULK"))
				{
					result = 1;
				}
				else if (StringHelper.IsKeyMatch(behavior, "MULTIPLE"))
				{
					result = 2;
				}
				else if (StringHelper.IsKeyMatch(behavior, "BATCH_MANAGER"))
				{
					result = 3;
				}
			}
			return result;
		}

		protected internal virtual int GetInsertMethod(IDataMetadata metadata, SqlStatement statement)
		{
			if (statement is SqlInsertStatement)
			{
				SqlCollection<SqlExpression[]> values = ((SqlInsertStatement)statement).GetValues();
				// Zero or one VALUES row runs as a plain query; only multi-row inserts go to the
				// batch, bulk or multiple paths.
				if (values.Size() <= 1)
				{
					return 0;
				}
				// For several rows: "General" batch mode gives 3, otherwise bulk insert mode gives
				// 1, otherwise 2. Example: 4 rows, mode not "General", BULK_INSERT listed gives 1.
				return ((!StringHelper.IsKeyMatch("General", base.Connection.GetDbOptionText(DbOptions.BatchOperationMode))) ? ((!IsBulkInsertMode()) ? 2 : 1) : 3);
			}
			return 0;
		}

		protected internal void CheckTableCapabilities()
		{
			if (TargetTable == null)
			{
				return;
			}
			IStatementFormatter customizer = (IStatementFormatter)base.Connection.GetDbOptionValue(DbOptions.TableCapabilityErrorCustomizer);
			// An optional customizer supplies extra detail text, which is appended to either error
			// raised below.
			string detail = ((customizer == null) ? null : customizer.l(base.Connection, Parser, Parser.GetStatementType()));
			if (!base.Connection.GetDbOptionFlag(DbOptions.AllowUpdateView))
			{
				// Unless views may be updated, finding any view under the target's name rejects
				// the statement.
				TableInfo[] views = QueryTableInfo(GetMetadata(), "VIEW");
				if (views != null && views.Length > 0)
				{
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, AppendDetail("Views cannot be inserted, updated or deleted.", detail));
				}
			}
			TableInfo[] tables = QueryTableInfo(GetMetadata(), "TABLE");
			// The capability check applies only when exactly one table matches; zero or several
			// matches skip it silently.
			if (tables == null || tables.Length != 1)
			{
				return;
			}
			string capability = null;
			string operation = null;
			if (Parser.GetStatementType() == StatementType.INSERT)
			{
				capability = "IsInsertable";
				operation = "INSERT";
			}
			else if (Parser.GetStatementType() == StatementType.UPDATE)
			{
				capability = "IsUpdateable";
				operation = "UPDATE";
			}
			else if (Parser.GetStatementType() == StatementType.DELETE)
			{
				capability = "IsDeletable";
				operation = "DELETE";
			}
			else if (Parser.GetStatementType() == StatementType.UPSERT)
			{
				capability = "IsUpsertable";
				operation = "UPSERT";
			}
			// A missing capability value is read as true, so only an explicit false rejects the
			// operation. Statement types other than the four listed skip the check.
			if (!(capability == null || StringHelper.Qc(tables[0].GetExtraInfo(capability), true)))
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, AppendDetail(StringHelper.FormatString("Unable to perform '{0}' operation on '{1}' table.", operation, TargetTable.GetName()), detail));
			}
		}

		/// <summary>
		/// Example: "Views cannot be inserted, updated or deleted." with detail " See log " gives
		/// the message, a space and "See log"; an empty detail returns the trimmed message alone.
		/// </summary>
		private string AppendDetail(string message, string detail)
		{
			if (StringHelper.IsNullOrEmpty(message))
			{
				message = "An unknown exception occurred.";
			}
			message = message.Trim();
			if (StringHelper.IsNullOrEmpty(detail))
			{
				return message;
			}
			detail = detail.Trim();
			return message + " " + detail;
		}

		protected internal virtual int GetResultFlags()
		{
			if (ResultFlags == 0)
			{
				// The result is cached, but a computed value of 0 is indistinguishable from not
				// yet computed, so it is fetched again on every call.
				ResultFlags = BatchUpdateValidator.GetUpdateOptionFlags(base.Connection, 1);
			}
			return ResultFlags;
		}

		protected internal override ColumnInfo[] GetColumnMetadata(IDataMetadata metadata)
		{
			if (ColumnMetadata == null)
			{
				// Requires TargetTable to be resolved. The metadata argument is used only on the
				// first call; later calls return the cached array.
				ColumnMetadata = metadata.GetColumnMetadata(TargetTable.GetCatalog(), TargetTable.GetSchema(), TargetTable.GetName());
			}
			return ColumnMetadata;
		}

		protected internal IResultSet ExecuteParsed(SqlParser parser, QueryParameterCollection parameters)
		{
			SqlStatement statement = parser.GetStatement();
			// The statement is rendered back to SQL and parsed again, so normalization and value
			// binding work on a fresh parse tree. Parameter values are bound only when the
			// collection is non-empty.
			parser = SqlParser.Parse(SqlBuilder.CreateBuilder().Build(statement));
			Normalize(parser);
			if (parameters != null && parameters.Size() > 0)
			{
				BindParameterValues(parser, parameters, Session.GetTimeFormats());
			}
			IDataAccess dataAccess = GetDataAccess();
			SQLQuery query = new SQLQuery(parser, GetAttempt(), null, null);
			// Replaces CurrentStatement, so a later RunQuery reuses the statement built here while
			// PreparedQuery is set.
			CurrentStatement = CreateStatement2(dataAccess, query);
			return dataAccess.ExecuteQuery(CurrentStatement, parameters, GetExecutionFlags());
		}

		protected internal void GetParameters2()
		{
			BulkRowsTable rowsTable = base.Connection.GetSessionConnection();
			// Drops any existing last-result table before creating a new one, so rows from an
			// earlier execution never mix with the next.
			if (rowsTable.TableExists(BulkRowsTable.LastResultTable))
			{
				rowsTable.DropTable(BulkRowsTable.LastResultTable);
			}
			rowsTable.CreateResultsTable();
		}

		protected internal IResultSet ReadBulkResult(SqlParser parser, QueryParameterCollection parameters)
		{
			GetParameters2();
			// The insert's own result is closed unread; the affected count is taken from the rows
			// written into the last-result table during the insert.
			IResultSet insertResult = ExecuteParsed(parser, parameters);
			if (insertResult != null)
			{
				insertResult.Close();
			}
			BulkRowsTable rowsTable = base.Connection.GetSessionConnection();
			DataReaderBase reader = rowsTable.OpenReader(BulkRowsTable.LastResultTable);
			int total = 0;
			int successIndex = reader.GetOrdinal("Success");
			int affectedIndex = reader.GetOrdinal("AffectedRows");
			int messageIndex = reader.GetOrdinal("ErrorMessage");
			int statusIndex = reader.GetOrdinal("ErrorStatusCode");
			while (reader.MoveNext())
			{
				// An unreadable or missing count defaults to 1, and a successful row with a
				// negative count also adds 1. Example: success rows with counts "3", "-1" and "x"
				// total 5.
				int affected = StringHelper.ParseInt(reader.GetString(affectedIndex), 1);
				if (StringHelper.Qc(reader.GetString(successIndex), false))
				{
					total += ((affected >= 0) ? affected : 1);
					continue;
				}
				// The first failed row stops reading: the reader is closed and an error is raised
				// with its message, or a generic message when empty, and its status code,
				// defaulting to "BatchException".
				string code = StringHelper.NullToEmpty(reader.GetString(statusIndex), "BatchException");
				string message = reader.GetString(messageIndex);
				reader.Close();
				throw DriverErrors.CreateFromRecord(new ErrorRecord.Builder().WithSource(ErrorSource.BULK).WithMessage(StringHelper.IsNullOrEmpty(message) ? "An unknown exception occurred." : message)
					.WithPropertyIfNonEmpty("exception.code", code)
					.Build());
			}
			reader.Close();
			return new ResultSetBuilder(base.Connection, null).WithRowCount(total).GetResultSet();
		}

		protected internal TableInfo[] QueryTableInfo(IDataMetadata metadata, string kind)
		{
			string catalog;
			string schema;
			// Returns null without a resolved table. A missing catalog or schema falls back to the
			// session's, with an empty session value passed on as null.
			if (TargetTable == null)
			{
				return null;
			}
			if (!StringHelper.IsNullOrEmpty(TargetTable.GetCatalog()))
			{
				catalog = TargetTable.GetCatalog();
			}
			else
			{
				catalog = Session.GetCatalogName();
				if (catalog != null && catalog.Length == 0)
				{
					catalog = null;
				}
			}
			if (!StringHelper.IsNullOrEmpty(TargetTable.GetSchema()))
			{
				schema = TargetTable.GetSchema();
			}
			else
			{
				schema = Session.GetSchemaName();
				if (schema != null && schema.Length == 0)
				{
					schema = null;
				}
			}
			// A kind that key-matches "TABLE" queries tables; any other kind queries views.
			if (StringHelper.IsKeyMatch(kind, "TABLE"))
			{
				return metadata.GetTableMetadata(catalog, schema, TargetTable.GetName());
			}
			return metadata.GetViewMetadata(catalog, schema, TargetTable.GetName());
		}

		protected internal bool ExpandAsteriskSelect()
		{
			bool result = false;
			SqlStatement statement = Parser.GetStatement();
			if ((statement is SqlInsertStatement) && ((SqlInsertStatement)statement).GetSelect() != null && ((SqlInsertStatement)statement).GetSelect().IsAsteriskQuery())
			{
				SqlParser selectParser = new SqlParser(((SqlInsertStatement)statement).GetSelect());
				SqlParser expanded = WildcardExpander.ExpandForMetadataSource(selectParser, this);
				// The expanded SELECT replaces the original only when expansion actually removed
				// the asterisk; otherwise the statement is left unchanged and false is returned.
				result = !expanded.GetSelect().IsAsteriskQuery();
				if (result)
				{
					((SqlInsertStatement)Parser.GetStatement()).SetSelect(expanded.GetSelect());
				}
			}
			return result;
		}

		/// <summary>
		/// Builds one parameterized statement and queues it once per VALUES row, each row with its
		/// own parameters, then runs the whole batch and sums the per-entry counts.
		/// </summary>
		private IResultSet ExecuteWithBatchManager()
		{
			IBatchOperationMgr batchManager = base.Connection.CreateBatchOperation(Parser.GetStatement());
			SqlXsertStatement statement = ((Parser.GetStatementType() != StatementType.INSERT) ? Parser.GetUpsert() : Parser.GetInsert());
			SqlCollection<SqlColumn> columns = statement.GetColumns();
			ColumnInfo[] columnInfos = null;
			try
			{
				columnInfos = GetColumnMetadata(GetMetadata());
			}
			catch (Exception)
			{
				if (!SupportsInsertWithoutCreateTable)
				{
					throw;
				}
				columnInfos = BuildColumnsFromValues(statement.GetColumns());
			}
			// Parameter types come from the matched metadata by position, so the matched array is
			// indexed in step with each row's values.
			ColumnInfo[] matched = MatchColumns(columns, columnInfos);
			SqlCollection<SqlExpression[]> values = statement.GetValues();
			SqlTextBuilder text = new SqlTextBuilder();
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			// Example: INSERT into T with columns a, b produces "INSERT INTO T (a, b) VALUES (@p0,
			// @p1)"; an upsert uses its own statement type name.
			text.Append(ConnectionHelpers.GetStatementTypeName(Parser.GetStatementType())).Append(" INTO ").Append(TargetTable.GetFullName()).Append(" (")
				.Append(builder.BuildColumns(columns))
				.Append(") VALUES (");
			for (int i = 0; i < columns.Size(); i++)
			{
				if (i != 0)
				{
					text.Append(", ");
				}
				text.Append("@p" + i);
			}
			text.Append(")");
			SqlParser insertParser = SqlParser.Parse(text.ToString());
			int total = 0;
			int rowCount = values.Size();
			for (int j = 0; j < rowCount; j++)
			{
				QueryParameterCollection parameters = new QueryParameterCollection(rowCount);
				SqlExpression[] row = values.Get(j);
				for (int index = 0; index < row.Length; index++)
				{
					object originalValue = row[index].Evaluate().GetOriginalValue();
					parameters.Add(new QueryParameter("@p" + index, matched[index].GetDataType(), originalValue));
				}
				batchManager.AddBatch(null, insertParser, parameters);
				// Each row is released from the statement once queued, and the collection is
				// cleared after the loop, so afterwards the statement holds no VALUES rows.
				values.Set(j, null);
				if (PreBuildParameters)
				{
					parameters.Clear();
				}
			}
			values.Clear();
			try
			{
				int[] counts = batchManager.ExecuteBatch();
				if (counts != null)
				{
					// Entries are checked in order; the first entry with a recorded error is
					// thrown, ending the sum. ClearBatch runs whether or not an error is thrown.
					for (int i = 0; i < counts.Length; i++)
					{
						Exception batchError = batchManager.GetBatchError(i);
						if (batchError != null)
						{
							throw batchError;
						}
						total += counts[i];
					}
				}
			}
			finally
			{
				batchManager.ClearBatch();
			}
			return new ResultSetBuilder(base.Connection, null).WithRowCount(total).GetResultSet();
		}

		/// <summary>
		/// Creates a session-side table with the matched columns, writes every VALUES row into it
		/// with converters prepared from the column metadata, then copies the rows into the target
		/// with INSERT ... SELECT and reads the outcome from the last-result table.
		/// </summary>
		private IResultSet ExecuteBulk()
		{
			SqlXsertStatement statement = ((Parser.GetStatementType() != StatementType.INSERT) ? Parser.GetUpsert() : Parser.GetInsert());
			SqlTable table = TargetTable;
			SqlCollection<SqlColumn> columns = statement.GetColumns();
			BulkRowsTable rowsTable = base.Connection.GetSessionConnection();
			ColumnInfo[] columnInfos;
			try
			{
				columnInfos = GetColumnMetadata(GetMetadata());
			}
			catch (Exception)
			{
				if (!SupportsInsertWithoutCreateTable)
				{
					throw;
				}
				columnInfos = BuildColumnsFromValues(columns);
			}
			IResultSet result;
			try
			{
				rowsTable.CreateTable(table, MatchColumns(columns, columnInfos));
				BatchTable batchTable = base.Connection.GetLinkedCache().G().S(table, false);
				TempTableWriter writer = new TempTableWriter(base.Connection, batchTable);
				writer.PrepareConverters(columns, columnInfos);
				writer.BindRows(columns, statement.GetValues(), Parameters);
				result = ReadBulkResult(SqlParser.Parse(BuildInsertFromTemp(columns, null)), null);
			}
			finally
			{
				// Drops the session-side table and resets the rows table even when loading or
				// copying fails.
				rowsTable.DropTable(table);
				rowsTable.Reset();
			}
			return result;
		}

		/// <summary>
		/// Runs the same parameterized statement text once per VALUES row and sums the affected
		/// counts. The text is parsed again on each row, and each row's result is closed even when
		/// execution fails.
		/// </summary>
		private IResultSet ExecuteMultiple()
		{
			SqlXsertStatement statement = ((Parser.GetStatementType() != StatementType.INSERT) ? Parser.GetUpsert() : Parser.GetInsert());
			SqlCollection<SqlColumn> columns = statement.GetColumns();
			ColumnInfo[] columnInfos = null;
			try
			{
				columnInfos = MatchColumns(columns, GetColumnMetadata(GetMetadata()));
			}
			catch (Exception)
			{
				if (!SupportsInsertWithoutCreateTable)
				{
					throw;
				}
				columnInfos = BuildColumnsFromValues(columns);
			}
			SqlCollection<SqlExpression[]> values = statement.GetValues();
			SqlTextBuilder text = new SqlTextBuilder();
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			text.Append(ConnectionHelpers.GetStatementTypeName(Parser.GetStatementType())).Append(" INTO ").Append(TargetTable.GetFullName()).Append(" (")
				.Append(builder.BuildColumns(columns))
				.Append(") VALUES (");
			for (int i = 0; i < columns.Size(); i++)
			{
				if (i != 0)
				{
					text.Append(", ");
				}
				text.Append("@p" + i);
			}
			text.Append(")");
			int total = 0;
			for (int j = 0; j < values.Size(); j++)
			{
				SqlExpression[] row = values.Get(j);
				QueryParameterCollection parameters = new QueryParameterCollection();
				for (int index = 0; index < row.Length; index++)
				{
					object originalValue = row[index].Evaluate().GetOriginalValue();
					parameters.Add(new QueryParameter("@p" + index, columnInfos[index].GetDataType(), originalValue));
				}
				IResultSet rowResult = null;
				try
				{
					rowResult = ExecuteParsed(SqlParser.Parse(text.ToString()), parameters);
					total += rowResult.GetRowsAffected();
				}
				finally
				{
					if (rowResult != null)
					{
						rowResult.Close();
					}
				}
			}
			return new ResultSetBuilder(base.Connection, null).WithRowCount(total).GetResultSet();
		}

		/// <summary>
		/// Without FlexibleSchema, each statement column picks up every metadata entry whose name
		/// key-matches it, in statement column order. With FlexibleSchema, entries are built from
		/// each column's name and alias without consulting metadata.
		/// </summary>
		private ColumnInfo[] MatchColumns(SqlCollection<SqlColumn> columns, ColumnInfo[] columnInfos)
		{
			bool flexibleSchema = base.Connection.GetDbOptionBool(DbOptions.FlexibleSchema, false);
			ColumnCollection matched = new ColumnCollection();
			SqlCollectionEnum<SqlColumn> enumerator = columns.GetEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					SqlColumn column = enumerator.Current;
					if (!flexibleSchema)
					{
						for (int i = 0; i < columnInfos.Length; i++)
						{
							ColumnInfo info = columnInfos[i];
							if (StringHelper.IsKeyMatch(column.GetColumnName(), info.GetColumnName()))
							{
								matched.AddItem(info);
							}
						}
					}
					else
					{
						matched.AddItem(new ColumnInfo(column.GetColumnName(), column.GetAlias()));
					}
				}
			}
			finally
			{
				if (enumerator != null)
				{
					((IDisposable)enumerator).Dispose();
				}
			}
			return matched.L();
		}

		/// <summary>
		/// Fallback metadata when the table's metadata can't be read: each column's type is taken
		/// from evaluating its value expression, and the provider maps that type.
		/// </summary>
		private ColumnInfo[] BuildColumnsFromValues(SqlCollection<SqlColumn> columns)
		{
			ColumnCollection result = new ColumnCollection();
			ProviderHost provider = base.Connection.GetMetadataProvider();
			for (int i = 0; i < columns.Size(); i++)
			{
				SqlColumn column = columns.Get(i);
				SqlValue value = column.GetValueExpr().Evaluate();
				string tableName = column.GetTableName();
				string columnName = column.GetColumnName();
				result.AddItem(new ColumnInfo(tableName, tableName, columnName, columnName, value.GetDataType(), provider.XV(value.GetDataType())));
			}
			return result.L();
		}

		private void InvalidateCache()
		{
			// Cache eviction is best effort; failures are logged at level 4 and never reach the
			// caller.
			try
			{
				RealDataAccessHolder holder = base.Connection.GetLinkedCache().B(false);
				if (holder != null)
				{
					holder.RemoveTable(StringHelper.fb(TargetTable.GetName()));
				}
			}
			catch (Exception ex)
			{
				base.Connection.LogMessage(4, LogModule.MetaCache, MessageFormatter.L("Cache failed: {0}", StringHelper.GetMessage(ex)));
			}
		}

		/// <summary>
		/// Each flag is enabled by its name appearing in the list. Example: flags ["ReadOnly"]
		/// reject a column whose metadata is read-only, while a column absent from metadata passes
		/// unless "NotExists" is also listed.
		/// </summary>
		protected internal static void ValidateColumnFlags(SqlInsertStatement insert, ColumnInfo[] columnInfos, string[] flags)
		{
			if (insert == null || columnInfos == null)
			{
				return;
			}
			bool checkReadOnly = StringHelper.QJ(flags, "ReadOnly") > -1;
			bool checkNullable = StringHelper.QJ(flags, "Nullable") > -1;
			bool checkExists = StringHelper.QJ(flags, "NotExists") > -1;
			SqlCollectionEnum<SqlColumn> enumerator = insert.GetColumns().GetEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					SqlColumn column = enumerator.Current;
					bool found = false;
					for (int j = 0; j < columnInfos.Length; j++)
					{
						ColumnInfo info = columnInfos[j];
						if (!StringHelper.IsKeyMatch(column.GetColumnName(), info.GetColumnName()))
						{
							continue;
						}
						found = true;
						if (checkReadOnly && info.GetIsReadonly())
						{
							throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Column [{0}] could not be inserted. This column is read-only.", column.GetColumnName());
						}
						// The null check applies only when the value can be evaluated now and
						// evaluates to the shared null value instance.
						if (checkNullable && !info.GetIsNullable() && column.GetValueExpr() != null && column.GetValueExpr().IsEvaluatable() && column.GetValueExpr().Evaluate() == SqlValue.GetNullValueInstance())
						{
							throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Column [{0}] could not be inserted. This column can`t be null.", column.GetColumnName());
						}
					}
					if (checkExists && !found)
					{
						throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Column [{0}] could not be inserted. This column doesn't exist.", column.GetColumnName());
					}
				}
			}
			finally
			{
				if (enumerator != null)
				{
					((IDisposable)enumerator).Dispose();
				}
			}
		}

		protected internal static bool IsWritableColumn(ColumnInfo column)
		{
			return !column.GetIsAutoIncrement() && !column.GetIsReadonly();
		}

		/// <summary>
		/// Fills in the column list of an INSERT written without one, using the writable metadata
		/// columns in table order; auto-increment and read-only columns are skipped.
		/// </summary>
		protected internal virtual bool SetDefaultColumns(SqlInsertStatement insert)
		{
			SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
			bool useValues = true;
			SqlCollection<SqlExpression[]> values = insert.GetValues();
			// With several rows every row must have the first row's length; columns are then named
			// without values, leaving the VALUES rows to supply them.
			if (values.Size() > 1)
			{
				int count = values.Get(0).Length;
				for (int i = 0; i < values.Size(); i++)
				{
					SqlExpression[] row = values.Get(i);
					if (row.Length != count)
					{
						throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "The number of columns for each row in a table value constructor must be the same.");
					}
				}
				useValues = false;
			}
			// An empty first row adds no columns and reports no change.
			if (values.Get(0).Length <= 0)
			{
				return false;
			}
			ColumnInfo[] columnInfos = GetColumnMetadata(GetMetadata());
			SqlExpression[] firstRow = values.Get(0);
			int valueIndex = 0;
			int columnIndex;
			for (columnIndex = 0; columnIndex < columnInfos.Length; columnIndex++)
			{
				// With a single row, values are paired with writable columns in order, and the
				// loop stops once all values are used.
				if (valueIndex >= firstRow.Length)
				{
					break;
				}
				ColumnInfo columnInfo = columnInfos[columnIndex];
				if (IsWritableColumn(columnInfo))
				{
					string columnName = columnInfo.GetColumnName();
					if (useValues)
					{
						columns.Add(new SqlGeneralColumn(columnName, firstRow[valueIndex++]));
					}
					else
					{
						columns.Add(new SqlGeneralColumn(columnName));
					}
				}
			}
			// Succeeds only if every value got a column and the loop reached the last metadata
			// column. Example: columns id (auto-increment), name, age with VALUES ('a', 3) fill
			// name and age and end at index 3; VALUES ('a') stops at index 2 and throws.
			if (firstRow.Length == columns.Size() && columnIndex == columnInfos.Length)
			{
				insert.SetColumns(columns);
				return true;
			}
			throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Column name or number of supplied values does not match table definition.");
		}
	}
}
