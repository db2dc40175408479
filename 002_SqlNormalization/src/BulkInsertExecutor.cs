/*
 * Runs an INSERT ... SELECT either as one statement or by executing the SELECT and writing its
 * rows to the target itself. NormalizeStatement checks the statement, applies rewrites and stores
 * ExecutionMode from ResolveInsertMethod; OpenResultSet then branches on that code.
 * GetInsertMethod produces the same codes: 0 passes the statement to the base query, 1 stages rows
 * in a temp table and copies them across with one INSERT ... SELECT per batch, 3 uses a batch
 * manager, and other values insert row by row. maxBatchSize, set in ResolveTable, decides how
 * often the temp-table and batch paths flush.
 */
using System;
using System.Text;
using SqlNormalization;

namespace SqlNormalization
{
	internal class BulkInsertExecutor : InsertCommand3
	{

    /// <summary>
    /// Rows per flush in InsertViaTempTable and InsertBatched. Zero or below, including the field's
    /// default 0 before ResolveTable runs, means every row goes in one final flush.
    /// </summary>
    private int maxBatchSize;

		public override void ResolveTable()
		{
			base.ResolveTable();
			// -1 is passed as the fallback, so when nothing else is returned, intermediate
			// flushing is turned off.
			maxBatchSize = Connection.DU("BatchSize", - 1);
		}

		public override EvdeFen.Sql.IResultSet OpenResultSet()
		{
			if (ExecutionMode == 0)
			{
				// Mode 0 means the connection takes INSERT ... SELECT as is, so no rows pass
				// through this class.
				return base.RunQuery();
			}
			EvdeFen.Sql.IResultSet ocursor = null;
			try
			{
				// The source SELECT runs once for every other mode. The finally block closes it
				// whichever path ran, including the row-by-row fallback reached from
				// InsertViaTempTable.
				ocursor = ExecuteSourceSelect();
				if (ExecutionMode == 1)
				{
					return InsertViaTempTable(ocursor);
				}
				if (ExecutionMode == 3)
				{
					return InsertBatched(ocursor);
				}
				// Mode 2, and any code not tested above, inserts one row per statement.
				return InsertRowByRow(ocursor, null);
			}
			finally
			{
				if (ocursor != null)
				{
					ocursor.Close();
				}
			}
		}

		public override void NormalizeStatement()
		{
			string[] csvIgnoreColumns;
			// When Connection.pF() returns true none of this runs, and ExecutionMode keeps
			// whatever value it already had.
			if (! Connection.pF())
			{
				BindParameters();
				if (ApplyRewrites())
				{
					// TargetTable is resolved again only when the rewrites changed the statement,
					// so it matches the rewritten parse.
					TargetTable = GetTable3();
				}
				if (!Connection.pw().B() && UseFilters)
				{
					CheckTableCapabilities();
				}
				csvIgnoreColumns = Connection.Ds(EvdeFen.Sql.DbOptions.ValidateInsertColumns, null);
				// The column check runs only for a non-empty list; null or an empty array skips
				// it.
				if (!(Connection.pw().B()) && csvIgnoreColumns != null && csvIgnoreColumns.Length > 0)
				{
					InsertCommand3.ValidateColumnFlags(Parser.GetInsert(), GetColumnMetadata(GetMetadata()), csvIgnoreColumns);
				}
				EvdeFen.Sql.SqlInsertStatement ins = Parser.GetInsert();
				// An explicit column list must match the SELECT's column count: INSERT INTO t (a,
				// b) SELECT x FROM s gives 2 against 1 and throws. An empty column list skips the
				// check.
				if (ins.GetColumns().Size() > 0 && ins.GetColumns().Size() != ins.GetSelect().GetColumns().Size())
				{
					throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.STMT, "Column count does not match value count.");
				}
				ExecutionMode = ResolveInsertMethod();
			}
		}

		public override bool ApplyRewrites()
		{
			if (! Connection.pF())
			{
				BitAsBoolNormalizer np = new BitAsBoolNormalizer(Connection);
				if (Connection.Dj("AllowNormalizeBitAsBool", false))
				{
					np.G(GetColumnMetadata(GetMetadata()));
				}
				// The parser is replaced only when Modify reports that it changed the statement.
				if (np.Modify(Parser))
				{
					ReplaceParser(Parser);
				}
			}
			bool norm = ExpandAsteriskSelect();
			// Session normalization options are used when ShouldNormalize allows it; otherwise the
			// default set applies.
			string[] normalizations = ShouldNormalize() ? (string[])Session.Xb(EvdeFen.Sql.DbOptions.NormalizationOptions) : EvdeFen.Sql.NormalizationOption.DEFAULT_NORMALIZATIONS;
			EvdeFen.Sql.NormalizationOption normOption = EvdeFen.Sql.NormalizationOption.BuildNormalizationOption(normalizations);
			NormalizeWith(Parser, normOption);
			// norm is OR-ed across every step, so the method returns true if any rewrite changed
			// the statement.
			norm |= normOption.NormalizeResolveObjectNames();
			norm |= base.ApplyRewrites();
			if (Parser.GetStatementType() == EvdeFen.Sql.StatementType.INSERT)
			{
				EvdeFen.Sql.SqlInsertStatement insInsert = Parser.GetInsert();
				// Default columns are filled in only for connections without INSERT ... SELECT
				// support, a source that is not a temp table, and no explicit column list.
				if (! SupportsInsertSelect() && !IsTempTableMode() && insInsert.GetColumns().Size() == 0)
				{
					norm |= SetDefaultColumns(insInsert);
				}
			}
			return norm;
		}

		protected internal override bool IsTempTableMode()
		{
			return SelectsFromTempTable();
		}

		protected internal override EvdeFen.Sql.SqlTable GetTargetTable()
		{
			// Returns the SELECT's own table only when its name is a temp table; in every other
			// case it returns null.
			if (Parser != null && Parser.GetInsert() != null && Parser.GetInsert().GetSelect() != null)
			{
				EvdeFen.Sql.SqlQueryStatement sel = Parser.GetInsert().GetSelect();
				string tableName = sel.GetTableName();
				if (tableName != null && EvdeFen.Sql.SqlUtilities.IsTempTable(tableName))
				{
					return sel.GetTable();
				}
			}
			return null;
		}

		protected internal override bool IsStagedMode()
		{
			// Staged mode needs both a non-temp source and INSERT ... SELECT support.
			// IsTempTableMode covers the temp-table source alone.
			return !SelectsFromTempTable() && SupportsInsertSelect();
		}

		protected internal override int GetInsertMethod(EvdeFen.Sql.IDataMetadata aMd, EvdeFen.Sql.SqlStatement aStmt)
		{
			if (!SupportsInsertSelect())
			{
				int mode;
				// Without INSERT ... SELECT support, a "General" batch mode wins (3), then bulk
				// insert mode (1), and otherwise 2. With support the result is always 0.
				if (StringHelper.IsKeyMatch("General", Connection.gB(EvdeFen.Sql.DbOptions.BatchOperationMode)))
				{
					mode = 3;
				}
				else
				{
                                    if (IsBulkInsertMode())
                                    {
                                        mode = 1;
                                    }
                                    else
                                    {
					mode = 2;
                                    }
				}
				return mode;
			}
			return 0;
		}

		/// <summary>
		/// Builds the copy statement from the temp table to the target. With columns a, b and
		/// metadata aliases x, y the result is INSERT INTO &lt;target&gt; (&lt;a, b as built&gt;)
		/// SELECT [x], [y] FROM &lt;temp table of target&gt;.
		/// </summary>
		protected internal override string BuildInsertFromTemp(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> aCols, EvdeFen.Sql.ColumnInfo[] aColInfos)
		{
			EvdeFen.Sql.SqlBuilder builder = EvdeFen.Sql.SqlBuilder.CreateBuilder();
			string columnNames = builder.BuildColumns(aCols);
			SqlTextBuilder selInsertSb = new SqlTextBuilder();
			{
				int i = 0;
				while (i < aColInfos.Length)
				{
					if (i > 0)
					{
						selInsertSb.Append(", ");
					}
					EvdeFen.Sql.ColumnInfo colInfo = aColInfos[i];
					// The alias is preferred, and the column name is used when the alias is null
					// or empty. Each name is bracketed.
					selInsertSb.Append("[").Append(!(StringHelper.IsNullOrEmpty(colInfo.GetColumnAlias())) ? colInfo.GetColumnAlias() : colInfo.GetColumnName()).Append("]");
					i++;
				}
			}
			// The select list is kept as a string before selInsertSb is reused for the full
			// statement.
			string selCols = selInsertSb.ToString();
			selInsertSb.W(0);
			selInsertSb.Append("INSERT INTO ").Append(builder.BuildTable(TargetTable)).Append(StringHelper.IsNullOrEmpty(columnNames) ? "" : " (" + columnNames + ") ").Append("SELECT ").Append(selCols).Append(" FROM " + builder.BuildTable(EvdeFen.Sql.SqlUtilities.BuildTempTable(TargetTable)));
			return selInsertSb.ToString();
		}

		/// <summary>
		/// Lists every writable column from the target metadata, in metadata order, as the insert's
		/// columns. It always returns true, so ApplyRewrites counts it as a change.
		/// </summary>
		protected internal override bool SetDefaultColumns(EvdeFen.Sql.SqlInsertStatement aSelIns)
		{
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> cols = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn>();
			EvdeFen.Sql.ColumnInfo[] colInfos = GetColumnMetadata(this.GetMetadata());
			{
				int i = 0;
				while (i < colInfos.Length)
				{
					EvdeFen.Sql.ColumnInfo colInfo = colInfos[i];
					if (InsertCommand3.IsWritableColumn(colInfo))
					{
						string columnName = colInfo.GetColumnName();
						cols.Add(new EvdeFen.Sql.SqlGeneralColumn(columnName));
					}
					i++;
				}
			}
			aSelIns.SetColumns(cols);
			return true;
		}

		private bool SelectsFromTempTable()
		{
			if (Parser != null && Parser.GetInsert() != null && Parser.GetInsert().GetSelect() != null)
			{
				EvdeFen.Sql.SqlQueryStatement select = Parser.GetInsert().GetSelect();
				string tableName = select.GetTableName();
				return tableName != null && EvdeFen.Sql.SqlUtilities.IsTempTable(tableName);
			}
			return false;
		}

		private EvdeFen.Sql.IResultSet ExecuteSourceSelect()
		{
			if (SelectsFromTempTable())
			{
				// A temp-table source is not read row by row here; the statement must go the
				// direct way.
				throw new CodedException("Insert", "The bulk operation should be executed directly!");
			}
			EvdeFen.Sql.SqlQueryStatement sel = Parser.GetInsert().GetSelect();
			// Only the SELECT part runs, with the statement's parameters.
			return ExecuteParsed(new EvdeFen.Sql.SqlParser(sel), Parameters);
		}

		/// <summary>
		/// Stages each source row as strings, with a lower-cased column-name index map, in op rows
		/// for TargetTable. Every maxBatchSize rows it runs the copy statement, parsed once into r1
		/// and reused. With maxBatchSize 100 and 250 rows, flushes happen at 100 and 200, and the
		/// last 50 go in the final flush.
		/// </summary>
		private EvdeFen.Sql.IResultSet InsertViaTempTable(EvdeFen.Sql.IResultSet source)
		{
			EvdeFen.Sql.SqlInsertStatement insert = Parser.GetInsert();
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> cols = insert.GetColumns();
			BulkRowsTable op = Connection.wh();
			EvdeFen.Sql.ColumnInfo[] colInfos;
			try
			{
				colInfos = source.GetMetadata();
				op.CreateTable(TargetTable, colInfos);
				ValueConverter2 conv = Connection.wE();
				PropertyBag colMap = BuildColumnIndexMap(colInfos);
				ItemCollection<object> colList = new ItemCollection<object>();
				EvdeFen.Sql.SqlParser r1 = null;
				int cnt = 0;
				int batchSize = 0;
				while (source.Next())
				{
					// colList holds only the current row's raw values, so after the loop it holds
					// the last row.
					colList.Clear();
					IPropertyBag values = BulkCopyRequestFactory.P();
					values.ja(true);
					DataTypeList inserts = new DataTypeList();
					{
						int i = 0;
						while (i < source.GetColumnCount())
						{
							object cv = source.GetValue(i);
							colList.Add(cv);
							string strCv = conv.ConvertToString(cv);
							inserts.Add(strCv);
							i++;
						}
					}
					values.jj(colMap);
					values.jU(inserts);
					op.InsertRows(TargetTable, values);
					batchSize++;
					if (maxBatchSize > 0 && maxBatchSize == batchSize)
					{
						batchSize = 0;
						if (r1 == null)
						{
							r1 = EvdeFen.Sql.SqlParser.Parse(BuildInsertFromTemp(cols, colInfos));
						}
						cnt += ExecuteTempTableBatch(r1, op);
					}
				}
				if (batchSize > 0)
				{
					// When InsertOptimizationOption is not "BULK" and exactly one row is left, the
					// temp table is dropped and that row is inserted directly. The source is
					// already read to its end, so InsertRowByRow inserts only lastRow. cnt rises
					// by one whatever count that call reports.
					if (!StringHelper.IsKeyMatch(Connection.gB(InsertOptimizationOption), "BULK") && batchSize == 1)
					{
						op.DropTable(TargetTable);
						InsertRowByRow(source, colList);
						cnt++;
					}
					else
					{
						if (r1 == null)
						{
							r1 = EvdeFen.Sql.SqlParser.Parse(BuildInsertFromTemp(cols, colInfos));
						}
						cnt += ExecuteTempTableBatch(r1, op);
					}
				}
				return new ResultSetBuilder(Connection, null).WithRowCount(cnt).GetResultSet();
			}
			finally
			{
				// The drop and reset run on success and on failure alike; on the single-row path
				// the drop runs a second time.
				op.DropTable(TargetTable);
				op.Reset();
			}
		}

		private int ExecuteTempTableBatch(EvdeFen.Sql.SqlParser sel, BulkRowsTable op)
		{
			GetParameters2();
			try
			{
				// Staged rows are cleared in the finally block even if the copy statement throws,
				// so the next batch starts empty.
				EvdeFen.Sql.IResultSet insertResult = ExecuteParsed(sel, null);
				if (insertResult != null)
				{
					insertResult.Close();
				}
			}
			finally
			{
				op.ClearRows(TargetTable);
			}
			DataReaderBase resTable = op.OpenReader(BulkRowsTable.LastResultTable);
			int cnt = 0;
			int colSucc = resTable.GetOrdinal("Success");
			int colAffected = resTable.GetOrdinal("AffectedRows");
			int colError = resTable.GetOrdinal("ErrorMessage");
			int colErrorCode = resTable.GetOrdinal("ErrorStatusCode");
			while (resTable.MoveNext())
			{
				// An unparseable AffectedRows counts as 1, and a negative value also counts as 1,
				// so a successful result row reporting -1 adds 1.
				int batchRowsAffected = StringHelper.ParseInt(resTable.GetString(colAffected), 1);
				bool succeeded = StringHelper.Qc(resTable.GetString(colSucc), false);
				if (succeeded)
				{
					cnt += batchRowsAffected >= 0 ? batchRowsAffected : 1;
				}
				else
				{
					// The first failed result row ends the read: the reader is closed and the
					// error is raised with its message, or "An unknown exception occurred." when
					// it is empty. The code falls back to "BatchException".
					string firstErrorCode = StringHelper.NullToEmpty(resTable.GetString(colErrorCode), "BatchException");
					string firstErrorMessage = resTable.GetString(colError);
					resTable.Close();
					throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord.Builder().WithSource(EvdeFen.Sql.ErrorSource.BULK).WithMessage(StringHelper.IsNullOrEmpty(firstErrorMessage) ? "An unknown exception occurred." : firstErrorMessage).WithPropertyIfNonEmpty("exception.code", firstErrorCode).Build());
				}
			}
			resTable.Close();
			op.ClearRows(BulkRowsTable.LastResultTable);
			return cnt;
		}

		private EvdeFen.Sql.IResultSet InsertBatched(EvdeFen.Sql.IResultSet source)
		{
			EvdeFen.Sql.IBatchOperationMgr op = Connection.EE(Parser.GetStatement());
			EvdeFen.Sql.SqlInsertStatement insert = Parser.GetInsert();
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> cols = insert.GetColumns();
			EvdeFen.Sql.ColumnInfo[] colInfos = source.GetMetadata();
			int size = colInfos.Length;
			SqlTextBuilder insBuf = new SqlTextBuilder();
			EvdeFen.Sql.SqlBuilder builder = EvdeFen.Sql.SqlBuilder.CreateBuilder();
			insBuf.Append(ConnectionHelpers.GetStatementTypeName(Parser.GetStatementType())).Append(" INTO ").Append(TargetTable.GetFullName()).Append(cols.Size() == 0 ? "" : " (" + builder.BuildColumns(cols) + ")").Append(" VALUES (");
			{
				int i = 0;
				while (i < size)
				{
					if (i == 0)
					{
					}
					else
					{
						insBuf.Append(", ");
					}
					insBuf.Append("@p" + i);
					i++;
				}
			}
			insBuf.Append(")");
			EvdeFen.Sql.SqlParser stmt = EvdeFen.Sql.SqlParser.Parse(insBuf.ToString());
			int rowsAffected = 0;
			ValueConverter2 conv = Connection.wi();
			int batchSize = 0;
			{
				// Handle batches
				while (source.Next())
				{
					EvdeFen.Sql.QueryParameterCollection parameters = new EvdeFen.Sql.QueryParameterCollection(size);
                                        {
					int i = 0;
					while (i < size)
					{
						object inputValue = source.GetValue(i);
						int dataType = colInfos[i].GetDataType();
						parameters.Add(new EvdeFen.Sql.QueryParameter("@p" + i, dataType, conv.ConvertToObject(inputValue, dataType, colInfos[i].GetScale())));
						i++;
					}
                                        }
					op.AddBatch(null, stmt, parameters);
					batchSize++;
					if (PreBuildParameters)
					{
						parameters.Clear();
					}
					if (maxBatchSize > 0 && maxBatchSize == batchSize)
					{
						rowsAffected += RunBatch(op);
						batchSize = 0;
					}
				}
				// Handle remaining values
				if (batchSize > 0)
				{
					rowsAffected += RunBatch(op);
				}
			}
			return new ResultSetBuilder(Connection, null).WithRowCount(rowsAffected).GetResultSet();
		}

		/// <summary>
		/// Adds up the per-statement counts and throws the first per-statement error it finds. A
		/// null count array gives 0. ClearBatch runs even when an error is thrown, so the manager
		/// is empty for the next flush.
		/// </summary>
		private int RunBatch(EvdeFen.Sql.IBatchOperationMgr op)
		{
			int affected = 0;
			try
			{
				int[] rowsAffected = op.ExecuteBatch();
				if (rowsAffected != null)
				{
					{
						int rowIndex = 0;
						while (rowIndex < rowsAffected.Length)
						{
							System.Exception ex = op.GetBatchError(rowIndex);
							if (ex == null)
							{
								affected += rowsAffected[rowIndex];
							}
							else
							{
								throw ex;
							}
							rowIndex++;
						}
					}
				}
			}
			finally
			{
				op.ClearBatch();
			}
			return affected;
		}

		/// <summary>
		/// Uses the same VALUES text as InsertBatched, parsed again for each row, and runs every
		/// source row as its own statement, adding up the reported counts. lastRow, when given, is
		/// inserted afterwards with its values passed unconverted but typed from the source
		/// metadata.
		/// </summary>
		private EvdeFen.Sql.IResultSet InsertRowByRow(EvdeFen.Sql.IResultSet source, ItemCollection<object> lastRow)
		{
			EvdeFen.Sql.SqlInsertStatement insert = Parser.GetInsert();
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> cols = insert.GetColumns();
			EvdeFen.Sql.ColumnInfo[] colInfos = source.GetMetadata();
			int size = colInfos.Length;
			SqlTextBuilder insBuf = new SqlTextBuilder();
			EvdeFen.Sql.SqlBuilder builder = EvdeFen.Sql.SqlBuilder.CreateBuilder();
			insBuf.Append(ConnectionHelpers.GetStatementTypeName(Parser.GetStatementType())).Append(" INTO ").Append(TargetTable.GetFullName()).Append(cols.Size() == 0 ? "" : " (" + builder.BuildColumns(cols) + ")").Append(" VALUES (");
			{
				int i = 0;
				while (i < size)
				{
					if (i == 0)
					{
					}
					else
					{
						insBuf.Append(", ");
					}
					insBuf.Append("@p" + i);
					i++;
				}
			}
			insBuf.Append(")");
			int rowsAffected = 0;
			ValueConverter2 conv = Connection.wi();
			while (source.Next())
			{
				EvdeFen.Sql.QueryParameterCollection parameters = new EvdeFen.Sql.QueryParameterCollection(size);
				{
					int i = 0;
					while (i < size)
					{
						object inputValue = source.GetValue(i);
						int dataType = colInfos[i].GetDataType();
						parameters.Add(new EvdeFen.Sql.QueryParameter("@p" + i, dataType, conv.ConvertToObject(inputValue, dataType, colInfos[i].GetScale())));
						i++;
					}
				}
				EvdeFen.Sql.IResultSet orsTmp = null;
				try
				{
					orsTmp = ExecuteParsed(EvdeFen.Sql.SqlParser.Parse(insBuf.ToString()), parameters);
					rowsAffected += orsTmp.GetRowsAffected();
				}
				finally
				{
					if (orsTmp != null)
					{
						orsTmp.Close();
					}
				}
			}
			if (lastRow != null)
			{
				EvdeFen.Sql.QueryParameterCollection parameters = new EvdeFen.Sql.QueryParameterCollection(size);
				{
					int i = 0;
					while (i < size)
					{
						object inputValue = lastRow.ItemAt(i);
						parameters.Add(new EvdeFen.Sql.QueryParameter("@p" + i, colInfos[i].GetDataType(), inputValue));
						i++;
					}
				}
				EvdeFen.Sql.IResultSet orsTmp = null;
				try
				{
					orsTmp = ExecuteParsed(EvdeFen.Sql.SqlParser.Parse(insBuf.ToString()), parameters);
					rowsAffected += orsTmp.GetRowsAffected();
				}
				finally
				{
					if (orsTmp != null)
					{
						orsTmp.Close();
					}
				}
			}
			return new ResultSetBuilder(Connection, null).WithRowCount(rowsAffected).GetResultSet();
		}

		/// <summary>
		/// Maps each lower-cased column name to its ordinal; null metadata gives an empty map.
		/// </summary>
		private PropertyBag BuildColumnIndexMap(EvdeFen.Sql.ColumnInfo[] colInfos)
		{
			PropertyBag ret = new PropertyBag();
			if (colInfos != null)
			{
				{
					int i = 0;
					while (i < colInfos.Length)
					{
						EvdeFen.Sql.ColumnInfo colInfo = colInfos[i];
						ret.H(colInfo.GetColumnName().ToLower(), i);
						i++;
					}
				}
			}
			return ret;
		}

		private bool SupportsInsertSelect()
		{
			// The fallback is false, which leads GetInsertMethod to a row-moving mode.
			return Connection.Dh(EvdeFen.Sql.DbOptions.SupportInsertSelect, false);
		}
	}
}
